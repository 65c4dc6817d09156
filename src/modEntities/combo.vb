Imports MySql.Data.MySqlClient

''' <summary>A product sold as a set of other products.</summary>
Public Class combo
    Inherits dbTABLAS

    Public Property producto_id As Integer

    ''' <summary>The combos of these products: (how many, the list).</summary>
    Public Function FillByArrayproducto(ids As List(Of Integer), cn As MySqlConnection) As Tuple(Of Integer, List(Of combo))
        Dim lista = ListarPorIds(Of combo)(ids, "producto_id")
        Return Tuple.Create(lista.Count, lista)
    End Function

End Class
