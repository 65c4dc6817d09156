''' <summary>A component of a combo: how many units of which product it holds.</summary>
Public Class combo_producto
    Inherits dbTABLAS

    Private _producto As producto

    Public Property combo_id As Integer
    Public Property producto_id As Integer
    Public Property cantidad As Decimal

    Public Property Producto As producto
        Get
            Return Nav(_producto, producto_id)
        End Get
        Set(value As producto)
            _producto = value
            If value IsNot Nothing Then producto_id = value.id
        End Set
    End Property

End Class
