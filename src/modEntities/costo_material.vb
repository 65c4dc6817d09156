Imports MySql.Data.MySqlClient

Public Class costo_material
    Inherits dbTABLAS

    Public Property producto_stk_id As Integer

    ''' <summary>The material costs of these stock units.</summary>
    Public Shared Function FillListByIds(ids As List(Of Integer), cn As MySqlConnection) As IEnumerable(Of costo_material)
        ' Empty or Nothing ids give an empty list without a query, and a repeated id is sent only
        ' once.
        Return ListarPorIds(Of costo_material)(ids, "producto_stk_id")
    End Function

End Class
