''' <summary>Not persisted: how much of a product, in a depot, a question is about (ClsProductoExistencia).</summary>
Public Class npProductoExistencia

    Public Property producto_id As Integer
    Public Property deposito_id As Integer
    Public Property cantidad As Decimal

End Class
