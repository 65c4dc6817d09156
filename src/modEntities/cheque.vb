''' <summary>
''' A cheque tied to a payment by pago_id and stored through the dbTABLAS column mapping. Its
''' movements load by cheque_id the first time lstChequeMovimiento is read, and vDatosCargados tells
''' whether number, bank and due date are filled.
''' </summary>
Public Class cheque
    Inherits dbTABLAS

    Private _lstChequeMovimiento As List(Of cheque_movimiento)

    Public Property pago_id As Integer
    Public Property importe As Decimal
    Public Property banco As String = ""
    Public Property fecha_emision As Date
    Public Property nro_cheque As String = ""
    Public Property pertenece As String = ""
    Public Property vencimiento As Date

    Public Property lstChequeMovimiento As List(Of cheque_movimiento)
        Get
            Return Lista(_lstChequeMovimiento, "cheque_id")
        End Get
        Set(value As List(Of cheque_movimiento))
            _lstChequeMovimiento = value
        End Set
    End Property

    ''' <summary>The cheque's data were entered (number, bank and due date).</summary>
    Public ReadOnly Property vDatosCargados As Boolean
        Get
            ' A blank or all-space number or bank counts as not entered, as does a due date left
            ' at Date.MinValue, which a NULL column also leaves in place.
            Return nro_cheque.Trim <> "" AndAlso banco.Trim <> "" AndAlso vencimiento <> Date.MinValue
        End Get
    End Property

End Class
