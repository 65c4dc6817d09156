''' <summary>A payment of an invoice or a receipt. The card, cheque, current-account, account-transfer and
''' withholding details live in their own tables, one row per payment (pago_id).</summary>
Public Class pago
    Inherits dbTABLAS

    Public Property forma_pago_id As Integer
    Public Property importe As Decimal
    Public Property anulado As Boolean
    Public Property vuelto As Boolean
    Public Property factura_id As Integer
    Public Property recibo_id As Integer
    Public Property proceso_id As Integer

    Private _Forma_pago As forma_pago
    Public Property Forma_pago As forma_pago
        Get
            Return Nav(_Forma_pago, forma_pago_id)
        End Get
        Set(value As forma_pago)
            _Forma_pago = value
            If value IsNot Nothing Then forma_pago_id = value.id
        End Set
    End Property

    Private _Factura As factura
    Public Property Factura As factura
        Get
            Return Nav(_Factura, factura_id)
        End Get
        Set(value As factura)
            _Factura = value
            If value IsNot Nothing Then factura_id = value.id
        End Set
    End Property

#Region "Detalle por pago_id"
    ''' <summary>The row of T that belongs to this payment, or a new one.</summary>
    Private Function Detalle(Of T As {dbTABLAS, New})(ByRef campo As T) As T
        If campo Is Nothing AndAlso id > 0 Then campo = Listar(Of T)("pago_id = ?p0 ORDER BY id LIMIT 1", id).FirstOrDefault
        If campo Is Nothing Then campo = New T
        Return campo
    End Function

    Private _PagoTarjeta As pago_tarjeta
    Public Property PagoTarjeta As pago_tarjeta
        Get
            Return Detalle(_PagoTarjeta)
        End Get
        Set(value As pago_tarjeta)
            _PagoTarjeta = value
        End Set
    End Property

    Private _PagoCtaCte As pago_ctacte
    Public Property PagoCtaCte As pago_ctacte
        Get
            Return Detalle(_PagoCtaCte)
        End Get
        Set(value As pago_ctacte)
            _PagoCtaCte = value
        End Set
    End Property

    Private _PagoCuenta As pago_cuenta
    Public Property PagoCuenta As pago_cuenta
        Get
            Return Detalle(_PagoCuenta)
        End Get
        Set(value As pago_cuenta)
            _PagoCuenta = value
        End Set
    End Property

    Private _PagoRetencion As pago_retencion
    Public Property PagoRetencion As pago_retencion
        Get
            Return Detalle(_PagoRetencion)
        End Get
        Set(value As pago_retencion)
            _PagoRetencion = value
        End Set
    End Property

    Private _Cheque As cheque
    Public Property Cheque As cheque
        Get
            Return Detalle(_Cheque)
        End Get
        Set(value As cheque)
            _Cheque = value
        End Set
    End Property

    Private _ChequeMovimiento As cheque_movimiento
    ''' <summary>The cheque movement of this payment. Its Cheque is this payment's Cheque (same instance),
    ''' so the cheque data are the same whichever way they are reached.</summary>
    Public Property ChequeMovimiento As cheque_movimiento
        Get
            If _ChequeMovimiento Is Nothing Then
                Detalle(_ChequeMovimiento)
                If _ChequeMovimiento.cheque_id = 0 OrElse _ChequeMovimiento.cheque_id = Cheque.id Then _ChequeMovimiento.Cheque = Cheque
            End If
            Return _ChequeMovimiento
        End Get
        Set(value As cheque_movimiento)
            _ChequeMovimiento = value
        End Set
    End Property
#End Region

    Private _v_lst_Billete As List(Of billete)
    ''' <summary>The banknotes handed over for a foreign-currency cash payment (kept in memory).</summary>
    Public Property v_lst_Billete As List(Of billete)
        Get
            If _v_lst_Billete Is Nothing Then _v_lst_Billete = New List(Of billete)
            Return _v_lst_Billete
        End Get
        Set(value As List(Of billete))
            _v_lst_Billete = value
        End Set
    End Property

    ''' <summary>The amount in pesos: importe times the quote of the payment form's currency.</summary>
    Public ReadOnly Property ImportePesos As Decimal
        Get
            Dim cotizacion = Forma_pago.Moneda.cotizacion
            If cotizacion = 0 Then cotizacion = 1
            Return Math.Round(importe * cotizacion, 2)
        End Get
    End Property

    Public ReadOnly Property vImportePeso As Decimal
        Get
            Return ImportePesos
        End Get
    End Property

    ''' <summary>The amount in pesos plus the current-account interest (PagoCtaCte.interes, a percentage).</summary>
    Public ReadOnly Property v_total As Decimal
        Get
            Return Math.Round(ImportePesos * (100 + PagoCtaCte.interes) / 100, 2)
        End Get
    End Property

    Private ReadOnly Property Cuotas As Integer
        Get
            Return Math.Max(1, PagoCtaCte.cuotas)
        End Get
    End Property

    ''' <summary>The amount of each current-account instalment.</summary>
    Public ReadOnly Property v_importe_cuota As Decimal
        Get
            Return Math.Round(v_total / Cuotas, 2)
        End Get
    End Property

    ''' <summary>The first instalment, which takes the rounding difference so the instalments add up to v_total.</summary>
    Public ReadOnly Property PrimerCuota As Decimal
        Get
            Return v_total - v_importe_cuota * (Cuotas - 1)
        End Get
    End Property

    ''' <summary>The first due date of a current-account payment; Date.MinValue for other payments.</summary>
    Public ReadOnly Property v_PrimerVencimiento As Date
        Get
            If Forma_pago.tipo.ToUpper.Contains("CTA CTE") Then Return PagoCtaCte.vencimiento
            Return Date.MinValue
        End Get
    End Property

    ''' <summary>The lot of a card payment (the payments grid's Lote); Nothing for other payments.</summary>
    Public ReadOnly Property lote As Integer?
        Get
            If Forma_pago.tipo.ToUpper.Contains("TARJETA") Then Return PagoTarjeta.lote
            Return Nothing
        End Get
    End Property

    ''' <summary>The coupon of a card payment (the payments grid's Cupón); Nothing for other payments.</summary>
    Public ReadOnly Property cupon As Integer?
        Get
            If Forma_pago.tipo.ToUpper.Contains("TARJETA") Then Return PagoTarjeta.cupon
            Return Nothing
        End Get
    End Property

    ''' <summary>The conciliado of the payment's invoice (the payments grid's Conciliado).</summary>
    Public ReadOnly Property conciliado As Boolean
        Get
            Return Factura.conciliado
        End Get
    End Property

    Public ReadOnly Property vFormaPago As String
        Get
            Return Forma_pago.nombre
        End Get
    End Property

    Public ReadOnly Property NombreFormaPago As String
        Get
            Return vFormaPago
        End Get
    End Property

    ''' <summary>A copy as a new, unsaved payment (id 0) sharing the same details.</summary>
    Public Shadows Function Clone() As pago
        Dim p = CType(MyBase.Clone, pago)
        p.id = 0
        p.EstadoFila = "N"c
        Return p
    End Function

End Class
