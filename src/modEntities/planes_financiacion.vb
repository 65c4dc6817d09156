''' <summary>A financing plan: the interest for a number of instalments.</summary>
Public Class planes_financiacion
    Inherits dbTABLAS

    Public Property empresa_id As Integer
    Public Property cuota As Integer
    Public Property interes As Decimal

End Class
