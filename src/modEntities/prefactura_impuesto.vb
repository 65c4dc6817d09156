''' <summary>
''' Holds one tax amount of a pre-invoice, keyed by prefactura_id and impuesto_id.
''' </summary>
Public Class prefactura_impuesto
    Inherits dbTABLAS

    Public Property prefactura_id As Integer
    Public Property impuesto_id As Integer
    Public Property importe As Decimal

End Class
