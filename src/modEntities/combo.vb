Imports MySql.Data.MySqlClient

''' <summary>A product sold as a set of other products.</summary>
Public Class combo
    Inherits dbTABLAS

    Private _lst_ComboProducto As List(Of combo_producto)

    Public Property producto_id As Integer

    ''' <summary>The components of the combo (modStock.AboutCombo shows them).</summary>
    Public Property lst_ComboProducto As List(Of combo_producto)
        Get
            Return Lista(_lst_ComboProducto, "combo_id")
        End Get
        Set(value As List(Of combo_producto))
            _lst_ComboProducto = value
        End Set
    End Property

    ''' <summary>The combos of these products: (how many, the list).</summary>
    Public Function FillByArrayproducto(ids As List(Of Integer), cn As MySqlConnection) As Tuple(Of Integer, List(Of combo))
        Dim lista = ListarPorIds(Of combo)(ids, "producto_id")
        Return Tuple.Create(lista.Count, lista)
    End Function

End Class
