Imports MySql.Data.MySqlClient

Public Class remito_linea
    Inherits dbTABLAS

    Public Property remito_id As Integer
    Public Property factura_linea_id As Integer
    Public Property producto_id As Integer
    Public Property descripcion As String = ""
    Public Property cantidad As Decimal

    Private _remito As remito

    Public Property Remito As remito
        Get
            Return Nav(_remito, remito_id)
        End Get
        Set(value As remito)
            _remito = value
            ' Assigning a note also copies its id into remito_id; assigning Nothing clears only
            ' the cached note and leaves remito_id unchanged.
            If value IsNot Nothing Then remito_id = value.id
        End Set
    End Property

    Public ReadOnly Property vEstaAnulada As Boolean
        Get
            ' Reads through Remito, so it follows the anulado flag of the note the line belongs
            ' to.
            Return Remito.anulado
        End Get
    End Property

    ''' <summary>The delivery-note lines of these invoice lines.</summary>
    Public Shared Function GetByfactura_linea_ids(ids As List(Of Integer), cn As MySqlConnection) As List(Of remito_linea)
        ' Matches on factura_linea_id, not on the line's own id.
        Return ListarPorIds(Of remito_linea)(ids, "factura_linea_id")
    End Function

End Class
