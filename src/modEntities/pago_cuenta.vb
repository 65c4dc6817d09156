''' <summary>The account-transfer part of a payment (pago.PagoCuenta), e.g. a QR payment reference.</summary>
Public Class pago_cuenta
    Inherits dbTABLAS

    Public Property pago_id As Integer
    Public Property fechahora As Date
    Public Property nro_referencia As String = ""

End Class
