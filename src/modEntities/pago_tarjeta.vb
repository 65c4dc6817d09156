Imports MySql.Data.MySqlClient

''' <summary>The card part of a payment (pago.PagoTarjeta). A reversal points at the payment it voids
''' through pago_tarjeta_id.</summary>
Public Class pago_tarjeta
    Inherits dbTABLAS

    Public Property pago_id As Integer
    Public Property pago_tarjeta_id As Integer
    Public Property cuotas As Integer
    Public Property cupon As Integer
    Public Property lote As Integer
    Public Property lote_id As Integer
    Public Property fecha As Date
    Public Property vencimiento As Date
    Public Property tarjeta_cobro_id As Integer
    Public Property tarjeta_banco_id As Integer
    Public Property tarjeta_promocion_id As Integer
    Public Property conciliado As Boolean
    Public Property controlado As Boolean
    Public Property porcentaje_comercio As Decimal
    Public Property porcentaje_banco As Decimal
    Public Property porcentaje_tarjeta As Decimal
    Public Property tope_cliente As Decimal

    Private _Pago As pago
    Public Property Pago As pago
        Get
            Return Nav(_Pago, pago_id)
        End Get
        Set(value As pago)
            _Pago = value
            If value IsNot Nothing Then pago_id = value.id
        End Set
    End Property

    Private _Pago_Tarjeta As pago_tarjeta
    ''' <summary>The card payment this one reverses (an empty one when it reverses nothing).</summary>
    Public Property Pago_Tarjeta As pago_tarjeta
        Get
            Return Nav(_Pago_Tarjeta, pago_tarjeta_id)
        End Get
        Set(value As pago_tarjeta)
            _Pago_Tarjeta = value
            If value IsNot Nothing Then pago_tarjeta_id = value.id
        End Set
    End Property

    Private _Lote_ As lote
    ''' <summary>The card batch; Nothing while no batch was chosen.</summary>
    Public Property Lote_ As lote
        Get
            If _Lote_ Is Nothing AndAlso lote_id > 0 Then
                _Lote_ = New lote
                _Lote_.Llenar(lote_id)
            End If
            Return _Lote_
        End Get
        Set(value As lote)
            _Lote_ = value
        End Set
    End Property

    Private _Tarjeta_Cobro As tarjeta_cobro
    Public Property Tarjeta_Cobro As tarjeta_cobro
        Get
            Return Nav(_Tarjeta_Cobro, tarjeta_cobro_id)
        End Get
        Set(value As tarjeta_cobro)
            _Tarjeta_Cobro = value
            If value IsNot Nothing Then tarjeta_cobro_id = value.id
        End Set
    End Property

    ''' <summary>The date the card issuer pays: one month after the payment date (today when unset).</summary>
    Public ReadOnly Property FechadeCobro As Date
        Get
            Return If(fecha = Date.MinValue, ClsMain.FechaHoy, fecha.Date).AddMonths(1)
        End Get
    End Property

    ''' <summary>Loads the card payment with this coupon in this batch into Me (nothing changes when there is none).</summary>
    Public Sub FillByCupon(loteId As Integer, cupon As Integer, cn As MySqlConnection)
        Dim encontrado = Listar(Of pago_tarjeta)("lote_id = ?p0 AND cupon = ?p1 ORDER BY id LIMIT 1", loteId, cupon).FirstOrDefault
        If encontrado IsNot Nothing Then Llenar(encontrado.id, cn)
    End Sub

    ''' <summary>A copy as a new, unsaved card payment (id 0, not yet tied to a payment).</summary>
    Public Shadows Function Clone() As pago_tarjeta
        Dim p = CType(MyBase.Clone, pago_tarjeta)
        p.id = 0
        p.pago_id = 0
        p._Pago = Nothing
        p.EstadoFila = "N"c
        Return p
    End Function

End Class
