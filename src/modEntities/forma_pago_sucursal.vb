''' <summary>
''' Pairs one payment method with one branch through their ids.
''' </summary>
Public Class forma_pago_sucursal
    Inherits dbTABLAS

    Public Property forma_pago_id As Integer
    Public Property sucursal_id As Integer

End Class
