''' <summary>The components of a combo (modStock.AboutCombo shows them).</summary>
Partial Public Class combo

    Private _lst_ComboProducto As List(Of combo_producto)

    Public Property lst_ComboProducto As List(Of combo_producto)
        Get
            Return Lista(_lst_ComboProducto, "combo_id")
        End Get
        Set(value As List(Of combo_producto))
            _lst_ComboProducto = value
        End Set
    End Property

End Class
