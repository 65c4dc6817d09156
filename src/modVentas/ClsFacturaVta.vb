Imports System.Globalization
Imports modEntities

''' <summary>
''' Base of the invoice logic (base.ClsFacturaVta): the invoice being built with its current line,
''' payment and promotion, the financing interest and VAT of its lines, and the saving of its
''' payments. Works on the session's connection and open transaction (ClsMain).
''' </summary>
Public Class ClsFacturaVta
    Inherits ClsMain

    ''' <summary>Adicionales of factura_linea with the line's share of each kind of interest.</summary>
    Private Const ClaveInteresCtaCte As String = "interes_ctacte"
    Private Const ClaveInteresTarjeta As String = "interes_tarjeta"

    Private _factura As factura
    Private _prefactura As prefactura
    Private _prefacturaAsignada As Boolean
    Private _facturaLinea As factura_linea
    Private _pago As pago
    Private _promocionLinea As promocion_linea
    Private _lst_Producto_stk As List(Of producto_stk)
    Private _lst_PromocionesSeleccionada As List(Of promocion_linea)
    Private _lstNCAnticipos As List(Of factura)
    Private _fiscalLote As fiscal_lote
    Private _servicioSenia As servicio
    ''' <summary>The rates stripped by RecalcularImpuestos(f, False), until the call with True.</summary>
    Private ReadOnly _ivaAnterior As New Dictionary(Of factura_linea, Decimal)

    Public Sub New()
    End Sub

#Region "Propiedades"
    Public Property Factura As factura
        Get
            If _factura Is Nothing Then _factura = New factura
            Return _factura
        End Get
        Set(value As factura)
            _factura = value
        End Set
    End Property

    ''' <summary>The original invoice a credit note is made from (Nothing for other invoices).</summary>
    Public Property FacturaDeNota As factura

    ''' <summary>
    ''' The pre-invoice: the one assigned, else the invoice's own (Factura.Prefactura) when the invoice
    ''' comes from one (prefactura_id &gt; 0), else a new empty one. Never Nothing.
    ''' </summary>
    Public Property Prefactura As prefactura
        Get
            If Not _prefacturaAsignada AndAlso Factura.prefactura_id > 0 Then Return Factura.Prefactura
            If _prefactura Is Nothing Then _prefactura = New prefactura
            Return _prefactura
        End Get
        Set(value As prefactura)
            _prefactura = value
            _prefacturaAsignada = value IsNot Nothing
        End Set
    End Property

    ''' <summary>The line being worked on; after setting Nothing the next read gives a new line.</summary>
    Public Property FacturaLinea As factura_linea
        Get
            If _facturaLinea Is Nothing Then _facturaLinea = New factura_linea
            Return _facturaLinea
        End Get
        Set(value As factura_linea)
            _facturaLinea = value
        End Set
    End Property

    ''' <summary>The payment being worked on; after setting Nothing the next read gives a new payment.</summary>
    Public Property Pago As pago
        Get
            If _pago Is Nothing Then _pago = New pago
            Return _pago
        End Get
        Set(value As pago)
            _pago = value
        End Set
    End Property

    Public Property PromocionLinea As promocion_linea
        Get
            If _promocionLinea Is Nothing Then _promocionLinea = New promocion_linea
            Return _promocionLinea
        End Get
        Set(value As promocion_linea)
            _promocionLinea = value
        End Set
    End Property

    ''' <summary>The stock units about to be added as lines.</summary>
    Public Property lst_Producto_stk As List(Of producto_stk)
        Get
            If _lst_Producto_stk Is Nothing Then _lst_Producto_stk = New List(Of producto_stk)
            Return _lst_Producto_stk
        End Get
        Set(value As List(Of producto_stk))
            _lst_Producto_stk = value
        End Set
    End Property

    Public Property lst_PromocionesSeleccionada As List(Of promocion_linea)
        Get
            If _lst_PromocionesSeleccionada Is Nothing Then _lst_PromocionesSeleccionada = New List(Of promocion_linea)
            Return _lst_PromocionesSeleccionada
        End Get
        Set(value As List(Of promocion_linea))
            _lst_PromocionesSeleccionada = value
        End Set
    End Property

    ''' <summary>The credit notes built by NotaCreditoDeAnticipo for advances of the other conciliation.</summary>
    Public Property lstNCAnticipos As List(Of factura)
        Get
            If _lstNCAnticipos Is Nothing Then _lstNCAnticipos = New List(Of factura)
            Return _lstNCAnticipos
        End Get
        Set(value As List(Of factura))
            _lstNCAnticipos = value
        End Set
    End Property

    ''' <summary>The fiscal batch of conciliated type T invoices (id 0 until it is saved).</summary>
    Public Property FiscalLote As fiscal_lote
        Get
            If _fiscalLote Is Nothing Then _fiscalLote = New fiscal_lote
            Return _fiscalLote
        End Get
        Set(value As fiscal_lote)
            _fiscalLote = value
        End Set
    End Property

    ''' <summary>The deposit (seña) service: the servicio whose id the parametro "SERVICIO SENA" holds
    ''' (an empty servicio when it is not set).</summary>
    Public ReadOnly Property ServicioSenia As servicio
        Get
            If _servicioSenia Is Nothing Then
                _servicioSenia = New servicio
                Dim id As Integer
                If Integer.TryParse(parametro.GetValor("SERVICIO SENA", "0", "Id del servicio que se usa para cobrar señas (anticipos)"), id) AndAlso id > 0 Then
                    _servicioSenia.Llenar(id)
                End If
            End If
            Return _servicioSenia
        End Get
    End Property
#End Region

#Region "Impuestos e intereses"
    ''' <summary>
    ''' Recomputes the VAT of the lines (in memory) after the invoice's letter changed; called with False
    ''' and then with True. Prices include VAT (factura_linea.v_Subtotal), so what the customer pays stays;
    ''' only the VAT rate, and with it the split into neto and VAT (vImporteIva), changes.
    ''' With conIva False the VAT is stripped: every line gets rate 0 (the whole price is neto).
    ''' With conIva True every line gets the rate of the invoice's letter: 0 for a non-conciliated
    ''' invoice and for the letters without VAT (C, E, X); otherwise the product's rate (ObtenerIVA) or
    ''' the service's; a line with neither (promotion, order, advance) keeps the rate it had before the
    ''' strip, or takes the rate of the invoice's largest product or service line when it had none.
    ''' </summary>
    Public Sub RecalcularImpuestos(f As factura, conIva As Boolean)
        Dim lineas = f.lst_FacturaLinea.Where(Function(l) l.EstadoFila <> "D"c).ToList
        If Not conIva Then
            For Each l In lineas
                If l.iva <> 0 Then _ivaAnterior(l) = l.iva
                l.iva = 0
            Next
            Return
        End If

        If Not f.conciliado OrElse {"C", "E", "X"}.Contains(f.tipo.Trim.ToUpper) Then
            lineas.ForEach(Sub(l) l.iva = 0)
        Else
            Dim tasas As New Dictionary(Of factura_linea, Decimal)
            For Each l In lineas
                If l.producto_id > 0 Then
                    tasas(l) = l.Producto.ObtenerIVA(l.Producto.lstProductoCalculo, True, 0, Date.MinValue, 0, 0)
                ElseIf l.servicio_id > 0 Then
                    tasas(l) = l.Servicio.iva
                End If
            Next
            Dim tasaGeneral As Decimal = tasas.OrderByDescending(Function(t) Math.Abs(t.Key.v_Subtotal)).Select(Function(t) t.Value).FirstOrDefault
            For Each l In lineas
                Dim anterior As Decimal = 0
                If tasas.ContainsKey(l) Then
                    l.iva = tasas(l)
                ElseIf _ivaAnterior.TryGetValue(l, anterior) AndAlso anterior <> 0 Then
                    l.iva = anterior
                Else
                    l.iva = tasaGeneral
                End If
            Next
        End If
        For Each l In lineas
            _ivaAnterior.Remove(l)
        Next
    End Sub

    ''' <summary>
    ''' Financing interest of the current-account payments. Each CTA CTE payment takes the interest %
    ''' of the company's financing plan (planes_financiacion) for its number of instalments (kept as
    ''' it is when there is no plan); the interest (pago.v_total - ImportePesos) and the financed amount
    ''' are spread over the lines in proportion to their subtotal, and go into factura_linea.interes
    ''' together with the card surcharge of AplicarInteresesTarjeta. Credit notes keep their lines'
    ''' interest as built from the original invoice.
    ''' </summary>
    Public Sub AplicarInteresesCtaCte()
        If Factura.tipo_factura = "NOTA DE CREDITO" Then Return
        Dim empresaId = ClsVariablesSesion.Instancia.Empresa.id
        Dim pagos = Factura.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToUpper.Contains("CTA CTE")).ToList
        For Each p In pagos
            Dim cuotas = Math.Max(1, p.PagoCtaCte.cuotas)
            Dim plan = ClsEnumerados.Instancia.lst_PlanesFinanciacion.Find(Function(x) x.empresa_id = empresaId AndAlso x.cuota = cuotas)
            If plan IsNot Nothing Then p.PagoCtaCte.interes = plan.interes
        Next
        Dim financiado As Decimal = pagos.Sum(Function(p) p.ImportePesos)
        Dim interes As Decimal = pagos.Sum(Function(p) p.v_total - p.ImportePesos)
        Dim porcentaje As Decimal = If(financiado = 0, 0D, Math.Round(interes * 100 / financiado, 2))

        Repartir(interes, ClaveInteresCtaCte)
        Repartir(financiado, factura_linea.vNombreAdicImporteFinanciado)
        For Each l In Factura.lst_FacturaLinea.Where(Function(x) x.EstadoFila <> "D"c)
            GuardarAdicional(l, factura_linea.vNombreAdicPorcInteres, If(interes = 0, 0D, porcentaje))
        Next
    End Sub

    ''' <summary>
    ''' Surcharge of the card payments: importe in pesos times pago_tarjeta.porcentaje_tarjeta, spread
    ''' over the lines like the current-account interest and added into factura_linea.interes.
    ''' Credit notes are left as they are.
    ''' </summary>
    Public Sub AplicarInteresesTarjeta()
        If Factura.tipo_factura = "NOTA DE CREDITO" Then Return
        Dim recargo As Decimal = Factura.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToUpper.Contains("TARJETA")) _
                                                 .Sum(Function(p) Math.Round(p.ImportePesos * p.PagoTarjeta.porcentaje_tarjeta / 100, 2))
        Repartir(recargo, ClaveInteresTarjeta)
    End Sub

    ''' <summary>Stores under clave each live line's share of importe, in proportion to its subtotal (the
    ''' last line takes the rounding), and sets interes to the sum of both interest shares.</summary>
    Private Sub Repartir(importe As Decimal, clave As String)
        Dim lineas = Factura.lst_FacturaLinea.Where(Function(l) l.EstadoFila <> "D"c).ToList
        Dim base As Decimal = lineas.Sum(Function(l) Math.Max(0D, l.v_Subtotal))
        Dim resto = importe
        Dim ultima = lineas.FindLastIndex(Function(l) l.v_Subtotal > 0)
        For i = 0 To lineas.Count - 1
            Dim parte As Decimal = 0
            If base <> 0 AndAlso lineas(i).v_Subtotal > 0 Then
                parte = If(i = ultima, resto, Math.Round(importe * lineas(i).v_Subtotal / base, 2))
                resto -= parte
            End If
            GuardarAdicional(lineas(i), clave, parte)
            lineas(i).interes = LeerAdicional(lineas(i), ClaveInteresCtaCte) + LeerAdicional(lineas(i), ClaveInteresTarjeta)
        Next
    End Sub

    Private Shared Sub GuardarAdicional(l As factura_linea, clave As String, valor As Decimal)
        ' A zero is not written on a line that never had the key, so plain lines stay without it.
        If valor = 0 AndAlso l.getAdicional(clave) = "" Then Return
        l.setAdicional(clave, valor.ToString(CultureInfo.InvariantCulture))
    End Sub

    Private Shared Function LeerAdicional(l As factura_linea, clave As String) As Decimal
        Dim v As Decimal
        Decimal.TryParse(l.getAdicional(clave), NumberStyles.Any, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>The due date of a current-account payment: the last day of the month of fecha
    ''' (of today when fecha is Date.MinValue).</summary>
    Public Function get_LastDay(fecha As Date) As Date
        Dim d = If(fecha = Date.MinValue, FechaHoy, fecha.Date)
        Return New Date(d.Year, d.Month, Date.DaysInMonth(d.Year, d.Month))
    End Function
#End Region

#Region "Pagos"
    ''' <summary>Adds a current-account payment for the invoice total, in one instalment due at the end
    ''' of the month, when the invoice has no current-account payment yet.</summary>
    Public Sub CrearPagoCuentaCorriente()
        If Factura.lst_Pago.Exists(Function(p) p.Forma_pago.tipo.ToUpper.Contains("CTA CTE")) Then Return
        Dim fp = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE")
        If fp Is Nothing Then Return
        Dim nuevo As New pago
        nuevo.Forma_pago = fp
        nuevo.importe = Factura.v_TotalFactura
        nuevo.Factura = Factura
        With nuevo.PagoCtaCte
            .cuotas = 1
            .interes = 0
            .vencimiento = get_LastDay(Date.MinValue)
        End With
        Factura.lst_Pago.Add(nuevo)
    End Sub

    ''' <summary>
    ''' The payments of a credit note, for its (negative) total. With mantenerPagos and payments
    ''' already on the note, those payments stay (forms and data entered) and only their amounts are
    ''' spread again over the total; otherwise they are rebuilt from the original invoice's payments
    ''' (FacturaDeNota): one payment per payment form, in proportion to what was paid with it (current
    ''' account in one instalment due today; card with the same card and plan, coupon and batch to be
    ''' entered). Current-account payments return their interest % when the parametro
    ''' "NC DEVUELVE INTERESES CTA CTE" is "1", unless sinIntereses. The list is changed in place.
    ''' </summary>
    Public Sub ActualizarPagosCredito(Optional mantenerPagos As Boolean = False, Optional sinIntereses As Boolean = False)
        Dim total As Decimal = Factura.v_TotalFactura
        Dim pagos = Factura.lst_Pago

        If mantenerPagos AndAlso pagos.Count > 0 Then
            RepartirImportes(pagos, pagos.Select(Function(p) Math.Abs(p.ImportePesos)).ToList, total)
            Return
        End If

        Dim origen = If(FacturaDeNota IsNot Nothing, FacturaDeNota.lst_Pago, pagos).Where(Function(p) Not p.anulado).ToList
        ' The note gets a list of its own when it shared one with the original invoice.
        If FacturaDeNota IsNot Nothing AndAlso FacturaDeNota.lst_Pago Is pagos Then FacturaDeNota.lst_Pago = New List(Of pago)(pagos)
        Dim devuelveIntereses = Not sinIntereses AndAlso
                                parametro.GetValor("NC DEVUELVE INTERESES CTA CTE", "1", "", ClsEnumerados.Acceso.Publico, "CONTABLE,VENTA") = "1"

        Dim nuevos As New List(Of pago), pesos As New List(Of Decimal)
        For Each g In origen.GroupBy(Function(p) p.forma_pago_id)
            Dim pesosForma As Decimal = g.Sum(Function(p) p.ImportePesos)
            If pesosForma <= 0 Then Continue For
            Dim o = g.First
            Dim n As New pago With {.forma_pago_id = o.forma_pago_id}
            n.Factura = Factura
            Dim tipo = o.Forma_pago.tipo.ToUpper
            If tipo.Contains("CTA CTE") Then
                n.PagoCtaCte.cuotas = 1
                n.PagoCtaCte.vencimiento = FechaHoy
                n.PagoCtaCte.interes = If(devuelveIntereses, o.PagoCtaCte.interes, 0D)
            ElseIf tipo.Contains("TARJETA") Then
                With n.PagoTarjeta
                    .cuotas = o.PagoTarjeta.cuotas
                    .tarjeta_cobro_id = o.PagoTarjeta.tarjeta_cobro_id
                    .tarjeta_banco_id = o.PagoTarjeta.tarjeta_banco_id
                    .tarjeta_promocion_id = o.PagoTarjeta.tarjeta_promocion_id
                    .porcentaje_comercio = o.PagoTarjeta.porcentaje_comercio
                    .porcentaje_banco = o.PagoTarjeta.porcentaje_banco
                    .porcentaje_tarjeta = o.PagoTarjeta.porcentaje_tarjeta
                    .fecha = FechaHoy
                End With
            End If
            nuevos.Add(n)
            pesos.Add(pesosForma)
        Next

        pagos.Clear()
        pagos.AddRange(nuevos)
        RepartirImportes(pagos, pesos, total)
    End Sub

    ''' <summary>Spreads a peso total over the payments in proportion to pesos (the last one takes the
    ''' rounding; all of it goes to the first when the weights add up to 0).</summary>
    Private Shared Sub RepartirImportes(pagos As List(Of pago), pesos As List(Of Decimal), total As Decimal)
        If pagos.Count = 0 Then Return
        Dim suma = pesos.Sum
        Dim resto = total
        For i = 0 To pagos.Count - 1
            Dim parte As Decimal
            If suma = 0 Then
                parte = If(i = 0, total, 0D)
            ElseIf i = pagos.Count - 1 Then
                parte = resto
            Else
                parte = Math.Round(total * pesos(i) / suma, 2)
            End If
            resto -= parte
            Dim fp = pagos(i).Forma_pago
            pagos(i).importe = If(fp.moneda_id > 1, fp.Moneda.CotizarDePeso(parte), parte)
        Next
    End Sub

    ''' <summary>
    ''' For an advance from the other conciliation (the line's Factura has another conciliado): builds
    ''' the credit note that takes the advance back in its own conciliation (kept in lstNCAnticipos; its
    ''' line carries the net amount and the VAT rate) and returns the payment that applies the advance to
    ''' this invoice: payment form of tipo ANTICIPO, the advance's amount, and Factura = the credit note.
    ''' </summary>
    Public Function NotaCreditoDeAnticipo(l As factura_linea) As pago
        Dim origen = l.Factura
        Dim nc As New factura With {.EstadoFila = "N"c,
                                    .tipo_factura = "NOTA DE CREDITO",
                                    .tipo = origen.tipo,
                                    .conciliado = origen.conciliado,
                                    .pto_vta_id = origen.pto_vta_id,
                                    .fecha = FechaHoy,
                                    .vencimiento = FechaHoy,
                                    .observacion = "Aplicación del anticipo " & origen.nro_factura & If(Factura.nro_factura <> "", " a la factura " & Factura.nro_factura, "")}
        nc.Cliente = Factura.Cliente
        nc.Sucursal = ClsVariablesSesion.Instancia.Sucursal
        nc.Usuario = ClsVariablesSesion.Instancia.Usuario

        Dim lnc As New factura_linea With {.EstadoFila = "N"c,
                                           .cantidad = 1,
                                           .precio = Math.Round(l.precio * 100 / (100 + l.iva), 2),
                                           .iva = l.iva,
                                           .descripcion = "Anticipo " & l.descripcion,
                                           .servicio_id = l.servicio_id,
                                           .moneda_id = 1}
        lnc.Factura = nc
        lnc.v_LibroDiario = l.v_LibroDiario
        nc.lst_FacturaLinea.Add(lnc)
        lstNCAnticipos.Add(nc)

        Dim p As New pago
        Dim fp = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo.ToUpper = "ANTICIPO")
        If fp IsNot Nothing Then p.Forma_pago = fp
        p.importe = l.precio
        p.Factura = nc
        Return p
    End Function

    ''' <summary>
    ''' The credit notes of lstNCAnticipos whose payment is still on the invoice, ready for PersistirNotaCredito:
    ''' each takes back what its payment applies now (the screen may lower it), as a negative line with VAT
    ''' included, and is paid with the opposite payment of the same form.
    ''' </summary>
    Public Function NotasCreditoDeAnticiposAGrabar() As List(Of factura)
        Dim res As New List(Of factura)
        For Each p In Factura.lst_Pago.Where(Function(x) lstNCAnticipos.Contains(x.Factura))
            p.Factura.lst_FacturaLinea.First.precio = -p.importe
            p.Factura.lst_Pago = New List(Of pago) From {New pago With {.Forma_pago = p.Forma_pago, .importe = -p.importe}}
            res.Add(p.Factura)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Saves Factura.lst_Pago as new payments of Factura.id and Factura.proceso_id, with their card,
    ''' cheque (and its cheque_movimiento), current-account, withholding and account-transfer
    ''' records, in the open transaction.
    ''' </summary>
    Public Sub PersistirPagos()
        For Each p In Factura.lst_Pago
            GuardarPago(p, True)
        Next
    End Sub

    ''' <summary>Saves one payment and its records: as new rows when nuevo, else inserting or updating.</summary>
    Private Sub GuardarPago(p As pago, nuevo As Boolean)
        Dim cn = getConn, tr = gettrn
        Dim guardar = Sub(x As dbTABLAS)
                          If nuevo Then x.Insert(cn, tr) Else x.InsertUpdate(cn, tr)
                      End Sub

        p.factura_id = Factura.id
        p.proceso_id = Factura.proceso_id
        guardar(p)

        Dim tipo = p.Forma_pago.tipo.ToLower
        If tipo.Contains("tarjeta") Then
            With p.PagoTarjeta
                .pago_id = p.id
                If .fecha = Date.MinValue Then .fecha = If(Factura.fecha = Date.MinValue, FechaHoy, Factura.fecha.Date)
                If .vencimiento = Date.MinValue Then .vencimiento = .FechadeCobro
            End With
            guardar(p.PagoTarjeta)
        ElseIf tipo.Contains("cheque") Then
            Dim ch = p.ChequeMovimiento.Cheque
            ch.pago_id = p.id
            If ch.importe = 0 Then ch.importe = p.importe
            guardar(ch)
            With p.ChequeMovimiento
                .Cheque = ch
                .pago_id = p.id
                .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                If .movimiento_estado_id = 0 Then .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")
            End With
            guardar(p.ChequeMovimiento)
        ElseIf tipo.Contains("cta cte") Then
            p.PagoCtaCte.pago_id = p.id
            If p.PagoCtaCte.vencimiento = Date.MinValue Then p.PagoCtaCte.vencimiento = get_LastDay(Date.MinValue)
            guardar(p.PagoCtaCte)
        ElseIf tipo.Contains("retencion") Then
            p.PagoRetencion.pago_id = p.id
            guardar(p.PagoRetencion)
        End If

        ' Account transfers (QR, PAGOTIC...) keep their reference whatever the payment form's tipo.
        With p.PagoCuenta
            If .id > 0 OrElse .nro_referencia <> "" OrElse .fechahora <> Date.MinValue Then
                .pago_id = p.id
                guardar(p.PagoCuenta)
            End If
        End With
    End Sub

    ''' <summary>Saves the card batches chosen in the card payments that have none stored yet (one row per
    ''' batch number, shared by the payments with that number) and links the payments to them.</summary>
    Public Sub PersistirLotesTarjetas()
        Dim guardados As New List(Of lote)
        For Each p In Factura.lst_Pago.Where(Function(x) x.Forma_pago.tipo.ToLower.Contains("tarjeta"))
            Dim pt = p.PagoTarjeta
            If pt.lote_id > 0 OrElse pt.Lote_ Is Nothing Then Continue For
            Dim lt = guardados.Find(Function(x) x.nro_lote = pt.Lote_.nro_lote)
            If lt Is Nothing Then
                lt = pt.Lote_
                If lt.id = 0 Then lt.Insert(getConn, gettrn)
                guardados.Add(lt)
            End If
            pt.Lote_ = lt
            pt.lote_id = lt.id
            pt.lote = lt.nro_lote
        Next
    End Sub

    ''' <summary>
    ''' Saves only the payments of an invoice already stored, in the open transaction: payments no
    ''' longer on it are deleted with their records, the others are updated or inserted, and the
    ''' invoice's journal entries (its proceso) are posted again from the new payments.
    ''' </summary>
    Public Sub PersistirFacturaSoloPagos()
        Dim cn = getConn, tr = gettrn
        Dim vigentes = Factura.lst_Pago.Where(Function(p) p.id > 0).Select(Function(p) p.id).ToList
        Dim quitados = dbTABLAS.Listar(Of pago)("factura_id = ?p0", Factura.id).Select(Function(p) p.id).Where(Function(id) Not vigentes.Contains(id)).ToList
        If quitados.Count > 0 Then
            Dim valores As New List(Of Object), ids = dbTABLAS.Marcadores(quitados, valores)
            For Each tabla In {"pago_tarjeta", "pago_ctacte", "pago_cuenta", "pago_retencion", "cheque_movimiento", "cheque"}
                dbTABLAS.Comando("DELETE FROM " & tabla & " WHERE pago_id IN (" & ids & ")", cn, tr, valores.ToArray).ExecuteNonQuery()
            Next
            dbTABLAS.Comando("DELETE FROM pago WHERE id IN (" & ids & ")", cn, tr, valores.ToArray).ExecuteNonQuery()
        End If

        For Each p In Factura.lst_Pago
            GuardarPago(p, False)
        Next

        If Factura.proceso_id > 0 Then
            dbTABLAS.Comando("DELETE FROM libro_diario WHERE proceso_id = ?p0", cn, tr, Factura.proceso_id).ExecuteNonQuery()
            Dim monedas As New List(Of moneda) From {New moneda(1)}
            monedas.AddRange(Factura.lst_Pago.Select(Function(p) p.Forma_pago.Moneda))
            For Each m In monedas.Where(Function(x) x.id > 0).GroupBy(Function(x) x.id).Select(Function(g) g.First)
                ClsVentaContable.VentaContable(Factura, m, ClsVariablesSesion.Instancia, Nothing)
            Next
        End If
    End Sub
#End Region

#Region "Devoluciones"
    ''' <summary>
    ''' True when the line can still be returned in a credit note: it is not deleted and has quantity
    ''' not yet returned (v_CantidadRemanente, from the preloaded lst_CredDeb). soloStock keeps only
    ''' stock-unit lines; incluirAnticipos lets applied advances (lines with a ledger entry or a negative
    ''' price) through; incluirEntregaPosterior lets lines with delivery orders through.
    ''' </summary>
    Public Function LineaDisponibleParaDevolucion(l As factura_linea, Optional soloStock As Boolean = False,
                                                  Optional incluirAnticipos As Boolean = False, Optional incluirEntregaPosterior As Boolean = True) As Boolean
        If l.EstadoFila = "D"c Then Return False
        If l.v_CantidadRemanente <= 0 Then Return False
        If soloStock AndAlso l.producto_stk_id = 0 Then Return False
        If Not incluirAnticipos AndAlso (l.v_LibroDiario.id > 0 OrElse l.precio < 0) Then Return False
        If Not incluirEntregaPosterior AndAlso l.vTieneEntregaPosterior Then Return False
        Return True
    End Function
#End Region

#Region "Contabilidad e impresión"
    ''' <summary>
    ''' True when the accounts the sale's journal entries need are configured: the account parametros
    ''' of ClsVentaContable (sales; VAT for a conciliated invoice; financing interest when a payment has
    ''' interest) and an account on every payment's form. Otherwise tells the user what is missing and
    ''' returns False.
    ''' </summary>
    Public Function VerificarConfiguracionCuentaContable(Optional f As factura = Nothing) As Boolean
        If f Is Nothing Then f = Factura
        Dim faltantes As New List(Of String)
        Dim requeridos As New List(Of String) From {ClsVentaContable.ParamCuentaVentas}
        If f.conciliado Then requeridos.Add(ClsVentaContable.ParamCuentaIva)
        If f.lst_Pago.Exists(Function(p) p.v_total <> p.ImportePesos) Then requeridos.Add(ClsVentaContable.ParamCuentaIntereses)
        For Each nombre In requeridos
            If ClsVentaContable.CuentaParametro(nombre) = 0 Then faltantes.Add("Falta configurar el parámetro '" & nombre & "' (id de la cuenta contable).")
        Next
        For Each p In f.lst_Pago
            If p.forma_pago_id = 0 Then
                faltantes.Add("Hay un pago sin forma de pago (para aplicar anticipos debe existir una forma de pago de tipo ANTICIPO).")
            ElseIf ClsVentaContable.CuentaDePago(p) = 0 Then
                faltantes.Add("La forma de pago '" & p.Forma_pago.nombre & "' no tiene cuenta contable.")
            End If
        Next
        If faltantes.Count = 0 Then Return True
        MessageBox.Show("No se puede registrar la venta en la contabilidad:" & vbCrLf & String.Join(vbCrLf, faltantes.Distinct),
                        "Configuración contable", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
    End Function

    ''' <summary>
    ''' Shows the sale voucher of Factura (modReportes.rptComprobanteVenta) in the report viewer, modal, so
    ''' the user sees it before the invoice screen closes. The three
    ''' options (False in the only call) are print options of the former report renderer, which the
    ''' viewer does not have; they are not used.
    ''' </summary>
    Public Sub ImprimirReporteComprobanteVenta(opcion1 As Boolean, opcion2 As Boolean, opcion3 As Boolean)
        Dim rp As New modReportes.rptComprobanteVenta(ClsVariablesSesion.Instancia)
        rp.CargarDatos(Factura)
        Dim frm As New modReportes.FrmConsultaReports
        frm.ReportViewer1.Report = rp
        frm.ReportViewer1.RefreshReport()
        frm.ShowDialog()
    End Sub
#End Region

End Class
