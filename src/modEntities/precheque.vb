''' <summary>
''' Holds a cheque given in a pre-invoice payment: amount, bank, issue and due dates, number and
''' holder, tied to its prefactura_pago through pago_id.
''' </summary>
Public Class precheque
    Inherits dbTABLAS

    Public Property importe As Decimal
    Public Property banco As String = ""
    Public Property fecha_emision As Date
    Public Property nro_cheque As String = ""
    Public Property pertenece As String = ""
    Public Property vencimiento As Date
    Public Property pago_prov_id As Integer
    ''' <summary>The prefactura_pago this cheque belongs to.</summary>
    Public Property pago_id As Integer

End Class
