Imports MySql.Data.MySqlClient

''' <summary>A currency; cotizacion is the value of one unit in pesos (1 for pesos).</summary>
Public Class moneda
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property simbolo As String = ""
    Public Property cotizacion As Decimal = 1D

    Public Sub New()
    End Sub

    Public Sub New(id As Integer)
        Me.id = id
        Llenar(id)
    End Sub

    Public Sub FillBymoneda(id As Integer, cn As MySqlConnection)
        Llenar(id, cn)
    End Sub

    ''' <summary>A peso amount expressed in this currency.</summary>
    Public Function CotizarDePeso(importe As Decimal) As Decimal
        If cotizacion = 0 Then Return importe
        Return Math.Round(importe / cotizacion, 2)
    End Function

End Class
