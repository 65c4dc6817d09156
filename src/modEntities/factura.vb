Imports MySql.Data.MySqlClient

''' <summary>A sale invoice, credit note or debit note (tipo_factura) with its lines and payments.</summary>
Public Class factura
    Inherits dbTABLAS

    Private _entidad As entidad
    Private _cliente As cliente
    Private _usuario As usuario
    Private _sucursal As sucursal
    Private _pto_vta As pto_vta
    Private _prefactura As prefactura
    Private _proceso As proceso
    Private _comunicacion_linea As comunicacion_linea
    Private _lst_FacturaLinea As List(Of factura_linea)
    Private _lst_Pago As List(Of pago)

    Public Property tipo_factura As String = ""
    ''' <summary>Invoice letter: A, B, C, T, X...</summary>
    Public Property tipo As String = ""
    Public Property nro_factura As String = ""
    Public Property fecha As Date
    Public Property vencimiento As Date
    Public Property entidad_id As Integer
    Public Property usuario_id As Integer
    Public Property sucursal_id As Integer
    Public Property pto_vta_id As Integer
    Public Property prefactura_id As Integer
    Public Property proceso_id As Integer
    Public Property comunicacion_linea_id As Integer
    Public Property conciliado As Boolean
    Public Property observacion As String = ""
    Public Property ticket_proforma As String = ""
    Public Property fe_request As String = ""
    Public Property fe_response As String = ""

    ''' <summary>Payment method of the special promotion (only the orphan promotion handlers use it).</summary>
    Public Property v_FormaPagoPromocionEspecial As forma_pago

#Region "Navegacion"
    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, entidad_id)
        End Get
        Set(value As entidad)
            _entidad = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

    Public Property Cliente As cliente
        Get
            Return Nav(_cliente, entidad_id)
        End Get
        Set(value As cliente)
            _cliente = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

    Public Property Usuario As usuario
        Get
            Return Nav(_usuario, usuario_id)
        End Get
        Set(value As usuario)
            _usuario = value
            If value IsNot Nothing Then usuario_id = value.id
        End Set
    End Property

    Public Property Sucursal As sucursal
        Get
            Return Nav(_sucursal, sucursal_id)
        End Get
        Set(value As sucursal)
            _sucursal = value
            If value IsNot Nothing Then sucursal_id = value.id
        End Set
    End Property

    Public Property Pto_vta As pto_vta
        Get
            Return Nav(_pto_vta, pto_vta_id)
        End Get
        Set(value As pto_vta)
            _pto_vta = value
            If value IsNot Nothing Then pto_vta_id = value.id
        End Set
    End Property

    Public Property Prefactura As prefactura
        Get
            Return Nav(_prefactura, prefactura_id)
        End Get
        Set(value As prefactura)
            _prefactura = value
            If value IsNot Nothing Then prefactura_id = value.id
        End Set
    End Property

    Public Property Proceso As proceso
        Get
            Return Nav(_proceso, proceso_id)
        End Get
        Set(value As proceso)
            _proceso = value
            If value IsNot Nothing Then proceso_id = value.id
        End Set
    End Property

    Public Property Comunicacion_linea As comunicacion_linea
        Get
            Return Nav(_comunicacion_linea, comunicacion_linea_id)
        End Get
        Set(value As comunicacion_linea)
            _comunicacion_linea = value
        End Set
    End Property

    Public Property lst_FacturaLinea As List(Of factura_linea)
        Get
            Return Lista(_lst_FacturaLinea, "factura_id")
        End Get
        Set(value As List(Of factura_linea))
            _lst_FacturaLinea = value
        End Set
    End Property

    Public Property lst_Pago As List(Of pago)
        Get
            Return Lista(_lst_Pago, "factura_id")
        End Get
        Set(value As List(Of pago))
            _lst_Pago = value
        End Set
    End Property

    ''' <summary>The payment methods the invoice was paid with (one per payment).</summary>
    Public ReadOnly Property lst_FacturaFormaPago As List(Of factura_forma_pago)
        Get
            Return lst_Pago.Select(Function(p) New factura_forma_pago With {.factura_id = id, .forma_pago_id = p.forma_pago_id}).ToList
        End Get
    End Property
#End Region

#Region "Virtuales"
    Private ReadOnly Property LineasVigentes As IEnumerable(Of factura_linea)
        Get
            Return lst_FacturaLinea.Where(Function(l) l.EstadoFila <> "D"c)
        End Get
    End Property

    ''' <summary>The invoice total: the sum of the line subtotals (negative for a credit note,
    ''' whose prices are negated). Financing interest is not included.</summary>
    Public ReadOnly Property v_TotalFactura As Decimal
        Get
            Return LineasVigentes.Sum(Function(l) l.v_Subtotal)
        End Get
    End Property

    ''' <summary>The base for general promotions: the total without the general promotion lines
    ''' (promotion lines with no price of their own).</summary>
    Public ReadOnly Property v_TotSinBonifGral As Decimal
        Get
            Return LineasVigentes.Where(Function(l) Not (l.promocion_linea_id > 0 AndAlso l.precio = 0)).Sum(Function(l) l.v_Subtotal)
        End Get
    End Property

    ''' <summary>Type X: a pre-invoice, not yet a fiscal document.</summary>
    Public ReadOnly Property v_isPreFactura As Boolean
        Get
            Return tipo = "X"
        End Get
    End Property

    ''' <summary>Card payments, recognised as the form does: by the payment method's name.</summary>
    Private ReadOnly Property PagosTarjeta As IEnumerable(Of pago)
        Get
            Return lst_Pago.Where(Function(p) p.Forma_pago.nombre.ToLower.Contains("tarjeta"))
        End Get
    End Property

    Public ReadOnly Property v_isHavePagoTarjeta As Boolean
        Get
            Return PagosTarjeta.Any
        End Get
    End Property

    ''' <summary>Every card payment has its batch and its coupon.</summary>
    Public ReadOnly Property v_isHaveCompleteDataPagoTarjeta As Boolean
        Get
            Return PagosTarjeta.All(Function(p) p.PagoTarjeta.Lote_ IsNot Nothing AndAlso p.PagoTarjeta.cupon <> 0)
        End Get
    End Property

    ''' <summary>Some line already has a delivery order line stored in the database.</summary>
    Public ReadOnly Property v_TieneOEntregaEnBD As Boolean
        Get
            Return lst_FacturaLinea.Exists(Function(l) l.v_orden_entrega_linea_id > 0 OrElse l.lst_OrdenEntregaLinea.Exists(Function(o) o.id > 0))
        End Get
    End Property

    ''' <summary>The stock units already on the lines.</summary>
    Public ReadOnly Property lst_Productos_stk As List(Of producto_stk)
        Get
            Return LineasVigentes.Where(Function(l) l.producto_stk_id > 0).Select(Function(l) l.Producto_stk).ToList
        End Get
    End Property
#End Region

    Public Sub FillByfactura(id As Integer, cn As MySqlConnection)
        Llenar(id, cn)
    End Sub

    ''' <summary>A copy of the header. Its lines and payments are not shared with this invoice:
    ''' they load again from the database by id on first read (none for a new invoice).</summary>
    Public Shadows Function Clone() As factura
        Dim f = DirectCast(MyBase.Clone, factura)
        f._lst_FacturaLinea = Nothing
        f._lst_Pago = Nothing
        Return f
    End Function

    ''' <summary>The next number of the series: type letter, document kind (tipo_factura), branch,
    ''' conciliado and point of sale (pto_vta_id "" or 0: every point of sale).</summary>
    Public Function ReturnLastNro(sucursal_id As Integer, tipo As String, conciliado As Boolean, pto_vta_id As Object) As Integer
        Dim sql = "SELECT IFNULL(MAX(CAST(SUBSTRING_INDEX(nro_factura, '-', -1) AS UNSIGNED)), 0) FROM factura" &
                  " WHERE sucursal_id = ?p0 AND tipo = ?p1 AND conciliado = ?p2 AND tipo_factura = ?p3"
        Dim ptoVta = If(pto_vta_id Is Nothing OrElse pto_vta_id.ToString.Trim = "", 0, CInt(pto_vta_id))
        If ptoVta > 0 Then sql &= " AND pto_vta_id = ?p4"
        Using cmd = Comando(sql, Nothing, Nothing, sucursal_id, tipo, conciliado, If(tipo_factura = "", "VENTA", tipo_factura), ptoVta)
            Return CInt(cmd.ExecuteScalar) + 1
        End Using
    End Function

    ''' <summary>True when a stored document of the same kind and type already has this number
    ''' (the row with id excluirId does not count).</summary>
    Public Function get_nroRepetido(excluirId As Integer) As Boolean
        Using cmd = Comando("SELECT COUNT(*) FROM factura WHERE nro_factura = ?p0 AND tipo = ?p1 AND tipo_factura = ?p2 AND conciliado = ?p3 AND id <> ?p4",
                            Nothing, Nothing, nro_factura, tipo, If(tipo_factura = "", "VENTA", tipo_factura), conciliado, excluirId)
            Return CInt(cmd.ExecuteScalar) > 0
        End Using
    End Function

#Region "Listas"
    Public Shared Function GetByIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of factura)
        Return ListarPorIds(Of factura)(ids)
    End Function

    ''' <summary>Invoices by number ("" any), date range (when filtrarFecha), entity (0 any), branch
    ''' (0 any), conciliado ("SI", "NO" or "AMBOS"), kind (only "VENTA" unless incluirNotas), point of
    ''' sale (0 any), seller (0 any) and type letter (Nothing or "" any). tipoEntidad and the
    ''' parameters after tipo only keep the callers' argument shape: they filter nothing.</summary>
    Public Shared Function FillListByParameters(cn As MySqlConnection, nro_factura As String, desde As Date, hasta As Date, entidad_id As Integer,
                                                filtrarFecha As Boolean, tipoEntidad As String, sucursal_id As Integer, conciliado As String,
                                                incluirNotas As Boolean, pto_vta_id As Integer, usuario_id As Integer,
                                                Optional tipo As String = Nothing, Optional p14 As Object = Nothing, Optional p15 As Object = Nothing,
                                                Optional p16 As Object = Nothing, Optional p17 As Object = Nothing, Optional p18 As Object = Nothing,
                                                Optional p19 As Object = Nothing, Optional p20 As Object = Nothing, Optional p21 As Object = Nothing,
                                                Optional p22 As Object = Nothing, Optional p23 As Object = Nothing, Optional p24 As Object = Nothing,
                                                Optional p25 As Object = Nothing, Optional p26 As Object = Nothing, Optional p27 As Object = Nothing,
                                                Optional p28 As Object = Nothing) As List(Of factura)
        Dim cond As New List(Of String), valores As New List(Of Object)
        Dim agregar = Sub(c As String, v As Object)
                          cond.Add(c & " ?p" & valores.Count)
                          valores.Add(v)
                      End Sub
        If If(nro_factura, "").Trim <> "" Then agregar("nro_factura =", nro_factura.Trim)
        If filtrarFecha Then
            If desde <> Date.MinValue Then agregar("fecha >=", desde.Date)
            If hasta <> Date.MinValue Then agregar("fecha <", hasta.Date.AddDays(1))
        End If
        If entidad_id > 0 Then agregar("entidad_id =", entidad_id)
        If sucursal_id > 0 Then agregar("sucursal_id =", sucursal_id)
        Select Case If(conciliado, "").Trim.ToUpper
            Case "SI", "CONCILIADO" : agregar("conciliado =", True)
            Case "NO", "NO CONCILIADO" : agregar("conciliado =", False)
        End Select
        If Not incluirNotas Then agregar("tipo_factura =", "VENTA")
        If pto_vta_id > 0 Then agregar("pto_vta_id =", pto_vta_id)
        If usuario_id > 0 Then agregar("usuario_id =", usuario_id)
        If If(tipo, "").Trim <> "" Then agregar("tipo =", tipo.Trim)
        Return Listar(Of factura)(If(cond.Count > 0, String.Join(" AND ", cond), "1 = 1") & " ORDER BY fecha, id", valores.ToArray)
    End Function

    ''' <summary>Invoices of these points of sale between the dates (whole days), of the kind
    ''' tipoFactura ("" any), with this conciliado, of this entity (0 any).</summary>
    Public Shared Function FillListByPtoVenta(ptoVtaIds As List(Of Integer), desde As Date, hasta As Date, conciliado As Boolean, tipoFactura As String, entidad_id As Integer) As List(Of factura)
        If ptoVtaIds Is Nothing OrElse ptoVtaIds.Count = 0 Then Return New List(Of factura)
        Dim valores As New List(Of Object) From {desde.Date, hasta.Date.AddDays(1), conciliado, If(tipoFactura, "").Trim, entidad_id}
        Dim cond = "pto_vta_id IN (" & Marcadores(ptoVtaIds.Distinct, valores) & ") AND fecha >= ?p0 AND fecha < ?p1 AND conciliado = ?p2"
        If If(tipoFactura, "").Trim <> "" Then cond &= " AND tipo_factura = ?p3"
        If entidad_id > 0 Then cond &= " AND entidad_id = ?p4"
        Return Listar(Of factura)(cond & " ORDER BY nro_factura", valores.ToArray)
    End Function

    ''' <summary>Loads the lines (each pointing back to its invoice) and the payments of all the
    ''' invoices, one query each, and, when conEntidades, their entities too. Returns the same list.</summary>
    Public Shared Function CargarRelaciones(lista As List(Of factura), Optional cn As MySqlConnection = Nothing, Optional conEntidades As Boolean = True) As List(Of factura)
        If lista Is Nothing Then Return New List(Of factura)
        Dim ids = lista.Select(Function(f) f.id).Where(Function(i) i > 0).Distinct.ToList
        If ids.Count = 0 Then Return lista
        Dim lineas = ListarPorIds(Of factura_linea)(ids, "factura_id").ToLookup(Function(l) l.factura_id)
        Dim pagos = ListarPorIds(Of pago)(ids, "factura_id").ToLookup(Function(p) p.factura_id)
        Dim entidades = If(conEntidades, ListarPorIds(Of entidad)(lista.Select(Function(f) f.entidad_id)).ToDictionary(Function(e) e.id), Nothing)
        For Each f In lista.Where(Function(x) x.id > 0)
            f.lst_FacturaLinea = lineas(f.id).ToList
            For Each l In f.lst_FacturaLinea
                l.Factura = f
            Next
            f.lst_Pago = pagos(f.id).ToList
            Dim e As entidad = Nothing
            If conEntidades AndAlso entidades.TryGetValue(f.entidad_id, e) Then f.Entidad = e
        Next
        Return lista
    End Function
#End Region

#Region "Tipo de comprobante"
    Private Shared Function EsResponsableInscripto(condicion As String) As Boolean
        Dim c = If(condicion, "").ToUpper.Replace(".", "").Trim
        Return c = "RI" OrElse (c.Contains("INSCRIPTO") AndAlso Not c.Contains("NO INSCRIPTO"))
    End Function

    ''' <summary>The invoice letters the company may issue to the customer (Argentine rules): a
    ''' responsable inscripto company gives A to a responsable inscripto customer and B to any other;
    ''' a monotributo or exento company gives C. The fiscal letter comes first (unless conLetra is
    ''' False); then conT adds T (fiscal ticket) and conX adds X (pre-invoice). soloX or soloT gives
    ''' only X or only T.</summary>
    Public Shared Function getTipoDeFactura(condIvaEmpresa As String, ivaCliente As String,
                                            Optional soloX As Boolean = False, Optional soloT As Boolean = False,
                                            Optional conLetra As Boolean = True, Optional conT As Boolean = True,
                                            Optional conX As Boolean = True) As IEnumerable(Of String)
        If soloX Then Return {"X"}
        If soloT Then Return {"T"}
        Dim tipos As New List(Of String)
        If conLetra Then
            If Not EsResponsableInscripto(condIvaEmpresa) Then
                tipos.Add("C")
            ElseIf EsResponsableInscripto(ivaCliente) Then
                tipos.Add("A")
            Else
                tipos.Add("B")
            End If
        End If
        If conT Then tipos.Add("T")
        If conX Then tipos.Add("X")
        Return tipos
    End Function
#End Region

End Class
