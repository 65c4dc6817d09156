''' <summary>
''' A receipt line, loaded per receipt through recibo.lst_ReciboLinea by recibo_id, with its amount
''' and due date.
''' </summary>
Public Class recibo_linea
    Inherits dbTABLAS

    Public Property recibo_id As Integer
    Public Property cuenta_id As Integer
    Public Property importe As Decimal
    Public Property vencimiento As Date
    Public Property cuota As Integer
    Public Property comprobante As String = ""

End Class
