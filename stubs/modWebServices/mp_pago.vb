' STAND-IN: the Mercado Pago QR payment service (billing service, not rebuilt). It answers unpaid: an order comes
' back not approved and a refund does nothing. Only a test that sets AprobarPagos gets approved orders.
Imports modEntities

Public Class mp_pago

    ''' <summary>For tests only: True makes GenerarOrdenPago answer approved.</summary>
    Public Shared Property AprobarPagos As Boolean

    Public Shared Function GenerarOrdenPago(f As factura, importe As Decimal, ByRef msgError As String) As mercadopago_responseJson
        msgError = ""
        If AprobarPagos Then Return New mercadopago_responseJson With {.Status = "approved", .Id = "PRUEBA-" & f.nro_factura}
        Return New mercadopago_responseJson With {.Status = "rejected", .Id = ""}
    End Function

    Public Shared Sub DevolverPago(orden As mercadopago_responseJson, motivo As String)
    End Sub

End Class
