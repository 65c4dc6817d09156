Imports MySql.Data.MySqlClient

''' <summary>A line of a delivery order.</summary>
Public Class orden_entrega_linea
    Inherits dbTABLAS

    Public Property orden_entrega_id As Integer
    Public Property factura_linea_id As Integer
    Public Property producto_id As Integer
    Public Property deposito_id As Integer
    Public Property cantidad As Decimal
    Public Property cod_bar As String = ""
    Public Property descripcion As String = ""
    Public Property tipo_entrega As String = ""
    ''' <summary>
    ''' Each line carries its own delivery date and cancellation date, apart from its order's.
    ''' </summary>
    Public Property fecha_entrega As Date
    Public Property anulada As Date

    Private _Deposito As deposito
    Public Property Deposito As deposito
        Get
            Return Nav(_Deposito, deposito_id)
        End Get
        Set(value As deposito)
            _Deposito = value
        End Set
    End Property

    Private _Producto As producto
    Public Property Producto As producto
        Get
            Return Nav(_Producto, producto_id)
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _Factura_linea As factura_linea
    Public Property Factura_linea As factura_linea
        Get
            Return Nav(_Factura_linea, factura_linea_id)
        End Get
        Set(value As factura_linea)
            _Factura_linea = value
        End Set
    End Property

    Private _Orden_entrega As orden_entrega
    Public Property Orden_entrega As orden_entrega
        Get
            ' May already hold the shared instance set by orden_entrega.lstOrdenEntregaLinea or
            ' GetByfactura_linea_ids, so several lines can see one order object.
            Return Nav(_Orden_entrega, orden_entrega_id)
        End Get
        Set(value As orden_entrega)
            _Orden_entrega = value
        End Set
    End Property

    Private _lst_OrdenEntregaRetiroLinea As List(Of orden_entrega_retiro_linea)

    ''' <summary>The pickup lines of this line that are not cancelled.</summary>
    Public ReadOnly Property lstOrdenEntregaRetiroLineaActivas As List(Of orden_entrega_retiro_linea)
        Get
            ' The list from Lista also holds cancelled pickup lines; FindAll builds a new list on
            ' each call, so adding to the result does not change the stored list.
            Return Lista(_lst_OrdenEntregaRetiroLinea, "orden_entrega_linea_id").FindAll(Function(r) r.anulada = Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property vEstaAnulada As Boolean
        Get
            ' Date.MinValue in anulada means the line is active.
            Return anulada <> Date.MinValue
        End Get
    End Property

    ''' <summary>The quantity not yet picked up by active pickup lines.</summary>
    Public ReadOnly Property v_CantidadPendienteEntrega As Decimal
        Get
            ' Counts only active pickups, e.g. cantidad 5 with active pickups of 2 and 1 and a
            ' cancelled one of 4 leaves 2.
            Return cantidad - lstOrdenEntregaRetiroLineaActivas.Sum(Function(r) r.cantidad)
        End Get
    End Property

    ''' <summary>The delivery lines of these invoice lines; lines of the same order share one orden_entrega instance.</summary>
    Public Shared Function GetByfactura_linea_ids(ids As List(Of Integer), cn As MySqlConnection) As List(Of orden_entrega_linea)
        ' Matches on factura_linea_id, so an invoice line with several delivery lines yields all
        ' of them.
        Dim lista = ListarPorIds(Of orden_entrega_linea)(ids, "factura_linea_id")
        ' Fetches the parent orders of all found lines in one call and indexes them by id, so
        ' lines of the same order get the same instance.
        Dim ordenes = ListarPorIds(Of orden_entrega)(lista.Select(Function(l) l.orden_entrega_id)).ToDictionary(Function(o) o.id)
        For Each l In lista
            Dim oe As orden_entrega = Nothing
            ' A line whose order is not in the dictionary keeps Orden_entrega unset and resolves
            ' it later through its own getter.
            If ordenes.TryGetValue(l.orden_entrega_id, oe) Then l.Orden_entrega = oe
        Next
        Return lista
    End Function

    Public Shared Function FillListByFacturaLinea(ids As List(Of Integer), cn As MySqlConnection) As List(Of orden_entrega_linea)
        Return GetByfactura_linea_ids(ids, cn)
    End Function

    ''' <summary>
    ''' Shadows the base Clone only to return the typed copy; dbTABLAS.Clone decides how deep the
    ''' copy goes.
    ''' </summary>
    Public Shadows Function Clone() As orden_entrega_linea
        Return CType(MyBase.Clone, orden_entrega_linea)
    End Function

End Class
