''' <summary>
''' Holds the card details of a pre-invoice payment: coupon, batch, instalments, dates, percentages
''' and client cap. It is tied to its prefactura_pago by pago_id and read through
''' prefactura_pago.PrePagoTarjeta, and it keeps plain ids only, with no navigation properties.
''' </summary>
Public Class prepago_tarjeta
    Inherits dbTABLAS

    Public Property cupon As Integer
    Public Property lote As Integer
    Public Property cuotas As Integer
    Public Property conciliado As Boolean
    Public Property fecha As Date
    Public Property vencimiento As Date
    Public Property controlado As Boolean
    Public Property porcentaje_comercio As Decimal
    Public Property porcentaje_banco As Decimal
    Public Property porcentaje_tarjeta As Decimal
    Public Property tope_cliente As Decimal
    ''' <summary>The prefactura_pago this card payment belongs to.</summary>
    Public Property pago_id As Integer
    Public Property lote_id As Integer
    Public Property tarjeta_cobro_id As Integer
    Public Property tarjeta_banco_id As Integer
    Public Property tarjeta_promocion_id As Integer

End Class
