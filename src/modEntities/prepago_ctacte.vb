Public Class prepago_ctacte
    Inherits dbTABLAS

    Public Property cuotas As Integer
    Public Property interes As Decimal
    Public Property vencimiento As Date
    ''' <summary>The prefactura_pago this account payment belongs to.</summary>
    Public Property pago_id As Integer

End Class
