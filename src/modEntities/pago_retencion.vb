''' <summary>The withholding part of a payment (pago.PagoRetencion).</summary>
Public Class pago_retencion
    Inherits dbTABLAS

    Public Property pago_id As Integer
    Public Property retencion_id As Integer
    Public Property nro_retencion As String = ""
    Public Property importe_neto As Decimal

    Private _Retencion As retencion
    ''' <summary>
    ''' The setter copies value.id into retencion_id; setting Nothing clears the cache but leaves
    ''' the old retencion_id in place.
    ''' </summary>
    Public Property Retencion As retencion
        Get
            Return Nav(_Retencion, retencion_id)
        End Get
        Set(value As retencion)
            _Retencion = value
            If value IsNot Nothing Then retencion_id = value.id
        End Set
    End Property

End Class
