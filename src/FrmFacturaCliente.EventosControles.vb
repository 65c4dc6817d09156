' Event handlers for the customer invoice form. They cover keyboard navigation, choosing
' salesperson, warehouse and payment method, adding payments, rounding and refinancing lines,
' adjusting advance credits, and choosing stock items per warehouse. Most handlers change the
' invoice, current line, current payment or advance credit notes held in Cls (or the collections
' state in ClsCob). They then refresh bindings and call CalcularTotalFactura or ActualizarLineas
' so totals follow each change. Dialogs such as FrmIngresar, FrmPago and DlgProductoStkDetalle
' hand back their result through Tag once closed with OK.
Imports modEntities
Imports modEntities.ClsEnumerados
Imports modTesoreria.ClsEnumerados
Imports modFunciones
Imports modRecursos
Imports modTesoreria
Imports modVentas.ClsEnumerados
Imports modPermisos
Imports modStock
Partial Public Class FrmFacturaCliente


    ''' <summary>
    ''' Declared WithEvents so the FormClosed handler below can be bound with a Handles clause. It
    ''' holds the vehicle-location window opened from btnUbicacion_Click.
    ''' </summary>
    Private WithEvents FrmUbica As Form

    ''' <summary>
    ''' Lets the user lower how much of the customer's advance credit the current invoice line uses.
    ''' The line's price is stored negative, so the dialog is seeded with -precio to show a positive
    ''' amount.
    ''' </summary>
    Private Sub ModificarAnticipo()
        Dim lc As factura_linea = Cls.FacturaLinea
        ' The ceiling is the previously applied amount with VAT added, rounded to cents. For
        ' example, v_ImporteAcreedor -100 with iva 21 gives -100 * 121 / 100 = -121, which becomes
        ' 121 below.
        Dim AplicadoAnterior As Decimal = Math.Round(lc.v_LibroDiario.v_ImporteAcreedor * (100 + lc.iva) / 100, 2) 'Lo que se aplico anteriormente.
        If AplicadoAnterior < 0 Then AplicadoAnterior = AplicadoAnterior * (-1) 'Obtengo el positivo.
        Dim Dialog As New FrmIngresar("Utilizar anticipos del cliente por un total de $" & AplicadoAnterior, "Importe", -lc.precio, "D"c, 0, True, True)
        If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Whatever sign the user typed, the magnitude is compared with the ceiling. Entering
            ' -50 or 50 both give 50; with a ceiling of 121 the line price becomes -50.
            Dim Monto As Decimal = IIf(Dialog.Tag < 0, Dialog.Tag * (-1), Dialog.Tag) 'Tengo que quedarme con el positivo.
            If Monto > AplicadoAnterior Then
                ' An amount above what was applied before is not accepted here; control passes to
                ' the modify-amount button handler instead.
                btnModificarImporte_Click(Nothing, Nothing)
            Else
                lc.precio = Monto * (-1)
                Cls.ActualizarGrilla(dgvLineas, True)
                CalcularTotalFactura()
                LimpiarFactura(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Payment-side counterpart of ModificarAnticipo. It finds the advance credit note whose id
    ''' matches the current payment's invoice and caps the payment amount at that note's first line
    ''' price plus VAT. If no note matches, nothing happens.
    ''' </summary>
    Private Sub ModificarAnticipoPago()
        Dim nc = Cls.lstNCAnticipos.Find(Function(x) x.id = Cls.Pago.Factura.id)
        If nc IsNot Nothing Then
            Dim lc As factura_linea = nc.lst_FacturaLinea.First
            Dim AplicadoAnterior As Decimal = Math.Round(lc.precio * (100 + lc.iva) / 100, 2) 'Lo que se aplicó anteriormente.
            Dim Dialog As New FrmIngresar("Utilizar anticipos del cliente por un total de $" & AplicadoAnterior, "Importe", Cls.Pago.importe, "D"c, 0, True, True)
            If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim Monto As Decimal = Dialog.Tag
                If Monto > AplicadoAnterior Then
                    ' Too large an amount reopens the same dialog recursively until the user
                    ' enters a valid amount or cancels.
                    ModificarAnticipoPago()
                    Exit Sub
                Else
                    Cls.Pago.importe = Monto
                    bgsPagos.ResetBindings(False)
                    CalcularTotalFactura()
                End If
            End If
        End If
    End Sub

    Private Sub foto_Click(sender As Object, e As EventArgs)
        foto.Visible = False
    End Sub
    ''' <summary>
    ''' Adds a rounding line: a one-unit line of the service configured as SERVICIO_REDONDEO, whose
    ''' bonification is the amount the user confirms. The dialog is seeded with the current gap from
    ''' CalcularDiferencia. The line's description is taken from the service itself. Redondeo is
    ''' flagged afterwards.
    ''' </summary>
    Private Sub AgregarRedondeoToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If dgvLineas.CurrentRow IsNot Nothing Then
            Dim Dialog As New FrmIngresar("Ingrese el importe para redondeo", "Redondear", CalcularDiferencia(), "D"c, 1, True, True)
            If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim servRedondeo As Integer = parametro.GetValor("SERVICIO_REDONDEO", "9", "Servicio ajuste por redondeo")
                Cls.FacturaLinea = Nothing
                With Cls.FacturaLinea
                    .bonificacion += Dialog.Tag
                    .servicio_id = servRedondeo
                    .cantidad = 1
                    .moneda_id = 1
                    .descripcion = .Servicio.descripcion
                    Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)
                End With
                ActualizarLineas(False)
                Redondeo = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Changing the installment count changes both the invoice total and the final price per
    ''' installment, so both are recalculated.
    ''' </summary>
    Private Sub nudCuotas_ValueChanged(sender As Object, e As EventArgs)
        CalcularTotalFactura()
        CalcularPrecioFinal()
    End Sub

    Private Sub btnRefinanciacion_Click(sender As Object, e As EventArgs)
        Dim Form As Form
        ' For type "X" the dialog uses the pre-invoice's customer and always passes True as its
        ' last argument. Other types use the invoice's customer and its conciliado flag.
        If cbxTipo.Text <> "X" Then
            Form = New DlgCuotasCliente(ClsVariablesSesion.Instancia, Cls.Factura.Cliente, ClsCob.lst_LibroDiarioBlack, True, False, False, Cls.Factura.conciliado)
        Else
            Form = New DlgCuotasCliente(ClsVariablesSesion.Instancia, Cls.Prefactura.Cliente, ClsCob.lst_LibroDiarioBlack, True, False, False, True)
        End If
        If Form.ShowDialog = Windows.Forms.DialogResult.OK Then
            ClsCob.Factura = Cls.Factura
            ' Length is used as a Boolean here: any existing text gets the note appended on a new
            ' line, and an empty box receives it alone.
            If txtObservacion.Text.Length Then
                txtObservacion.Text &= vbCrLf & "Factura Refinanciada."
            Else
                txtObservacion.Text = "Factura Refinanciada."
            End If
            ' Form.Tag carries the installments chosen in the dialog. ClsCob must have the invoice
            ' assigned first, so the installments are attached to it through the current line.
            ClsCob.AgregarCuotasAFactura(Form.Tag, Cls.FacturaLinea)
            ActualizarLineas(False)
        End If
    End Sub

    ''' <summary>
    ''' The following KeyPress handlers turn Enter into Tab, so Enter moves focus to the next field.
    ''' Handled stops the key's default processing.
    ''' </summary>
    Private Sub dtpFecha_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub
    Private Sub cbxTipo_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub

    Private Sub txtLegajo_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub

    Private Sub cbxDeposito_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub

    Private Sub nudCuotas_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        End If
    End Sub

    Private Sub txtMonto_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        Else
            ' Keys other than Enter go through contDecimal with 2 as its last argument, which
            ' filters what the amount box accepts.
            e.KeyChar = contDecimal(txtMonto, e.KeyChar, False, 2)
        End If
    End Sub

    Private Sub cbxFormaPago_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        ElseIf e.KeyChar = "t"c Then
            If dgvPago.RowCount = 0 Then
                If Instancia.Formas_Pago.Exists(Function(f) f.aplicable.ToLower.Contains("cliente") And f.tipo = "TARJETA" And f.hasAdicional("comprobante", "FACTURA")) Then
                    Cls.Pago = Nothing
                    With Cls.Pago
                        .Forma_pago = Instancia.Formas_Pago.Find(Function(f) f.aplicable.ToLower.Contains("cliente") And f.tipo = "TARJETA" And f.hasAdicional("comprobante", "FACTURA"))
                        .forma_pago_id = .Forma_pago.id
                        .importe = CalcularImportePago()
                        .PagoTarjeta.cuotas = Convert.ToInt32(nudCuotas.Value)
                        .PagoTarjeta.cupon = 0
                        btnAgregarPago_Click(Nothing, Nothing)
                    End With
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter on the salesperson skips the remaining header fields and goes straight to the product
    ''' code box.
    ''' </summary>
    Private Sub cbxVendedor_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyValue = Keys.Enter Then
            e.Handled = True
            txtCodigoProducto.Focus()
        End If
    End Sub

    Private Sub nudCuotas_Enter(sender As Object, e As EventArgs)
        ' Selects the whole number so typing replaces it; a value of 12 selects its 2 characters.
        nudCuotas.Select(0, nudCuotas.Value.ToString.Length)
    End Sub

    Private Sub cbxFormaPago_SelectedIndexChanged(sender As Object, e As EventArgs)
        If DirectCast(cbxFormaPago.SelectedItem, forma_pago) IsNot Nothing Then
            ' Only current-account payments use installments, so only they show the panel. Other
            ' methods reset the count to 1, so CalcularImportePago does not multiply by a leftover
            ' value.
            If DirectCast(cbxFormaPago.SelectedItem, forma_pago).tipo = "CTA CTE" Then
                pnlCuotas.Visible = True
                CalcularPrecioFinal()
            Else
                nudCuotas.Value = 1
                pnlCuotas.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the warehouse list for the chosen salesperson. When the permission filter applies,
    ''' the branch warehouses are filtered by permission and user. Otherwise the user's own
    ''' warehouse links are restricted to the session's branch.
    ''' </summary>
    Private Sub cbxVendedor_SelectedIndexChanged(sender As Object, e As EventArgs)
        With cbxDeposito
            .DisplayMember = "v_NombreDesc"
            .ValueMember = "id"
        End With
        If DirectCast(cbxVendedor.SelectedItem, usuario_sucursal) IsNot Nothing AndAlso cbxVendedor.Items.Count > 0 Then
            With DirectCast(cbxVendedor.SelectedItem, usuario_sucursal)
                Dim Lista As List(Of deposito)
                filtrarPermisoDeposito = deposito_entidad.FiltrarPermisoDepositos(permisoDeposito)
                If filtrarPermisoDeposito Then
                    Lista = deposito_entidad.DepositosFiltrados(Instancia.lst_DepositoSucursal, permisoDeposito, .usuario_id)
                Else
                    Lista = .Usuario.lst_DepositoEntidad.Where(Function(de) de.Deposito.Sector.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id).Select(Function(de) de.Deposito).ToList
                End If
                cbxDeposito.DataSource = Lista
                ' The combo is only ever enabled here, when the user has more than one warehouse
                ' link; it is never disabled.
                If .Usuario.lst_DepositoEntidad.Count > 1 Then
                    cbxDeposito.Enabled = True
                End If
                ' The line entry group is enabled when at least one warehouse is listed; a count
                ' of zero converts to False.
                gbxLineas.Enabled = cbxDeposito.Items.Count
            End With
            btnBuscarProducto.Enabled = True
        Else
            btnBuscarProducto.Enabled = False
            cbxDeposito.DataSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Payment amount is txtMonto times the installment count. For example, 100 with 3 installments
    ''' gives 300. Methods whose currency id is not 1 first convert the entered amount through
    ''' CotizarDePeso, rounded to cents, before multiplying.
    ''' </summary>
    Private Function CalcularImportePago()
        ' An empty or non-numeric amount computes nothing.
        If Not IsNumeric(txtMonto.Text) Then Return 0
        If cbxFormaPago.SelectedItem IsNot Nothing AndAlso DirectCast(cbxFormaPago.SelectedItem, forma_pago).moneda_id <> 1 Then
            Return nudCuotas.Value * Math.Round(DirectCast(cbxFormaPago.SelectedItem, forma_pago).Moneda.CotizarDePeso(CDec(txtMonto.Text)), 2)
        Else
            Return nudCuotas.Value * CDec(txtMonto.Text)
        End If
    End Function

    Private Sub btnAddPago_Click(sender As Object, e As EventArgs)
        If IsNumeric(txtMonto.Text) Then
            With Cls.Pago
                .forma_pago_id = cbxFormaPago.SelectedValue
                ' Current-account payments take the typed amount times installments. Any other
                ' method is seeded with the outstanding difference, negated.
                If DirectCast(cbxFormaPago.SelectedItem, forma_pago).tipo = "CTA CTE" Then
                    .importe = CalcularImportePago()
                    .PagoCtaCte.cuotas = Convert.ToInt32(nudCuotas.Value)
                Else
                    .importe = Diferencia * (-1)
                End If
            End With
            ' The payment form receives the pre-invoice's customer when it has an id above zero,
            ' else the invoice's customer.
            Dim Dialog = ClsPermisos.loadForm(New FrmPago(ClsVariablesSesion.Instancia, Cls.Factura.v_isPreFactura, Cls.Pago.importe, Cls.Pago, dtpFecha.Value, True, Convert.ToInt32(nudCuotas.Value), IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente)), False)
            ' ShowDialog cannot show a form that is an MDI child, so any parent set while loading
            ' is cleared first.
            Dialog.MdiParent = Nothing
            If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim pago As pago = Dialog.Tag
                pago.Factura = Cls.Factura
                Cls.Factura.lst_Pago.Add(pago)
                bgsPagos.ResetBindings(False)
                ' When only one payment method per invoice is allowed and a gap remains,
                ' AgregarDiferencia runs on the remainder.
                If CalcularDiferencia() <> 0 And parametro.GetValor("ACEPTA MAS DE UNA FORMA DE PAGO", "NO", "Especifica si al momento de facturar al cliente se reciben mas de una forma de pago").ToUpper = "NO" Then
                    AgregarDiferencia()
                End If
                ' Interest for current-account and card payments is applied after each payment
                ' added, so it reflects the new payment list.
                Cls.AplicarInteresesCtaCte()
                Cls.AplicarInteresesTarjeta()
            End If
        End If
    End Sub

    Private Sub btnUbicacion_Click(sender As Object, e As EventArgs)
        If cbxDeposito.SelectedItem IsNot Nothing Then
            Dim UsuarioSIUT As String = parametro.GetValor("USUARIO_SIUT", "<usuario-siut>", "Nombre de usuario del Siut", modEntities.ClsEnumerados.Acceso.Sistema, "SISTEMA")
            Dim claveSIUT As String = parametro.GetValor("CLAVE_SIUT", "<clave-siut>", "Nombre de usuario del Siut", modEntities.ClsEnumerados.Acceso.Sistema, "SISTEMA")
            ' Opens a non-modal, topmost location window for the selected warehouse number, placed
            ' near the right edge of this form. Its result comes back in FormClosed.
            FrmUbica = New modSiut.FrmUbicacionVehiculo(DirectCast(cbxDeposito.SelectedItem, deposito).nro_deposito, UsuarioSIUT, claveSIUT)
            FrmUbica.TopMost = True
            FrmUbica.Left = Me.Right - 100
            FrmUbica.Show()
            AddHandler FrmUbica.FormClosed, AddressOf FrmUbica_FormClosed
        End If

    End Sub

    Private Sub FrmUbica_FormClosed(sender As Object, e As FormClosedEventArgs) Handles FrmUbica.FormClosed
        ' A non-null Tag is a location point chosen by the user. It is stored as a new branch for
        ' the customer only when the customer has no branch yet.
        If FrmUbica.Tag IsNot Nothing Then
            Dim clienteSucursal As New cliente_sucursal
            clienteSucursal.punto = FrmUbica.Tag
            If Cls.Factura.Cliente.lst_Cliente_sucursal.Count = 0 Then
                Cls.Factura.Cliente.lst_Cliente_sucursal.Add(clienteSucursal)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pressing the button toggles the grouping window. Calls from any other sender only refresh
    ''' it, and only while it is open. With exactly one selected row it shows that row's stock
    ''' items; otherwise it is cleared with Nothing.
    ''' </summary>
    Private Sub btnVerAgrupacion_Click(sender As Object, e As EventArgs)
        If sender Is btnVerAgrupacion AndAlso DlgVerAgrupacion IsNot Nothing AndAlso DlgVerAgrupacion.Visible Then
            'Si ya está visible lo cerramos.
            DlgVerAgrupacion.Close()
            DlgVerAgrupacion = Nothing
        Else
            If (DlgVerAgrupacion Is Nothing OrElse Not DlgVerAgrupacion.Visible) And sender Is btnVerAgrupacion Then
                'Si no es visible entonces hay que abrirlo.
                DlgVerAgrupacion = New DlgProductoStkDetalle(True, 0, False)
                DlgVerAgrupacion.Show()
            End If
            If DlgVerAgrupacion IsNot Nothing AndAlso DlgVerAgrupacion.Visible Then
                If dgvLineas.SelectedRows.Count = 1 Then
                    Dim Lista = ListaProductoStk()
                    DlgVerAgrupacion.CargarListaProductoStk(Lista, False)
                Else
                    DlgVerAgrupacion.CargarListaProductoStk(Nothing, False)
                End If
            End If
        End If
    End Sub


    Private Sub btnBuscarStockActual_Click(sender As Object, e As EventArgs)

        ' The current row is a grouped item whose lstFacturaLinea holds every invoice line of one
        ' product in one warehouse.
        Dim Lineas As List(Of factura_linea) = dgvLineas.CurrentRow.DataBoundItem.lstFacturaLinea 'Lista de Facturalineas actuales.
        If Lineas IsNot Nothing AndAlso Lineas.Count Then 'Si hay al menos una linea. Siempre hay al menos una linea.
            Dim Clase As New ClsProductoStkExt

            Dim lst_DepositosSeleccionados As New List(Of Integer)
            Dim Lista As New List(Of producto_stk)
            'Todas las lineas son del mismo depósito y del mismo producto, porque para recuperar productos stk de un depósito en específico se agrupan por depósito en dgvLineas.
            For Each l In Lineas
                ' Lines that come from a pre-invoice take their warehouse from the pre-invoice
                ' line; all others take it from their stock item.
                If l.vNPPrefacturaLinea.id > 0 Then
                    lst_DepositosSeleccionados.Add(l.vNPPrefacturaLinea.deposito_id)
                Else
                    lst_DepositosSeleccionados.Add(l.Producto_stk.v_deposito_id)
                End If
            Next
            lst_DepositosSeleccionados = lst_DepositosSeleccionados.Distinct.ToList

            For Each deposId In lst_DepositosSeleccionados
                Lista.AddRange(Clase.getStockActualProducto(dgvLineas.CurrentRow.DataBoundItem.producto_id, deposId))
            Next

            ' Only stock with more than a negligible positive quantity (above 0.0001) is offered.
            Lista.RemoveAll(Function(r) r.disponible <= 0.0001D)

            If Lista.Count > 0 Then
                Dim CantDialog = dgvLineas.CurrentRow.DataBoundItem.cant
                Dim Form As New DlgProductoStkDetalle(Lista, CantDialog, False) 'Tengo que mostrar el diálogo de selección para saber exactamente cuánto stock va a tomar de cada depósito. 
                Dim lstPorDefecto As List(Of producto_stk) = dgvLineas.CurrentRow.DataBoundItem.lstProductoStk
                ' The dialog opens with the stock items already on these lines preselected, and
                ' asks for the row's quantity.
                Form.ProductosStkSeleccionarPorDefecto(lstPorDefecto)
                Form.MdiParent = Nothing
                If Form.ShowDialog = DialogResult.OK Then
                    Dim ProductosStkSeleccionados As List(Of producto_stk) = Form.Tag
                    Dim ProductosStkQuitados As Integer = 0
                    Dim ProductosStkQuitadosTotal As Integer = 0
                    'Primero quito todas las lineas del depósito actual.
                    For Each x In Lineas.Where(Function(re) re.producto_stk_id > 0).ToList
                        If lst_DepositosSeleccionados.Contains(x.Producto_stk.v_deposito_id) Then
                            Cls.Factura.lst_FacturaLinea.Remove(x)
                            ProductosStkQuitadosTotal += 1
                        End If
                    Next
                    'Reagrego solo los productos del depósito actual con los stk seleccioandos. 
                    For Each ps In ProductosStkSeleccionados.Where(Function(p) Not Cls.Factura.lst_FacturaLinea.Exists(Function(x) x.producto_stk_id = p.id)).ToList
                        Dim AddFacturaLinea = Lineas.First.Clone
                        AddFacturaLinea.producto_stk_id = ps.id
                        AddFacturaLinea.Producto_stk = ps
                        AddFacturaLinea.Factura = Cls.Factura
                        Cls.Factura.lst_FacturaLinea.Add(AddFacturaLinea)
                    Next
                    ' For example, removing 5 stock-bound lines and choosing 3 reports 2 dropped
                    ' units. A larger selection gives zero or less and shows no message.
                    ProductosStkQuitados = ProductosStkQuitadosTotal - ProductosStkSeleccionados.Count 'Diferencia de stk que se quitaron
                    If ProductosStkQuitados > 0 Then
                        MessageBox.Show("Se quitaron " & ProductosStkQuitados & " unidades porque no indicó el stock.")
                    End If
                    ActualizarLineas(False)
                End If
            Else
                MessageBox.Show("No se encontró stock disponible en el depósito de origen.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub


    ''' <summary>
    ''' SeleccionarLinea runs before reading CurrentRow, so the list is built from the row it
    ''' selects. Only lines tied to a stock item contribute, one item per line.
    ''' </summary>
    Private Function ListaProductoStk() As List(Of producto_stk)
        SeleccionarLinea()
        Dim lstLineas As List(Of factura_linea) = dgvLineas.CurrentRow.DataBoundItem.lstFacturaLinea
        Dim lstProductosStk = lstLineas.FindAll(Function(x) x.producto_stk_id > 0)
        Return lstProductosStk.Select(Function(x) x.Producto_stk).ToList
    End Function


    ''' <summary>
    ''' F3 on the form reveals the search control.
    ''' </summary>
    Private Sub FrmFacturaCliente_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F3 Then
            ucBuscador.Visible = True
        End If
    End Sub


End Class
