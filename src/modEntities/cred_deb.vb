Imports MySql.Data.MySqlClient

''' <summary>Link between a credit (or debit) note line and the invoice line it credits.</summary>
Public Class cred_deb
    Inherits dbTABLAS

    Private _factura_linea As factura_linea
    Private _cred_deb_linea As factura_linea

    Public Property observaciones As String = ""
    ''' <summary>The credit-note line.</summary>
    Public Property cred_deb_linea_id As Integer
    ''' <summary>The original invoice line.</summary>
    Public Property factura_linea_id As Integer
    Public Property caracteristica_id As Integer

    Public Property Factura_linea As factura_linea
        Get
            Return Nav(_factura_linea, factura_linea_id)
        End Get
        Set(value As factura_linea)
            _factura_linea = value
        End Set
    End Property

    Public Property Cred_Deb_Linea As factura_linea
        Get
            Return Nav(_cred_deb_linea, cred_deb_linea_id)
        End Get
        Set(value As factura_linea)
            _cred_deb_linea = value
        End Set
    End Property

    ''' <summary>The links of these original invoice lines whose note is of the given kind.</summary>
    Public Shared Function GetCredebsByFacturaLineaIds(ids As List(Of Integer), tipo As TipoCuentaCred_Deb, cn As MySqlConnection) As List(Of cred_deb)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of cred_deb)
        Dim valores As New List(Of Object) From {"NOTA DE CREDITO"}   ' TipoCuentaCred_Deb.NotasCreditoDeVenta
        Return Listar(Of cred_deb)("factura_linea_id IN (" & Marcadores(ids.Distinct, valores) & ")" &
                                   " AND cred_deb_linea_id IN (SELECT fl.id FROM factura_linea fl JOIN factura f ON f.id = fl.factura_id WHERE f.tipo_factura = ?p0)", valores.ToArray)
    End Function

End Class
