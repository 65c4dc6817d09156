''' <summary>Link between a client and one of its categories.</summary>
Public Class cliente_cliente_cat
    Inherits dbTABLAS

    Private _cliente_categoria As cliente_categoria

    Public Property cliente_id As Integer
    Public Property cliente_cat_id As Integer

    Public Property Cliente_categoria As cliente_categoria
        Get
            Return Nav(_cliente_categoria, cliente_cat_id)
        End Get
        Set(value As cliente_categoria)
            ' The setter leaves cliente_cat_id unchanged, so the getter keeps a set category only
            ' while its id matches cliente_cat_id or cliente_cat_id is 0.
            _cliente_categoria = value
        End Set
    End Property

End Class
