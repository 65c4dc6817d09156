''' <summary>A payment method an invoice was paid with (element of factura.lst_FacturaFormaPago,
''' derived from its payments).</summary>
Public Class factura_forma_pago

    Public Property factura_id As Integer
    Public Property forma_pago_id As Integer

End Class
