''' <summary>
''' Holds a planned delivery of part of a pre-invoice line: quantity, product, bar code, warehouse
''' and delivery type. prefactura_linea.lst_PreOrdenEntregaLinea finds these rows by
''' prefactura_linea_id.
''' </summary>
Public Class preorden_entrega_linea
    Inherits dbTABLAS

    Public Property prefactura_linea_id As Integer
    Public Property cantidad As Decimal
    Public Property cod_bar As String = ""
    Public Property deposito_id As Integer
    Public Property descripcion As String = ""
    Public Property producto_id As Integer
    Public Property tipo_entrega As String = ""

    Private _deposito As deposito
    Private _producto As producto

    ''' <summary>
    ''' The setter copies value.id into deposito_id; setting Nothing clears the cache but keeps the
    ''' old deposito_id.
    ''' </summary>
    Public Property Deposito As deposito
        Get
            Return Nav(_deposito, deposito_id)
        End Get
        Set(value As deposito)
            _deposito = value
            If value IsNot Nothing Then deposito_id = value.id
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

End Class
