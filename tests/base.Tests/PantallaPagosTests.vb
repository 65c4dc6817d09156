Imports System.ComponentModel
Imports modEntities
Imports modFunciones
Imports modTesoreria
Imports Xunit

''' <summary>The invoice screen's payments, saving, customer and field checks, driven as a user would.</summary>
Public Class PantallaPagosTests
    Implements IDisposable

    ''' <summary>The text of each receipt shown (modal), which is then closed.</summary>
    Private Shared ReadOnly Reportes As New List(Of String)

    Public Sub New()
        ' xUnit builds a new instance for each test: each test opens a session and answers
        ' messages Yes unless it calls Responder.
        Sesion.Abrir()
        Dialogos.ResponderMensajes(DialogResult.Yes)
        ' Reportes is shared across instances, so it is emptied here before this test's receipts
        ' are recorded.
        Reportes.Clear()
        Dialogos.Al(Of modReportes.FrmConsultaReports)(Function(f) True, Sub(f)
                                                                          ' The receipt's text is taken from ReportViewer1's
                                                                          ' first child control before the report form is
                                                                          ' closed.
                                                                          Reportes.Add(f.ReportViewer1.Controls(0).Text)
                                                                          f.Close()
                                                                      End Sub, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forms are disposed from a copied list, because disposing them changes
        ' Application.OpenForms during the walk.
        Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Dispose())
        Dialogos.Terminar()
    End Sub

    Private Shared Function Fac(frm As Form) As factura
        ' The invoice is read from the form's field "Cls" through Dialogos.Campo.
        Return CType(Dialogos.Campo(frm, "Cls"), ClsFacturaVta).Factura
    End Function

    ''' <summary>The payments as the grid shows them.</summary>
    Private Shared Function Pagos(frm As FrmFacturaCliente) As List(Of pago)
        ' The payments grid is bound to pago objects, so each row's DataBoundItem is the payment
        ' itself.
        Return frm.dgvPago.Rows.Cast(Of DataGridViewRow).Select(Function(r) CType(r.DataBoundItem, pago)).ToList
    End Function

    ''' <summary>A new invoice of cli (else of a new customer) with a product line of precio.</summary>
    Private Shared Function Abrir(precio As Decimal, Optional cli As cliente = Nothing) As FrmFacturaCliente
        Dim ps = Datos.NuevoProductoStk(precio)
        ' A new customer is made for each call unless one is given, which keeps invoice counts per
        ' customer isolated between tests.
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(If(cli, Datos.NuevoCliente()), False))
        frm.txtCodigoProducto.Text = ps.id
        Pantalla.Tecla(frm.txtCodigoProducto, ChrW(13))
        Return frm
    End Function

    Private Shared Sub Al(Of T As Form)(accion As Action(Of T))
        Dialogos.Al(Of T)(Function(f) True, accion)
    End Sub

    ''' <summary>From now on messages get this answer (the adjustment's, with OK alone, wants OK).</summary>
    Private Shared Sub Responder(r As DialogResult)
        ' Pending answers are ended first, so the new answer replaces the Yes set by the
        ' constructor.
        Dialogos.Terminar()
        Dialogos.ResponderMensajes(r)
    End Sub

    ''' <summary>The payments' context menu opens.</summary>
    Private Shared Sub Menu(frm As FrmFacturaCliente)
        ' Only Opening is raised, which is where the menu's items get their Enabled and Available
        ' states before the test reads or clicks them.
        Pantalla.Evento(frm.cmsPagos, "Opening", New CancelEventArgs)
    End Sub

    ''' <summary>An invoice of cli for 1000 on its current account, saved from the screen (the unit picked up
    ''' later when retiro) and read back.</summary>
    Private Shared Function Guardada(cli As cliente, Optional retiro As Boolean = False) As factura
        If retiro Then
            ' The parameter is read, with "0" as its default, before it is updated to '1'.
            parametro.GetValor("USA RETIRO POSTERIOR", "0", "")
            Sesion.Valor("UPDATE parametro SET valor = '1' WHERE nombre = 'USA RETIRO POSTERIOR'")
        End If
        Dim frm = Abrir(1000, cli)
        Pagar("1000")
        frm.btnModificarPago.PerformClick()
        ' Paying exactly 1000 clears the difference, so saving must be enabled at this point.
        Assert.True(frm.btnGuardar.Enabled)
        frm.chkRetiroPosterior.Checked = retiro
        frm.btnGuardar.PerformClick()
        Dim fac As New factura
        ' The invoice just saved is the customer's highest id, and it is reloaded with its lines
        ' and payments.
        fac.FillByfactura(CInt(Sesion.Valor("SELECT MAX(id) FROM factura WHERE entidad_id = ?p0", cli.id)), Nothing)
        Return fac
    End Function

    <Fact>
    Public Sub ModificarVueltoEliminarYAgregarPorMenuConAjuste()
        Responder(DialogResult.OK)
        Dim frm = Abrir(1000)
        Assert.False(frm.btnAddPago.Enabled)
        ' Paying 1200 against 1000 leaves a difference of +200, and the menu then offers change.
        Pagar("1200")
        frm.btnModificarPago.PerformClick()
        Assert.Equal("Diferencia: $200,00", frm.lblDiferencia.Text)
        Menu(frm)
        Assert.True(frm.btnVuelto.Enabled)
        Dim sugerido = ""
        ' The change dialog proposes the 200 overpaid; accepting it adds a -200 payment flagged as
        ' change, and the difference returns to 0.
        Pagar(Nothing, Sub(f) sugerido = Dialogos.Campo(f, "txtImporte").Text)
        frm.btnVuelto.PerformClick()
        Assert.Equal((200D).ToString("0.00"), sugerido)
        Assert.Equal({1200D, -200D}, Pagos(frm).Select(Function(p) p.importe))
        Assert.True(Pagos(frm)(1).vuelto)
        Assert.Equal("Diferencia: $0,00", frm.lblDiferencia.Text)

        ' Removing both payments leaves the whole 1000 unpaid, and adding a payment becomes
        ' possible again.
        frm.btnEliminarPago.PerformClick()
        frm.btnEliminarPago.PerformClick()
        Assert.Empty(Pagos(frm))
        Assert.Equal("Diferencia: -$1.000,00", frm.lblDiferencia.Text)
        Assert.True(frm.btnAddPago.Enabled)

        frm.cbxFormaPago.SelectedValue = 2
        frm.nudCuotas.Value = 2
        Dim forma = ""
        ' Paying 900 on the current account in 2 instalments, short by 100: the OK answer accepts
        ' an adjustment line of -100, which brings the total to 900 and the difference to 0.
        Pagar("900", Sub(f) forma = Dialogos.Campo(f, "cbxFormaPago").Text)
        Menu(frm)
        frm.btnAgregarPago.PerformClick()
        Assert.Equal("CTA CTE", forma)
        With Pagos(frm).Single
            Assert.Equal({2D, 900D, 2D}, {.forma_pago_id, .importe, .PagoCtaCte.cuotas})
        End With
        Assert.Contains("diferencia de -100", Dialogos.Mensajes.Last)
        Assert.Equal(-100D, Fac(frm).lst_FacturaLinea.Last.precio)
        Assert.Equal(String.Format("Total: {0:c}", 900D), frm.lblTotalFactura.Text)
        Assert.Equal("Diferencia: $0,00", frm.lblDiferencia.Text)
    End Sub

    <Fact>
    Public Sub AltaRapidaEnCuotasTeclaTYAnulacionDeCupon()
        Responder(DialogResult.OK)
        Dim frm = Abrir(1000)
        frm.btnEliminarPago.PerformClick()
        ' With the amount box empty, "t" opens the card's dialog with nothing computed (here cancelled).
        frm.txtMonto.Text = ""
        Al(Of FrmPago)(Sub(f) f.DialogResult = DialogResult.Cancel)
        Pantalla.Tecla(frm.cbxFormaPago, "t"c)
        Assert.Empty(Pagos(frm))
        frm.cbxFormaPago.SelectedValue = 2
        frm.nudCuotas.Value = 3
        ' The amount is per instalment: 400 x 3 = 1200, which becomes the payment, and the total
        ' follows it.
        frm.txtMonto.Text = "400"
        Pagar(Nothing)
        frm.btnAddPago.PerformClick()
        With Pagos(frm).Single
            Assert.Equal({2D, 1200D, 3D}, {.forma_pago_id, .importe, .PagoCtaCte.cuotas})
        End With
        Assert.Equal(String.Format("Total: {0:c}", 1200D), frm.lblTotalFactura.Text)

        frm.btnEliminarPago.PerformClick()
        ' The card payment's dialog is filled with card 1, lot 5 and coupon 77.
        Pagar(Nothing, Sub(f)
                           Dialogos.Campo(f, "cbxTarjeta").SelectedValue = 1
                           Dialogos.Campo(f, "txtLote").Text = "5"
                           Dialogos.Campo(f, "txtCupon").Text = "77"
                       End Sub)
        Pantalla.Tecla(frm.cbxFormaPago, "t"c)
        Dim tarjeta = Pagos(frm).Single
        Assert.Equal("TARJETA", tarjeta.Forma_pago.tipo)
        Assert.Equal(1200D, tarjeta.importe)
        ' The grid shows the card's lot and coupon and the invoice's conciliation.
        Assert.Equal({"5", "77", "False"}, {frm.loteDataGridView, frm.cuponDataGridView, frm.Conciliado}.Select(Function(c) CStr(frm.dgvPago.Rows(0).Cells(c.Index).FormattedValue)))

        Menu(frm)
        Assert.True(frm.btnAnularCupon.Available)
        ' Annulling the coupon adds a -1200 payment with coupon 78, linked to the very same card
        ' record as the original. The difference then falls to -1200, and the menu no longer
        ' offers annulment for it.
        Al(Of FrmIngresar)(Sub(f) Dialogos.Campo(f, "btnAceptar").PerformClick())
        frm.btnAnularCupon.PerformClick()
        Dim anula = Pagos(frm).Last
        Assert.Equal({-1200D, 78D}, {anula.importe, anula.PagoTarjeta.cupon})
        Assert.Same(tarjeta.PagoTarjeta, anula.PagoTarjeta.Pago_Tarjeta)
        Assert.Equal("Diferencia: -$1.200,00", frm.lblDiferencia.Text)
        Menu(frm)
        Assert.False(frm.btnAnularCupon.Available)
    End Sub

    <Fact>
    Public Sub GuardarFacturaYSuNotaDeCreditoAlDepositoElegido()
        Dim cli = Datos.NuevoCliente()
        ' Saved with later pick-up, the sale writes a delivery order whose line comes from deposit
        ' 2.
        Dim vta = Guardada(cli, True)
        Assert.Contains("Forma de Pago: CTA CTE", Dialogos.Mensajes(0))
        ' Not conciliated: its receipt is seen before the screen closes.
        Assert.Contains("Nro. " & vta.nro_factura, Reportes.Single)
        Dim oe = dbTABLAS.Listar(Of orden_entrega)("nro_factura = ?p0 AND entidad_id = ?p1", vta.nro_factura, cli.id).Single
        Assert.Equal(2, oe.lstOrdenEntregaLinea.Single.deposito_id)
        ' A type C sale gets a number starting "2001-" and is saved under user 1.
        Assert.Equal({"VENTA", "C", "2001-", "1"}, {vta.tipo_factura, vta.tipo, Left(vta.nro_factura, 5), CStr(vta.usuario_id)})
        With vta.lst_Pago.Single
            Assert.Equal({2D, 1000D, 1D}, {.forma_pago_id, .importe, .PagoCtaCte.cuotas})
        End With
        ' The current-account payment debits 1000 to account 2 in the sale's ledger process.
        Assert.Equal(1000D, CDec(Sesion.Valor("SELECT SUM(debe) FROM libro_diario WHERE proceso_id = ?p0 AND cuenta_id = 2", vta.proceso_id)))

        ' The dialog shown when the credit note opens is answered with list 2.
        Al(Of FrmIngresar)(Sub(f)
                               Dialogos.Campo(f, "cbxLista").SelectedValue = 2
                               Dialogos.Campo(f, "btnAceptar").PerformClick()
                           End Sub)
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(vta, Nothing))
        Assert.Equal("Nota de Credito", frm.lblTitulo.Text)
        Assert.Equal(-1000D, Pagos(frm).Single.importe)
        ' The database's clock reads six hours off the program's: the returned unit's movements keep the program's time.
        Dim h = TimeZoneInfo.Local.GetUtcOffset(Now).Hours
        ' The database session is set six hours off the local offset: with -3, -3 + 6 gives
        ' "+03:00"; a positive offset subtracts 6 instead. The format "+00;-00" keeps the sign and
        ' two digits. DEFAULT is restored in Finally even if saving fails.
        Sesion.Valor("SET time_zone = ?p0", If(h > 0, h - 6, h + 6).ToString("+00;-00") & ":00")
        Try
            frm.btnGuardar.PerformClick()
        Finally
            Sesion.Valor("SET time_zone = DEFAULT")
        End Try
        Assert.Contains("Alta exitosa", Dialogos.Mensajes.Last)
        Dim nc = dbTABLAS.Listar(Of factura)("entidad_id = ?p0 AND tipo_factura = 'NOTA DE CREDITO'", cli.id).Single
        ' The movement's time must sit within minutes of the program's clock, not six hours off.
        Assert.InRange(CDate(Sesion.Valor("SELECT MIN(fechahora) FROM movimiento WHERE factura_id = ?p0", nc.id)), Now.AddMinutes(-10), Now.AddMinutes(1))
        Assert.Equal(-1000D, nc.lst_Pago.Single.importe)
        ' The returned unit's latest movement puts it back in deposit 2, the deposit it was sold
        ' from.
        Assert.Equal(2, Sesion.Valor("SELECT deposito_id FROM movimiento WHERE producto_stk_id = ?p0 ORDER BY id DESC LIMIT 1", vta.lst_FacturaLinea.Single.producto_stk_id))
        ' The credit note cancels the delivery order.
        oe.Llenar(oe.id)
        Assert.True(oe.cerrada AndAlso oe.vEstaAnulada)
    End Sub

    <Fact>
    Public Sub VentaConQRNoSeGuardaMientrasNoSePague()
        Dim cli = Datos.NuevoCliente()
        Dim frm = Abrir(1000, cli)
        frm.btnEliminarPago.PerformClick()
        ' Payment form 5 is the QR one, as the tipo check below confirms.
        frm.cbxFormaPago.SelectedValue = 5
        Pagar(Nothing)
        Menu(frm)
        frm.btnAgregarPago.PerformClick()
        Assert.Equal("MERCADOPAGO QR", Pagos(frm).Single.Forma_pago.tipo)
        frm.btnGuardar.PerformClick()
        ' The payment service answers not approved: the sale ends without being written.
        Assert.False(frm.IsDisposed)
        Assert.Equal(0L, CLng(Sesion.Valor("SELECT COUNT(*) FROM factura WHERE entidad_id = ?p0", cli.id)))
    End Sub

    <Fact>
    Public Sub GuardarSoloLosPagosSinDiferencia()
        Dim vta = Guardada(Datos.NuevoCliente())
        ' Opened with only the saved invoice, its lines are locked and only its payments can
        ' change.
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(vta))
        Assert.False(frm.gbxLineas.Enabled)
        frm.btnEliminarPago.PerformClick()
        ' With the payment removed the difference is not zero, so saving leaves the stored payment
        ' as form 2.
        frm.btnGuardar.PerformClick()
        Assert.Equal(2, Sesion.Valor("SELECT forma_pago_id FROM pago WHERE factura_id = ?p0", vta.id))

        frm.cbxFormaPago.SelectedValue = 1
        Pagar(Nothing)
        Menu(frm)
        frm.btnAgregarPago.PerformClick()
        ' A cash payment of 1000 clears the difference, so saving closes the screen and replaces
        ' both the payment and the ledger debit with form and account 1.
        frm.btnGuardar.PerformClick()
        Assert.True(frm.IsDisposed)
        Assert.Equal("1:1000.00", Sesion.Valor("SELECT GROUP_CONCAT(forma_pago_id, ':', importe) FROM pago WHERE factura_id = ?p0", vta.id))
        Assert.Equal("1:1000.00", Sesion.Valor("SELECT GROUP_CONCAT(cuenta_id, ':', debe) FROM libro_diario WHERE proceso_id = ?p0 AND debe > 0", vta.proceso_id))
    End Sub

    <Fact>
    Public Sub ClienteBloqueadoONotaSinNadaQueDevolverCierraLaPantalla()
        Dim cli = Datos.NuevoCliente()
        cli.bloqueado = True
        cli.motivo_bloqueo = "DEUDA"
        cli.Update(Nothing, Nothing)
        Responder(DialogResult.OK)
        ' A blocked customer gets a message with the block's reason and the screen is disposed as
        ' soon as it opens.
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(cli, False))
        Assert.Contains("Motivo: DEUDA", Dialogos.Mensajes.First)
        Assert.True(frm.IsDisposed)

        ' A credit note for an invoice with nothing left to return says so, once, and goes no further.
        Dialogos.Mensajes.Clear()
        Dim fac As New factura With {.tipo_factura = "VENTA", .tipo = "C", .entidad_id = Datos.NuevoCliente().id, .usuario_id = 1, .sucursal_id = 1, .fecha = Now}
        fac.Insert(Nothing, Nothing)
        ' The invoice has no lines, so nothing is left to return.
        frm = Pantalla.Abrir(New FrmFacturaCliente(fac, CType(Nothing, Boolean?)))
        Assert.StartsWith("Ya se han devuelto todos los productos de la factura.", Dialogos.Mensajes.Single)
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub ModificarClienteParaLaLetraA()
        Dim frm = Abrir(1000)
        Dim valida As New CancelEventArgs
        ' Letter A fails validation for this customer until the customer data is changed.
        frm.cbxTipo.Text = "A"
        Pantalla.Evento(frm.cbxTipo, "Validating", valida)
        Assert.True(valida.Cancel)

        ' The customer form sets a new name and CUIL and saves, after which the invoice's customer
        ' carries the CUIL and letter A validates.
        Al(Of modEntidad.FrmAsociado)(Sub(f)
                                          Dialogos.Campo(f, "txtApeyNom").Text = "NUEVO NOMBRE"
                                          Dialogos.Campo(f, "txtCuil").Text = "20123456786"
                                          f.Controls.OfType(Of Button).First(Function(b) b.Text = "Guardar").PerformClick()
                                      End Sub)
        frm.btnModificarCliente.PerformClick()
        Assert.Equal("20123456786", Fac(frm).Cliente.cuil)
        Assert.Equal("NUEVO NOMBRE", Sesion.Valor("SELECT ApeyNom FROM entidad WHERE id = ?p0", Fac(frm).entidad_id))
        valida = New CancelEventArgs
        Pantalla.Evento(frm.cbxTipo, "Validating", valida)
        Assert.False(valida.Cancel)
    End Sub

    <Fact>
    Public Sub UbicacionDelVehiculoDeLaPrefactura()
        Dim cli = Datos.NuevoCliente()
        parametro.GetValor("USUARIO_SIUT", "", "")
        ' The parameter is only set when it is still empty, so a value already present is kept.
        Sesion.Valor("UPDATE parametro SET valor = 'PRUEBA' WHERE nombre = 'USUARIO_SIUT' AND valor = ''")
        Dim pre As New prefactura With {.entidad_id = cli.id, .usuario_id = 1, .sucursal_id = 1, .fecha = Now}
        pre.Insert(Nothing, Nothing)
        pre.Llenar(pre.id)
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(pre, False))
        frm.btnUbicacion.PerformClick()
        Dim ubica = Application.OpenForms.OfType(Of modSiut.FrmUbicacionVehiculo).Single
        ubica.Controls.OfType(Of TextBox).Single.Text = "FILA 3"
        ' Accepting the location form stores "FILA 3" as the customer branch's punto.
        CType(ubica.AcceptButton, Button).PerformClick()
        Assert.Equal("FILA 3", Fac(frm).Cliente.lst_Cliente_sucursal.Single.punto)
    End Sub

    <Fact>
    Public Sub AnticipoYRefinanciacionDelCliente()
        Dim cli = Datos.NuevoCliente()
        Dim vta = Guardada(cli)
        ' An advance of 300 without VAT in that sale: its deposit service line and its credit on the advances account.
        Dim sena As New servicio With {.descripcion = "SEÑA"}
        sena.Insert(Nothing, Nothing)
        ' Each setting is updated only when its value is empty or '0', and inserted when it is
        ' missing, so existing non-empty settings are left as they are.
        Dim param = Sub(n As String, v As Object) Sesion.Valor("UPDATE parametro SET valor = ?p1 WHERE nombre = ?p0 AND valor IN ('', '0'); " &
            "INSERT INTO parametro (nombre, valor) SELECT ?p0, ?p1 FROM DUAL WHERE NOT EXISTS (SELECT * FROM parametro WHERE nombre = ?p0)", n, v)
        param("SERVICIO SENA", sena.id)
        param("APORTE MERCANTIL POR CUENTA DE TERCERO", "ANTICIPOS")
        ' The 300 advance is a line of the deposit service on the earlier sale plus a 300 credit
        ' on the advances account, in the same ledger process.
        Call (New factura_linea With {.factura_id = vta.id, .servicio_id = parametro.GetValor("SERVICIO SENA"), .cantidad = 1, .precio = 300}).Insert(Nothing, Nothing)
        Call (New libro_diario With {.proceso_id = vta.proceso_id, .entidad_id = cli.id, .comprobante = "SEÑA " & vta.id, .haber = 300,
                                     .capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("APORTE MERCANTIL POR CUENTA DE TERCERO"))}).Insert(Nothing, Nothing)

        Dim frm = Abrir(500, cli)
        Al(Of DlgAnticiposCliente)(Sub(f)
                                       Dialogos.Campo(f, "dgvAnticipos").Rows(0).Cells(0).Value = True
                                       Dialogos.Campo(f, "btnAceptar").PerformClick()
                                   End Sub)
        ' Picking the advance adds a -300 line: 500 - 300 = 200.
        frm.btnBuscarAnticipo.PerformClick()
        Assert.Equal(-300D, Fac(frm).lst_FacturaLinea.Last.precio)
        Assert.Equal(String.Format("Total: {0:c}", 200D), frm.lblTotalFactura.Text)

        Al(Of DlgCuotasCliente)(Sub(f)
                                    Dialogos.Campo(f, "dgvCuotas").Rows(0).Cells(0).Value = True
                                    Dialogos.Campo(f, "btnAceptar").PerformClick()
                                End Sub)
        ' Refinancing brings the earlier sale's 1000 owed on the current account in as a line: 200
        ' + 1000 = 1200, and the observation is filled in.
        frm.btnRefinanciacion.PerformClick()
        Assert.Equal(1000D, Fac(frm).lst_FacturaLinea.Last.precio)
        Assert.Equal(String.Format("Total: {0:c}", 1200D), frm.lblTotalFactura.Text)
        Assert.Equal("Factura Refinanciada.", frm.txtObservacion.Text)
    End Sub

    <Fact>
    Public Sub ControlesDeCampos()
        Dim frm = Abrir(1000)
        ' Saving with the 1000 still unpaid is refused with a message, and no invoice is written.
        frm.btnGuardar.PerformClick()
        Assert.Contains("Existe una diferencia de -$1.000,00", Dialogos.Mensajes.Last)
        Assert.Equal(0L, Sesion.Valor("SELECT COUNT(*) FROM factura WHERE entidad_id = ?p0", Fac(frm).entidad_id))

        frm.cbxVendedor.SelectedIndex = -1
        ' With no seller selected, validation fails and the error provider marks the seller box.
        Assert.False(frm.ValidateChildren())
        Assert.Equal("Seleccione un vendedor.", frm.erpError.GetError(frm.cbxVendedor))
        frm.cbxVendedor.SelectedIndex = 0

        Assert.Equal(ClsMain.FechaHoy.Date, frm.dtpFecha.MaxDate.Date)
        ' The date field's MaxDate is today, so a date one day later throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() frm.dtpFecha.Value = ClsMain.FechaHoy.AddDays(1))

        frm.txtNroFact.Text = "123"
        ' Leaving the number box pads it to eight digits: "123" becomes "00000123".
        Pantalla.Evento(frm.txtNroFact, "Leave", EventArgs.Empty)
        Assert.Equal("00000123", frm.txtNroFact.Text)

        frm.cbxTipo.SelectedItem = "X"
        ' Choosing letter X shows branch X001 and proposes the last number for X, padded to eight
        ' digits.
        Assert.Equal({"X", "X001"}, {frm.cbxTipo.Text, frm.lblSuc.Text})
        Assert.Equal(CerosAIzq(Fac(frm).ReturnLastNro(1, "X", False, ""), 8), frm.txtNroFact.Text)

        Pantalla.Evento(frm, "KeyDown", New KeyEventArgs(Keys.F3))
        Assert.True(frm.ucBuscador.Visible)

        Responder(DialogResult.No)
        ' Leaving asks for confirmation: a No keeps the screen visible, and a Yes disposes it.
        frm.btnSalir.PerformClick()
        Assert.True(frm.Visible)
        Responder(DialogResult.Yes)
        frm.btnSalir.PerformClick()
        Assert.True(frm.IsDisposed)
    End Sub

End Class
