''' <summary>
''' A movement of a cheque, linked by id to a cheque, movimiento_estado, branch, payment, supplier
''' payment and libro_diario row. Cheque and LibroDiario load their rows on first read through Nav,
''' and assigning one also copies its id into the matching foreign key.
''' </summary>
Public Class cheque_movimiento
    Inherits dbTABLAS

    Private _cheque As cheque
    Private _libroDiario As libro_diario

    Public Property cheque_id As Integer
    Public Property movimiento_estado_id As Integer
    Public Property sucursal_id As Integer
    Public Property pago_id As Integer
    Public Property pago_prov_id As Integer
    Public Property libro_diario_id As Integer

    Public Property Cheque As cheque
        Get
            Return Nav(_cheque, cheque_id)
        End Get
        Set(value As cheque)
            _cheque = value
            If value IsNot Nothing Then cheque_id = value.id
        End Set
    End Property

    Public Property LibroDiario As libro_diario
        Get
            Return Nav(_libroDiario, libro_diario_id)
        End Get
        Set(value As libro_diario)
            _libroDiario = value
            If value IsNot Nothing Then libro_diario_id = value.id
        End Set
    End Property

End Class
