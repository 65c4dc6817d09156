''' <summary>The current-account part of a payment (pago.PagoCtaCte).</summary>
Public Class pago_ctacte
    Inherits dbTABLAS

    Public Property pago_id As Integer
    Public Property cuotas As Integer
    Public Property vencimiento As Date
    Public Property interes As Decimal

End Class
