' STAND-IN: the answer of the Mercado Pago QR payment service (billing service, not rebuilt).
Public Class mercadopago_responseJson

    Public Property Status As String
    Public Property Id As String

End Class
