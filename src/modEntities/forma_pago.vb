''' <summary>
''' Holds a payment method as a stored row, with its currency and its branch rows reached through
''' navigation properties built on moneda_id and on the branch rows' forma_pago_id.
''' </summary>
Public Class forma_pago
    Inherits dbTABLAS

    Private _moneda As moneda
    Private _lst_forma_pago_sucursal As List(Of forma_pago_sucursal)

    Public Property nombre As String = ""
    Public Property tipo As String = ""
    Public Property aplicable As String = ""
    Public Property orden As Integer
    Public Property moneda_id As Integer
    Public Property cuenta_id As Integer
    Public Property operacion_conciliada As String = ""

    ''' <summary>Selection flag of the payment-method picker; not stored.</summary>
    Public Property v_Seleccionada As Boolean

    Public Property Moneda As moneda
        Get
            ' Resolves the currency from moneda_id through Nav, with _moneda as its backing field.
            Return Nav(_moneda, moneda_id)
        End Get
        Set(value As moneda)
            _moneda = value
            ' Keeps moneda_id in step with the assigned currency; assigning Nothing leaves
            ' moneda_id as it was.
            If value IsNot Nothing Then moneda_id = value.id
        End Set
    End Property

    Public Property lst_forma_pago_sucursal As List(Of forma_pago_sucursal)
        Get
            ' Branch rows are matched by their forma_pago_id column against this payment method.
            Return Lista(_lst_forma_pago_sucursal, "forma_pago_id")
        End Get
        Set(value As List(Of forma_pago_sucursal))
            _lst_forma_pago_sucursal = value
        End Set
    End Property

End Class
