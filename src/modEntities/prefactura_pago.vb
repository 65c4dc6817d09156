''' <summary>
''' Holds one payment of a pre-invoice: amount, payment form and a cancelled flag. Its card, cheque
''' and current-account details are separate rows whose pago_id is this payment's id. Each is read
''' on first access through Hijo and then cached. prefactura.vDetallePagos lists the payments that
''' are not anulado.
''' </summary>
Public Class prefactura_pago
    Inherits dbTABLAS

    Public Property importe As Decimal
    Public Property forma_pago_id As Integer
    Public Property anulado As Boolean
    Public Property prefactura_id As Integer

    Private _prePagoTarjeta As prepago_tarjeta
    Private _preCheque As precheque
    Private _prepagoCtacte As prepago_ctacte
    Private _forma_pago As forma_pago

    ''' <summary>The sub-record whose pago_id is this payment; an empty object when there is none.</summary>
    Private Function Hijo(Of T As {dbTABLAS, New})(ByRef campo As T) As T
        ' Only the first read queries the database. A payment with id 0 skips the query, and a
        ' query that finds no row also yields New T, so the getters never return Nothing. The
        ' empty object's pago_id is not set here.
        If campo Is Nothing Then
            ' The condition has no ORDER BY, so when several rows share this pago_id, the one
            ' taken is whichever the database returns first.
            campo = If(id > 0, Listar(Of T)("pago_id = ?p0", id).FirstOrDefault, Nothing)
            If campo Is Nothing Then campo = New T
        End If
        Return campo
    End Function

    ''' <summary>
    ''' An empty object cached while id was 0 stays cached, so the table is not read again after the
    ''' payment is saved.
    ''' </summary>
    Public Property PrePagoTarjeta As prepago_tarjeta
        Get
            Return Hijo(_prePagoTarjeta)
        End Get
        Set(value As prepago_tarjeta)
            _prePagoTarjeta = value
        End Set
    End Property

    Public Property PreCheque As precheque
        Get
            Return Hijo(_preCheque)
        End Get
        Set(value As precheque)
            _preCheque = value
        End Set
    End Property

    Public Property PrepagoCtacte As prepago_ctacte
        Get
            Return Hijo(_prepagoCtacte)
        End Get
        Set(value As prepago_ctacte)
            _prepagoCtacte = value
        End Set
    End Property

    Public Property Forma_pago As forma_pago
        Get
            Return Nav(_forma_pago, forma_pago_id)
        End Get
        Set(value As forma_pago)
            _forma_pago = value
            If value IsNot Nothing Then forma_pago_id = value.id
        End Set
    End Property

End Class
