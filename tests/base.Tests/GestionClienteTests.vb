Imports modEntities
Imports Xunit

''' <summary>The customer-account jobs (ClsGestionCliente) and the collections joined onto them (ClsCobranzas).</summary>
Public Class GestionClienteTests
    Implements IDisposable

    Private ReadOnly Hoy As Date = Date.Today
    ''' <summary>
    ''' Each test gets a fresh customer because xUnit builds a new instance per test. Every query
    ''' and list below filters by Cli.id, so Single and Count only see rows made inside that test.
    ''' </summary>
    Private ReadOnly Cli As cliente = Datos.NuevoCliente()

    Public Sub New()
        ' Every message box raised during the test is answered OK, so code that asks for
        ' confirmation carries on instead of waiting for a click.
        Dialogos.ResponderMensajes(DialogResult.OK)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops answering dialogs before the session is reopened, so the reopening cannot consume
        ' a queued answer.
        Dialogos.Terminar()
        Sesion.Abrir()
    End Sub

    ''' <summary>
    ''' Runs a scalar query whose ?p0, ?p1… parameters take v in order. The result goes through CDec
    ''' so COUNT and SUM results compare directly against the D literals in the assertions.
    ''' </summary>
    Private Shared Function Q(sql As String, ParamArray v() As Object) As Decimal
        Return CDec(Sesion.Valor(sql, v))
    End Function

    ''' <summary>A payment; a CTA CTE one (forma 2) in cuotas instalments, the first due today.</summary>
    Private Shared Function Pago(fp As Integer, importe As Decimal, Optional cuotas As Integer = 1) As pago
        ' Only forma_pago 2 gets a pago_ctacte, with its first due date today; any other form
        ' carries just the amount.
        Dim p As New pago With {.forma_pago_id = fp, .importe = importe}
        If fp = 2 Then p.PagoCtaCte = New pago_ctacte With {.cuotas = cuotas, .vencimiento = Date.Today}
        Return p
    End Function

    ''' <summary>A sale of one service line, saved as the invoice screen saves it (lines may be added by antes).</summary>
    Private Function Facturar(precio As Decimal, pagos As pago(), Optional antes As Action(Of ClsFacturaVta) = Nothing) As factura
        Dim cls As New ClsFacturaVta
        With cls.Factura
            .tipo_factura = "VENTA" : .tipo = "X" : .fecha = Hoy : .Cliente = Cli : .pto_vta_id = 1 : .sucursal_id = 1 : .usuario_id = 1
            ' The next X number of point of sale 1, padded by CerosAIzq to eight digits behind
            ' "0001-"; for example, 42 becomes "0001-00000042".
            .nro_factura = "0001-" & modFunciones.CerosAIzq(.ReturnLastNro(1, "X", False, 1), 8)
            ' A price of 0 adds no line at all, so the refinancing test's invoice gets its lines
            ' only from antes.
            If precio > 0 Then .lst_FacturaLinea.Add(New factura_linea With {.servicio_id = Datos.ServicioId("SERVICIO"), .cantidad = 1, .precio = precio})
            .lst_Pago.AddRange(pagos)
        End With
        ' antes runs after the header and payments are set but before the transaction opens, so
        ' any lines it adds are saved in the same PersistirFacturaVenta.
        antes?.Invoke(cls)
        ' PersistirFacturaVenta writes inside the transaction IniciarTrn opens, and nothing is
        ' kept until the commit through gettrn.
        cls.IniciarTrn()
        cls.PersistirFacturaVenta()
        cls.gettrn.Commit()
        Return cls.Factura
    End Function

    <Fact>
    Public Sub HistorialDelClientePorFechas()
        Dim fac = Facturar(100, {Pago(1, 100)})
        Dim pf As New prefactura With {.entidad_id = Cli.id, .fecha = Hoy}
        pf.Insert(Nothing, Nothing)
        Call (New prefactura_linea With {.prefactura_id = pf.id}).Insert(Nothing, Nothing)
        ' A second pre-invoice is marked baja so CargarPrefacturas(False) can be seen leaving it
        ' out while CargarPrefacturas(True) counts both.
        Dim baja As New prefactura With {.entidad_id = Cli.id, .fecha = Hoy, .baja = True}
        baja.Insert(Nothing, Nothing)
        Call (New prefactura_linea With {.prefactura_id = baja.id}).Insert(Nothing, Nothing)
        Call (New remito With {.entidad_id = Cli.id, .fecha = Hoy}).Insert(Nothing, Nothing)
        Call (New presupuesto With {.entidad_id = Cli.id, .fecha = Hoy}).Insert(Nothing, Nothing)
        ' The receipt is stamped with Now rather than Hoy, so the date filter of
        ' CargarRecibosCliente must match on the day and not the exact time.
        Call (New recibo With {.cliente_id = Cli.id, .fechahora = Now}).Insert(Nothing, Nothing)

        Dim gc As New ClsGestionCliente With {.Cliente = Cli}
        Assert.Equal(100D, gc.CargarComprasCliente(Hoy, Hoy).Single.lst_Pago.Single.importe)
        Assert.Equal(pf.id, gc.CargarPrefacturas(False).Single.id)
        Assert.Equal(2, gc.CargarPrefacturas(True).Count)
        ' With both dates set to today, each of the four lists finds exactly the one document made
        ' above. With both set to yesterday, each finds none.
        For Each d In {Hoy, Hoy.AddDays(-1)}
            Dim n = If(d = Hoy, 1, 0)
            Assert.Equal({n, n, n, n}, {gc.CargarComprasCliente(d, d).Count, gc.CargarRemitosCliente(d, d).Count, gc.CargarPresupuestosCliente(d, d).Count, gc.CargarRecibosCliente(d, d).Count})
        Next
    End Sub

    <Fact>
    Public Sub EliminarPrefacturaLaDaDeBaja()
        ' Builds the chain communication → line → INICIADA task → pre-invoice → stock movement, so
        ' the assertions can follow everything EliminarPrefactura touches.
        Dim com As New comunicacion With {.entidad_id = Cli.id}
        com.Insert(Nothing, Nothing)
        Dim cl As New comunicacion_linea With {.comunicacion_id = com.id}
        cl.Insert(Nothing, Nothing)
        Call (New tarea With {.comunicacion_linea_id = cl.id, .estado = "INICIADA"}).Insert(Nothing, Nothing)
        Dim pf As New prefactura With {.entidad_id = Cli.id, .fecha = Hoy, .comunicacion_linea_id = cl.id}
        pf.Insert(Nothing, Nothing)
        Call (New movimiento With {.producto_stk_id = Datos.NuevoProductoStk(10).id, .deposito_id = 2, .prefactura_id = pf.id, .fechahora = Now}).Insert(Nothing, Nothing)

        Dim gc As New ClsGestionCliente
        gc.IniciarTrn()
        ' Returns True and works inside gc's transaction. The pre-invoice is kept with baja set
        ' rather than deleted, its communication and task end FINALIZADA, its movements are
        ' removed and one log row carries "id=" and its id.
        Assert.True(gc.EliminarPrefactura(pf))
        gc.gettrn.Commit()
        Assert.True(CBool(Sesion.Valor("SELECT baja FROM prefactura WHERE id = ?p0", pf.id)))
        Assert.Equal("FINALIZADA", Sesion.Valor("SELECT e.nombre FROM comunicacion c JOIN comunicacion_estado e ON e.id = c.comunicacion_estado_id WHERE c.id = ?p0", com.id))
        Assert.Equal("FINALIZADA", Sesion.Valor("SELECT estado FROM tarea WHERE comunicacion_linea_id = ?p0", cl.id))
        Assert.Equal(0D, Q("SELECT COUNT(*) FROM movimiento WHERE prefactura_id = ?p0", pf.id))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM log WHERE tabla = 'prefactura' AND adicionales = ?p0", "id=" & pf.id))
        ' A Nothing pre-invoice gives False.
        Assert.False(gc.EliminarPrefactura(Nothing))
    End Sub

    <Fact>
    Public Sub CambioDeConvenioConUnSoloPago()
        ' 300 on account in three instalments, so three journal rows are expected below.
        Dim fac = Facturar(300, {Pago(2, 300, 3)})
        Dim gc As New ClsGestionCliente
        ' Only the id is set on gc.Factura; ActualizarFacturaFormaPago works from that id alone.
        gc.Factura.id = fac.id
        gc.IniciarTrn()
        gc.ActualizarFacturaFormaPago(ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.id = 1))
        gc.gettrn.Commit()
        Assert.Equal(1D, Q("SELECT forma_pago_id FROM pago WHERE factura_id = ?p0", fac.id))
        ' The change from forma 2 to forma 1 is recorded in the observation as "CTA
        ' CTE->EFECTIVO".
        Assert.Contains("CTA CTE->EFECTIVO", CStr(Sesion.Valor("SELECT observacion FROM factura WHERE id = ?p0", fac.id)))
        ' After the change, the invoice's three rows on cuenta_id 1 all have haber 0, and none has
        ' a haber above zero.
        Assert.Equal(3D, Q("SELECT COUNT(*) FROM libro_diario WHERE comprobante_item = ?p0 AND haber = 0 AND cuenta_id = 1", fac.id))
        Assert.Equal(0D, Q("SELECT COUNT(*) FROM libro_diario WHERE comprobante_item = ?p0 AND haber > 0 AND cuenta_id = 1", fac.id))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM log WHERE tabla = 'factura' AND registro_id = ?p0", fac.id))

        ' An invoice with two payments is refused. The exception names its number, and the 200
        ' payment keeps forma_pago_id 2.
        Dim dos = Facturar(300, {Pago(1, 100), Pago(2, 200)})
        gc.Factura = New factura With {.id = dos.id}
        Dim ex = Assert.Throws(Of Exception)(Sub() gc.ActualizarFacturaFormaPago(ClsEnumerados.Instancia.Formas_Pago.Find(Function(f) f.id = 1)))
        Assert.Contains(dos.nro_factura, ex.Message)
        Assert.Equal(2D, Q("SELECT forma_pago_id FROM pago WHERE factura_id = ?p0 AND importe = 200", dos.id))
    End Sub

    <Fact>
    Public Sub EstadoDeCuentaSinLasCuotasDeLaListaNegra()
        Dim fac = Facturar(300, {Pago(2, 300, 3)})
        Dim gc As New ClsGestionCliente
        ' With Date.MinValue as both dates, the invoice's three instalments of 300 / 3 = 100 come
        ' back numbered 1 to 3.
        Dim cuotas = gc.FillListByEstadoCuenta(Cli.id, Date.MinValue, Date.MinValue)
        Assert.Equal({1, 2, 3}, cuotas.Select(Function(c) c.cuota))
        Assert.All(cuotas, Sub(c) Assert.Equal(100D, c.v_Importe))
        ' The last argument lists instalments to leave out. Listing instalment 1 twice still
        ' removes just that one, leaving 2 and 3.
        Assert.Equal({2, 3}, gc.FillListByEstadoCuenta(Cli.id, Date.MinValue, Date.MinValue, {cuotas(0), cuotas(0)}.ToList).Select(Function(c) c.cuota))
        ' A first date one day after the invoice's day returns nothing.
        Assert.Empty(gc.FillListByEstadoCuenta(Cli.id, Hoy.AddDays(1), Date.MinValue))
    End Sub

    <Fact>
    Public Sub CobranzaConTarjetaChequeYCuentaCorriente()
        Facturar(300, {Pago(2, 300, 3)})
        Dim cob As New ClsCobranzas With {.Cliente = Cli}
        ' Loads the customer's outstanding instalments into lst_LibroDiario, and each one is then
        ' added to the receipt.
        cob.CargarCuotas(True, Nothing, False, False)
        cob.lst_LibroDiario.ForEach(AddressOf cob.AgregarCuotaARecibo)
        Dim tc = Pago(3, 100)
        tc.PagoTarjeta = New pago_tarjeta With {.tarjeta_cobro_id = 1, .cuotas = 3, .cupon = 1}
        Dim ch = Pago(4, 100)
        ch.Cheque = New cheque With {.importe = 100, .nro_cheque = "1", .banco = "B", .vencimiento = Hoy.AddDays(10)}
        Dim cc = Pago(2, 100, 3)
        With cob.Recibo
            ' Unlike the invoice number, ReturnLastNro is appended here without padding.
            .cliente_id = Cli.id : .fechahora = Now : .pto_vta_id = 1 : .nro_recibo = "0001-" & .ReturnLastNro
            .lst_Pago.AddRange({tc, ch, cc})
        End With
        cob.IniciarTrn()
        cob.PersistirCobranza()
        cob.gettrn.Commit()

        Dim r = cob.Recibo.id, p = cob.Recibo.proceso_id
        ' One receipt line per instalment. Three payments share the receipt's proceso_id. The card
        ' movement falls due a month after today. The cheque's journal row has a debe of 100 on
        ' cuenta_id 4. The new account payment keeps its 3 instalments.
        Assert.Equal(3D, Q("SELECT COUNT(*) FROM recibo_linea WHERE recibo_id = ?p0", r))
        Assert.Equal(3D, Q("SELECT COUNT(*) FROM pago WHERE recibo_id = ?p0 AND proceso_id = ?p1", r, p))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM movimiento_comprobante m JOIN pago_tarjeta t ON t.id = m.pago_tarjeta_id WHERE t.pago_id = ?p0 AND t.vencimiento = ?p1", tc.id, Hoy.AddMonths(1)))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM cheque_movimiento m JOIN libro_diario l ON l.id = m.libro_diario_id WHERE m.pago_id = ?p0 AND l.cuenta_id = 4 AND l.debe = 100", ch.id))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM pago_ctacte WHERE pago_id = ?p0 AND cuotas = 3", cc.id))
        ' The process's journal rows balance, carrying 300 on the debit side in total and one
        ' cuenta_id 3 row of three instalments.
        Assert.Equal(0D, Q("SELECT SUM(debe - haber) FROM libro_diario WHERE proceso_id = ?p0", p))
        Assert.Equal(300D, Q("SELECT SUM(debe) FROM libro_diario WHERE proceso_id = ?p0", p))
        Assert.Equal(1D, Q("SELECT COUNT(*) FROM libro_diario WHERE proceso_id = ?p0 AND cuenta_id = 3 AND cuotas = 3", p))
        ' What the customer owes now: the receipt's own instalments, a month apart, the first taking the rounding.
        Dim deuda = cob.FillListByEstadoCuenta(Cli.id, Date.MinValue, Date.MinValue)
        Assert.Equal({cob.Recibo.nro_recibo}, deuda.Select(Function(d) d.comprobante).Distinct)
        Assert.Equal({Hoy, Hoy.AddMonths(1), Hoy.AddMonths(2)}, deuda.Select(Function(d) d.vencimiento))
        ' 100 / 3 rounds to 33.33; two of those make 66.66, so the first instalment takes 100 −
        ' 66.66 = 33.34.
        Assert.Equal({33.34D, 33.33D, 33.33D}, deuda.Select(Function(d) d.v_Importe))
    End Sub

    <Fact>
    Public Sub RefinanciacionDeDosFacturas()
        ' Two debts: 1000 in two instalments of 500, and 300 in one.
        Facturar(1000, {Pago(2, 1000, 2)})
        Facturar(300, {Pago(2, 300)})
        Dim cob As New ClsCobranzas With {.Cliente = Cli}
        ' Called only for its effect on the database before the refinancing invoice is built; the
        ' returned id is discarded.
        Datos.ServicioId("REFINANCIACION")
        ' The new invoice has no line of its own and 1300 on account in four instalments. antes
        ' points cob at the invoice being built and turns every outstanding instalment of Cli into
        ' lines of it.
        Dim b = Facturar(0, {Pago(2, 1300, 4)}, Sub(cls)
                                                     cob.Factura = cls.Factura
                                                     cob.AgregarCuotasAFactura(cob.FillListByEstadoCuenta(Cli.id, Date.MinValue, Date.MinValue), cls.FacturaLinea)
                                                 End Sub)
        ' The whole refinancing completes without raising any message.
        Assert.Empty(Dialogos.Mensajes)
        ' Each refinanced invoice gets one credit note for its full amount, negative.
        Assert.Equal({-1000D, -300D}, dbTABLAS.Listar(Of factura)("entidad_id = ?p0 AND tipo_factura = 'NOTA DE CREDITO' ORDER BY id", Cli.id).Select(Function(f) f.v_TotalFactura))
        Dim rec = dbTABLAS.Listar(Of recibo)("cliente_id = ?p0", Cli.id).Single
        ' The receipt cancels the old debt: the two credit notes (−1000, −300) against the
        ' instalments 300, 500 and 500, adding to zero.
        Assert.Equal({-1000D, -300D, 300D, 500D, 500D}, rec.lst_ReciboLinea.Select(Function(l) l.importe).OrderBy(Function(x) x))
        Assert.Equal(0D, Q("SELECT SUM(debe - haber) FROM libro_diario WHERE proceso_id = ?p0", rec.proceso_id))
        ' The customer owes only the new invoice, whose lines are one a refinanced invoice.
        Assert.Equal(1300D, Q("SELECT SUM(debe - haber) FROM libro_diario WHERE entidad_id = ?p0 AND cuenta_id = 2", Cli.id))
        ' Only the new invoice has outstanding instalments, and its lines carry the old invoices'
        ' totals of 1000 and 300.
        Assert.Equal({b.nro_factura}, cob.FillListByEstadoCuenta(Cli.id, Date.MinValue, Date.MinValue).Select(Function(d) d.comprobante).Distinct)
        Assert.Equal({1000D, 300D}, b.lst_FacturaLinea.Select(Function(l) l.precio))
    End Sub

End Class
