' STAND-IN: the PAGOTIC payment service (billing service, not rebuilt). It answers unpaid: a charge returns False
' and a refund does nothing. Only a test that sets AprobarPagos gets a paid answer.
Imports modEntities

Public Class paypertic

    ''' <summary>One notice of the service about a charge.</summary>
    Public Class notificacion_pago
    End Class

    ''' <summary>For tests only: True makes RealizarPagoDeFactura answer paid.</summary>
    Public Shared Property AprobarPagos As Boolean

    Public Shared Function RealizarPagoDeFactura(f As factura, p As pago, notificaciones As List(Of notificacion_pago)) As Boolean
        If Not AprobarPagos Then Return False
        notificaciones.Add(New notificacion_pago)
        Return True
    End Function

    Public Shared Sub RealizarDevolucionPagoFactura(f As factura, notificaciones As List(Of notificacion_pago))
    End Sub

End Class
