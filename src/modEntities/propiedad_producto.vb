Imports MySql.Data.MySqlClient

''' <summary>A named property of a product (e.g. COLOR = ROJO).</summary>
Public Class propiedad_producto
    Inherits dbTABLAS

    Public Property producto_id As Integer
    Public Property nombre As String = ""
    Public Property valor As String = ""

    ''' <summary>Every property of these products (callers pass True, False).</summary>
    Public Function FillByArrayproducto(ids As List(Of Integer), b1 As Boolean, b2 As Boolean, cn As MySqlConnection) As List(Of propiedad_producto)
        Return ListarPorIds(Of propiedad_producto)(ids, "producto_id")
    End Function

End Class
