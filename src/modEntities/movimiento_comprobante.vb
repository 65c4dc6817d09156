''' <summary>
''' A stored record holding only integer references, such as a card payment and a movement state.
''' </summary>
Public Class movimiento_comprobante
    Inherits dbTABLAS

    Public Property pago_tarjeta_id As Integer
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property movimiento_estado_id As Integer
    Public Property proceso_id As Integer

End Class
