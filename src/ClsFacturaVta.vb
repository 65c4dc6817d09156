' Builds a sales invoice in the inherited Factura object from one of two sources and shows its
' lines in a grid. CargarFactura fills the header from the Orden property. For an order with a
' positive id it also adds one summary line, plus a single current-account payment when the order
' has a receipt. CargarPrefacturaEnFactura copies the header, lines, delivery lines and payments
' from the inherited Prefactura, and skips order-linked lines whose ledger lookup shows no
' positive amount. ActualizarGrilla runs after either loader: it reads Factura.lst_FacturaLinea
' and binds a grouped projection of it to a DataGridView.
Partial Public Class ClsFacturaVta
    Inherits modVentas.ClsFacturaVta

    Private ClsCom As New modComunicacion.ClsComunicacion(modEntities.ClsVariablesSesion.Instancia)
    Private _orden As modEntities.orden
    ''' <summary>The communication line the invoice's save inserted (written again when that save is retried).</summary>
    Private _comunicacion_linea_grabada As modEntities.comunicacion_linea
    Private _lst_ProductosQueNoSeCargaron As New List(Of modEntities.producto)
    Private _lst_ProductosStkQueNoSeCargaron As New List(Of modEntities.producto_stk)
    Private _lst_Factura As New List(Of modEntities.factura)
    Private Const EncabezadoInsertCredDeb As String = "INSERT INTO cred_deb (observaciones,cred_deb_linea_id,factura_linea_id,caracteristica_id) VALUES "

    Public Property Orden As modEntities.orden
        Get
            ' Creates an empty order on first read, so CargarFactura can dereference Orden without
            ' a null check; setting Nothing only lasts until the next read.
            If _orden Is Nothing Then _orden = New modEntities.orden
            Return _orden
        End Get
        Set(value As modEntities.orden)
            _orden = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Orden: the getter never returns Nothing, even after the property was
    ''' set to Nothing.
    ''' </summary>
    Public Property lst_ProductosQueNoSeCargaron As List(Of modEntities.producto)
        Get
            If _lst_ProductosQueNoSeCargaron Is Nothing Then _lst_ProductosQueNoSeCargaron = New List(Of modEntities.producto)
            Return _lst_ProductosQueNoSeCargaron
        End Get
        Set(value As List(Of modEntities.producto))
            _lst_ProductosQueNoSeCargaron = value
        End Set
    End Property

    Public Property lst_ProductosStkQueNoSeCargaron As List(Of modEntities.producto_stk)
        Get
            If _lst_ProductosStkQueNoSeCargaron Is Nothing Then _lst_ProductosStkQueNoSeCargaron = New List(Of modEntities.producto_stk)
            Return _lst_ProductosStkQueNoSeCargaron
        End Get
        Set(value As List(Of modEntities.producto_stk))
            _lst_ProductosStkQueNoSeCargaron = value
        End Set
    End Property

    Public Property lst_Factura As List(Of modEntities.factura)
        Get
            If _lst_Factura Is Nothing Then _lst_Factura = New List(Of modEntities.factura)
            Return _lst_Factura
        End Get
        Set(value As List(Of modEntities.factura))
            _lst_Factura = value
        End Set
    End Property


    ''' <summary>
    ''' Fills the inherited Factura from Orden, and concil is stored as its conciliado flag. Orden
    ''' needs a client with an entity and at least one order line, because
    ''' Orden.lst_OrdenLinea.First throws on an empty list.
    ''' </summary>
    Public Sub CargarFactura(concil As Boolean)
        With Factura
            .EstadoFila = "N"c
            .tipo_factura = "VENTA"
            .Entidad = Orden.Cliente.Entidad
            .entidad_id = Orden.Cliente.Entidad.id
            .conciliado = concil
            .Sucursal = modEntities.ClsVariablesSesion.Instancia.Sucursal
            .sucursal_id = modEntities.ClsVariablesSesion.Instancia.Sucursal.id
            ' Only the first order line's communication is taken, even when the order has several
            ' lines; it is then marked 'U' and tagged with the order number through observaciones.
            .Comunicacion_linea.Comunicacion = Orden.lst_OrdenLinea.First.Comunicacion_Linea.Comunicacion
            .Comunicacion_linea.Comunicacion.EstadoFila = "U"c
            .Comunicacion_linea.observaciones = Orden.nro_orden
        End With

        ' An order without a positive id leaves the invoice with just the header and no lines or
        ' payments.
        If Orden.id > 0 Then
            ' The whole order collapses into one line of quantity 1 at the order's total price,
            ' with currency 1 and no bonus, e.g. an order totalling 500 becomes a single line of 1
            ' x 500.
            Dim _linea As New modEntities.factura_linea
            With _linea
                .moneda_id = 1
                .cantidad = 1
                .descripcion = "COMPOSTURA NRO: " & Orden.nro_orden & " PARA " & Orden.v_Productos
                .precio = Orden.v_precioTotal
                .orden_id = Orden.id
                .bonificacion = 0
            End With

            Factura.lst_FacturaLinea.Add(_linea)

            ' The payment amount is the receipt total, not the order total, paid as one instalment
            ' due today. If no payment form has tipo exactly 'CTA CTE', Find returns Nothing and
            ' reading .id throws.
            If Orden.recibo_id > 0 Then
                Dim _pago As New modEntities.pago
                With _pago
                    .forma_pago_id = modEntities.ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE").id
                    .importe = Orden.Recibo.v_total
                    .PagoCtaCte.cuotas = 1
                    .PagoCtaCte.vencimiento = modEntities.ClsMain.FechaHoy
                End With
                Factura.lst_Pago.Add(_pago)
            End If

        End If

    End Sub

    ''' <summary>
    ''' With agruparPorDeposito False the depot part of the key is always 0, so lines from different
    ''' depots merge, and the deposito, depositoOriginal and v_deposito_id columns then show only
    ''' the first line's values.
    ''' </summary>
    Public Sub ActualizarGrilla(dgv As DataGridView, Optional agruparPorDeposito As Boolean = True)
        ' The count includes lines marked 'D', so an invoice whose lines are all deleted binds an
        ' empty list rather than Nothing. Because bonificacion is in the grouping key, every line
        ' in a group has the same value, so the summed column is that value times the line count,
        ' e.g. two lines with 5 show 10. Each row keeps its source lines in lstFacturaLinea, and
        ' vProductoStkIDs joins their positive stock ids, e.g. "4, 7".
        If Factura.lst_FacturaLinea.Count > 0 Then
            ' Lines that share every key field (and the depot, when agruparPorDeposito) merge into
            ' one row. Quantity, bonificacion and v_Subtotal are summed, and all other columns come
            ' from the first line. Example: two lines for the same product at price 100 with
            ' quantities 1 and 2 show as one row with cant 3.
            dgv.DataSource = Factura.lst_FacturaLinea.Where(Function(l) l.EstadoFila <> "D").GroupBy(Function(k) New With {Key k.producto_id, Key k.orden_id, Key k.servicio_id, Key k.descripcion, Key k.precio, Key k.bonificacion, Key k.promocion_linea_id, Key k.descuento, Key .depositoAgrupa = If(agruparPorDeposito, k.v_v_Deposito.id, 0)}, Function(l) l). _
                Select(Function(l) New With {.cant = l.Sum(Function(x) x.cantidad),
                                             .descripcion = l.First.descripcion,
                                             .precio = l.First.precio,
                                             .bonificacion = l.Sum(Function(x) x.bonificacion),
                                             .v_Subtotal = l.Sum(Function(x) x.v_Subtotal),
                                             .suntuario = l.First.suntuario,
                                             .vImporteIva = l.First.vImporteIva,
                                             .producto_id = l.First.producto_id,
                                             .producto_stk_id = l.First.producto_stk_id,
                                             .orden_id = l.First.orden_id,
                                             .servicio_id = l.First.servicio_id,
                                             .promocion_linea_id = l.First.promocion_linea_id,
                                             .cod_bar = l.First.cod_bar,
                                             .v_CodigoBarra = l.First.v_CodigoBarra,
                                             .v_LibroDiario = l.First.v_LibroDiario,
                                             .Producto = l.First.Producto,
                                             .deposito = l.First.v_v_Deposito.nombre,
                                             .depositoOriginal = l.First.v_depositoFacuraLinea,
                                             .v_EsCombo = l.First.v_EsCombo,
                                             .id = l.First.id,
                                             .Servicio = l.First.Servicio,
                                             .v_deposito_id = l.First.Producto_stk.v_deposito_id,
                                             .lstFacturaLinea = l.ToList,
                                             .lstProductoStk = l.ToList.FindAll(Function(x) x.producto_stk_id > 0).Select(Function(x) x.Producto_stk).ToList,
                                             .vProductoStkIDs = String.Join(", ", l.ToList.FindAll(Function(x) x.producto_stk_id > 0).Select(Function(x) x.producto_stk_id))}).ToList
        Else
            dgv.DataSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends to Factura's existing line and payment lists without clearing them, so a second call
    ''' duplicates everything. Each prefactura line must have a Producto_stk, since its producto_id
    ''' is read unconditionally.
    ''' </summary>
    Public Sub CargarPrefacturaEnFactura()
        With Factura

            .tipo_factura = "VENTA"
            .Cliente = Prefactura.Cliente
            .Entidad = Prefactura.Cliente.Entidad
            .entidad_id = Prefactura.Cliente.id
            .Usuario = Prefactura.Usuario
            .usuario_id = Prefactura.usuario_id

            .Sucursal = modEntities.ClsVariablesSesion.Instancia.Sucursal
            .sucursal_id = modEntities.ClsVariablesSesion.Instancia.Sucursal.id

            .observacion = Prefactura.observaciones

            For Each l_pf As modEntities.prefactura_linea In Prefactura.lst_PrefacturaLinea

                Dim l_f As New modEntities.factura_linea
                With l_f
                    ' Keeps a reference back to the source prefactura line on the new invoice
                    ' line.
                    .vNPPrefacturaLinea = l_pf
                    .producto_id = l_pf.Producto_stk.producto_id
                    .promocion_linea_id = l_pf.promocion_linea_id
                    .precio = l_pf.precio
                    .cantidad = l_pf.cantidad
                    .descripcion = l_pf.descripcion
                    .bonificacion = l_pf.bonificacion
                    .cod_bar = l_pf.cod_bar
                    .moneda_id = 1
                    .iva = l_pf.iva
                    .producto_stk_id = l_pf.producto_stk_id

                    ' The depot is copied only for a positive deposito_id; otherwise the line
                    ' keeps whatever depot it was created with.
                    If l_pf.deposito_id > 0 Then
                        .Deposito = l_pf.Deposito
                        .v_deposito_id = l_pf.deposito_id
                    End If

                    .servicio_id = l_pf.servicio_id
                    .orden_id = l_pf.orden_id
                    .v_orden_entrega_linea_id = l_pf.orden_entrega_linea_id
                End With

                For Each ol_pf As modEntities.preorden_entrega_linea In l_pf.lst_PreOrdenEntregaLinea
                    Dim ol_f As New modEntities.orden_entrega_linea
                    With ol_f
                        ' All delivery lines of one prefactura line receive the same id, that
                        ' line's orden_entrega_linea_id, when it is positive; e.g. id 12 with two
                        ' pre-delivery lines gives both the id 12.
                        If l_pf.orden_entrega_linea_id > 0 Then .id = l_pf.orden_entrega_linea_id
                        .cantidad = ol_pf.cantidad
                        .cod_bar = ol_pf.cod_bar
                        .deposito_id = ol_pf.deposito_id
                        .Deposito = ol_pf.Deposito
                        .descripcion = ol_pf.descripcion
                        .producto_id = ol_pf.producto_id
                        .Producto = ol_pf.Producto
                        .tipo_entrega = ol_pf.tipo_entrega
                    End With
                    l_f.lst_OrdenEntregaLinea.Add(ol_f)
                Next

                ' An order-linked line is kept only when its ledger lookup returns a positive
                ' amount. The entry is loaded by orden_id, then FillSaldoCuotaByComprobanteCuota
                ' is queried with its entity, voucher, account and instalment. The line is added
                ' only if the first returned row has v_Importe > 0, storing the entry in
                ' libro_diario_tmp. E.g. a result of 0 or no rows drops the line silently, while
                ' 150 keeps it.
                If l_f.orden_id > 0 Then
                    Dim _lib_dia As New modEntities.libro_diario
                    _lib_dia.FillBylibro_diario(l_f.orden_id, modEntities.ClsVariablesSesion.Instancia.getConn)
                    Dim _lst_ld As List(Of modEntities.libro_diario) = modEntities.libro_diario.FillSaldoCuotaByComprobanteCuota(_lib_dia.entidad_id, _lib_dia.comprobante, _lib_dia.cuenta_id, _lib_dia.cuota)
                    If _lst_ld IsNot Nothing AndAlso _lst_ld.Count > 0 AndAlso _lst_ld.First.v_Importe > 0 Then
                        l_f.libro_diario_tmp = _lib_dia
                        .lst_FacturaLinea.Add(l_f)
                    End If
                Else
                    .lst_FacturaLinea.Add(l_f)
                End If
            Next

            ' Every prefactura payment copies its amount and form. Card, cheque and
            ' current-account details are each copied only when the matching pre-record has a
            ' positive id, so one payment can carry several of them.
            For Each p_pf As modEntities.prefactura_pago In Prefactura.lst_PrefacturaPago
                Dim p_f As New modEntities.pago

                p_f.importe = p_pf.importe
                p_f.forma_pago_id = p_pf.forma_pago_id
                .lst_Pago.Add(p_f)

                If p_pf.PrePagoTarjeta.id > 0 Then
                    With p_f.PagoTarjeta
                        .cuotas = p_pf.PrePagoTarjeta.cuotas
                        .cupon = p_pf.PrePagoTarjeta.cupon
                        .fecha = p_pf.PrePagoTarjeta.fecha
                        .lote = p_pf.PrePagoTarjeta.lote
                        .tarjeta_cobro_id = p_pf.PrePagoTarjeta.tarjeta_cobro_id
                    End With
                End If

                If p_pf.PreCheque.id > 0 Then
                    With p_f.Cheque
                        .importe = p_pf.PreCheque.importe
                        .banco = p_pf.PreCheque.banco
                        .fecha_emision = p_pf.PreCheque.fecha_emision
                        .nro_cheque = p_pf.PreCheque.nro_cheque
                        .pertenece = p_pf.PreCheque.pertenece
                        .vencimiento = p_pf.PreCheque.vencimiento
                    End With
                End If

                If p_pf.PrepagoCtacte.id > 0 Then
                    With p_f.PagoCtaCte
                        .cuotas = p_pf.PrepagoCtacte.cuotas
                        .interes = p_pf.PrepagoCtacte.interes
                        .vencimiento = p_pf.PrepagoCtacte.vencimiento
                        ' pago_id takes the prefactura payment's id, not an id belonging to the
                        ' new pago.
                        .pago_id = p_pf.id
                    End With
                End If

            Next

            ' When v_TieneOEntregaEnBD is true, an extra current-account payment for the whole
            ' invoice total is appended after the copied payments. It uses the session company's
            ' single-instalment plan and falls due one month from today, e.g. a total of 1000
            ' yields one payment of 1000 in 1 cuota. The form is matched by a lowercase name
            ' containing 'cta cte', unlike the exact tipo match in CargarFactura. If no form or
            ' plan matches, Find returns Nothing and the member reads below throw.
            If .v_TieneOEntregaEnBD Then
                Dim _pago As New modEntities.pago
                _pago.importe = .v_TotalFactura
                _pago.forma_pago_id = modEntities.ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.nombre.ToLower.Contains("cta cte")).id
                .lst_Pago.Add(_pago)

                Dim _plan As modEntities.planes_financiacion = modEntities.ClsEnumerados.Instancia.lst_PlanesFinanciacion.Find(Function(x) x.empresa_id = modEntities.ClsVariablesSesion.Instancia.Empresa.id And x.cuota = 1)
                With _pago.PagoCtaCte
                    .cuotas = _plan.cuota
                    .interes = _plan.interes
                    .vencimiento = modEntities.ClsMain.FechaHoy.AddMonths(1)
                End With

            End If

        End With

    End Sub

End Class
