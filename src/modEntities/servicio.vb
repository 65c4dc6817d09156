Imports MySql.Data.MySqlClient

Public Class servicio
    Inherits dbTABLAS

    Public Property descripcion As String = ""
    Public Property tipo As String = ""
    Public Property importe As Decimal
    Public Property iva As Decimal

    Public Sub FillByservicio(id As Integer, cn As MySqlConnection)
        ' Hands the id and connection to the inherited Llenar, which fills this instance.
        Llenar(id, cn)
    End Sub

End Class
