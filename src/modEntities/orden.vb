''' <summary>A repair order ("COMPOSTURA").</summary>
Public Class orden
    Inherits dbTABLAS

    Public Property nro_orden As String = ""
    Public Property entidad_id As Integer
    Public Property recibo_id As Integer
    Public Property facturada As Boolean

    Private _Cliente As cliente
    Public Property Cliente As cliente
        Get
            ' Resolves the client from entidad_id through Nav, with _Cliente as its backing field.
            Return Nav(_Cliente, entidad_id)
        End Get
        Set(value As cliente)
            ' Sets only the backing field; unlike forma_pago.Moneda it leaves entidad_id
            ' unchanged, so that id must be set separately before saving.
            _Cliente = value
        End Set
    End Property

    Private _Recibo As recibo
    Public Property Recibo As recibo
        Get
            Return Nav(_Recibo, recibo_id)
        End Get
        Set(value As recibo)
            _Recibo = value
        End Set
    End Property

    Private _lst_OrdenLinea As List(Of orden_linea)
    Public Property lst_OrdenLinea As List(Of orden_linea)
        Get
            ' Order lines are matched by their orden_id column against this order.
            Return Lista(_lst_OrdenLinea, "orden_id")
        End Get
        Set(value As List(Of orden_linea))
            _lst_OrdenLinea = value
        End Set
    End Property

    ''' <summary>The order lines' descriptions, comma separated.</summary>
    Public ReadOnly Property v_Productos As String
        Get
            ' An order with no lines gives an empty string.
            Return String.Join(", ", lst_OrdenLinea.Select(Function(l) l.descripcion))
        End Get
    End Property

    Public ReadOnly Property v_precioTotal As Decimal
        Get
            ' Adds each line's precio once with no quantity factor, e.g. lines of 100 and 250 give
            ' 350; with no lines the total is 0.
            Return lst_OrdenLinea.Sum(Function(l) l.precio)
        End Get
    End Property

End Class
