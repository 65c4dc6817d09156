''' <summary>
''' Holds one line of a pre-invoice: a product or service with quantity, price, discount amount and
''' VAT, plus the stock item, warehouse, order and delivery line it refers to. Its planned
''' deliveries are preorden_entrega_linea rows found by prefactura_linea_id, and v_Subtotal is what
''' prefactura.v_Total adds up over all lines.
''' </summary>
Public Class prefactura_linea
    Inherits dbTABLAS

    Public Property prefactura_id As Integer
    Public Property cantidad As Decimal
    Public Property descripcion As String = ""
    Public Property precio As Decimal
    Public Property bonificacion As Decimal
    Public Property iva As Decimal
    Public Property suntuario As Boolean
    Public Property cod_bar As String = ""
    Public Property producto_stk_id As Integer
    Public Property producto_id As Integer
    Public Property servicio_id As Integer
    Public Property promocion_linea_id As Integer
    Public Property deposito_id As Integer
    Public Property orden_id As Integer
    Public Property orden_entrega_linea_id As Integer

    Private _producto_stk As producto_stk
    Private _producto As producto
    Private _deposito As deposito
    Private _lst_PreOrdenEntregaLinea As List(Of preorden_entrega_linea)

    ''' <summary>
    ''' The setter copies value.id into producto_stk_id; setting Nothing clears the cache but keeps
    ''' the old id.
    ''' </summary>
    Public Property Producto_stk As producto_stk
        Get
            Return Nav(_producto_stk, producto_stk_id)
        End Get
        Set(value As producto_stk)
            _producto_stk = value
            If value IsNot Nothing Then producto_stk_id = value.id
        End Set
    End Property

    Public Property Producto As producto
        Get
            Return Nav(_producto, producto_id)
        End Get
        Set(value As producto)
            _producto = value
            If value IsNot Nothing Then producto_id = value.id
        End Set
    End Property

    Public Property Deposito As deposito
        Get
            Return Nav(_deposito, deposito_id)
        End Get
        Set(value As deposito)
            _deposito = value
            If value IsNot Nothing Then deposito_id = value.id
        End Set
    End Property

    ''' <summary>The invoice line built from this line; set by factura_linea.vNPPrefacturaLinea.</summary>
    Public Property Factura_Linea As factura_linea

    ''' <summary>
    ''' The pre-delivery rows are found by their prefactura_linea_id column; assigning a list
    ''' replaces the cache.
    ''' </summary>
    Public Property lst_PreOrdenEntregaLinea As List(Of preorden_entrega_linea)
        Get
            Return Lista(_lst_PreOrdenEntregaLinea, "prefactura_linea_id")
        End Get
        Set(value As List(Of preorden_entrega_linea))
            _lst_PreOrdenEntregaLinea = value
        End Set
    End Property


    ''' <summary>precio × cantidad less the line's bonificacion.</summary>
    Public ReadOnly Property v_Subtotal As Decimal
        Get
            ' bonificacion is taken off as an amount, not a percentage, and iva is not applied
            ' here. For example, precio 100, cantidad 3 and bonificacion 20 give 280.
            Return precio * cantidad - bonificacion
        End Get
    End Property

End Class
