' Header and payment handlers for the customer invoice form, working on the shared Cls state
' (Factura, Pago, FacturaLinea) and the bgsPagos binding source. Header controls (type, number,
' date, seller) are checked in Validating handlers that set erpError and cancel focus changes. The
' line grid's row events decide whether btnGuardar is enabled, including the preprinted line limit
' for conciliado invoices. Payment handlers open FrmPago modally and, on OK, change
' Factura.lst_Pago. They then call bgsPagos.ResetBindings and ActualizarLineas in that order, so
' the grid and lines reflect the new list.
Imports modEntities
Imports modFunciones.FuncUtiles
Imports modPermisos
Imports modPermisos.ClsPermisos
Imports modTesoreria

Partial Public Class FrmFacturaCliente

    ''' <summary>
    ''' Runs each time the line context menu opens, so the states set here start fresh every time.
    ''' Credit notes allow deleting any line and changing prices only with a permission. Other
    ''' invoices enable line actions only when exactly one row is selected.
    ''' </summary>
    Private Sub cmsLinea_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)

        btnBuscarStockActual.Text = "Buscar Stock Actual"
        btnAgregarDesc.Enabled = False
        btnModificarPrecio.Enabled = False


        ' The rounding service id comes from parameter SERVICIO_REDONDEO, default "9". The
        ' add-rounding option stays disabled while any invoice line already uses that service.
        Dim idServicioRedondeo As Integer = parametro.GetValor("SERVICIO_REDONDEO", "9", "Servicio ajuste por redondeo")

        Dim cantParam = Cls.Factura.lst_FacturaLinea.Where(Function(x) x.servicio_id = idServicioRedondeo).Count

        If cantParam > 0 Then
            btnAgregarRedondeo.Enabled = False
        Else
            btnAgregarRedondeo.Enabled = True
        End If

        If Cls.Factura.tipo_factura <> "NOTA DE CREDITO" Then
            If dgvLineas.SelectedRows.Count = 1 Then
                btnAgregarDesc.Enabled = True
                btnModificarPrecio.Enabled = True
                btnEliminarLinea.Enabled = True
                '       AGREGO O QUITO PROMOCION
                If dgvLineas.CurrentRow.DataBoundItem.producto_id > 0 Then
                    btnPromoProducto.Enabled = True


                    If dgvLineas.CurrentRow.DataBoundItem.promocion_linea_id > 0 Then
                        btnPromoProducto.Text = "Quitar Promoción"
                    Else
                        btnPromoProducto.Text = "Agregar Promoción"
                    End If


                Else
                    btnPromoProducto.Enabled = False
                    If (dgvLineas.CurrentRow.DataBoundItem.promocion_linea_id > 0 And dgvLineas.CurrentRow.DataBoundItem.descripcion.toupper = "PROMOCION ESPECIAL") Then

                    End If

                End If
            Else
                btnAgregarDesc.Enabled = False
                btnModificarPrecio.Enabled = False
                btnEliminarLinea.Enabled = False
                btnPromoProducto.Enabled = False

            End If
        Else
            btnEliminarLinea.Enabled = True
            btnAgregarDesc.Enabled = False
            ' On credit notes, price changes depend on the session user holding the "MODIFICAR
            ' PRECIO NC" permission.
            btnModificarPrecio.Enabled = modPermisos.ClsPermisos.EstaAutorizadoPara(ClsVariablesSesion.Instancia.usuario, "MODIFICAR PRECIO NC", False, "", "Creado dinamicamente, agregar descripcion")
            btnPromoProducto.Enabled = False

        End If

        ' Needs a bound current row. The stock caption switches to "Agregar Stock Actual" when any
        ' child line of that row links to a pre-invoice line with id above zero.
        If dgvLineas.CurrentRow IsNot Nothing AndAlso dgvLineas.CurrentRow.DataBoundItem IsNot Nothing Then
            btnDetalleCombo.Enabled = CType(dgvLineas.CurrentRow.DataBoundItem.Producto, producto).v_EsCombo


            If CType(dgvLineas.CurrentRow.DataBoundItem.lstFacturaLinea, List(Of factura_linea)).Exists(Function(x) x.vNPPrefacturaLinea.id > 0) Then
                btnBuscarStockActual.Text = "Agregar Stock Actual"
            End If
        Else
            btnDetalleCombo.Enabled = False
        End If

        btnVerAgrupacion.Enabled = dgvLineas.SelectedRows.Count = 1
    End Sub

    ''' <summary>
    ''' Type "A" requires the customer's cuil to pass CuitValido. Cancelling keeps focus on the
    ''' combo, and the error is cleared only when the check passes or the type is not "A".
    ''' </summary>
    Private Sub cbxTipo_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If cbxTipo.Text = "A" Then
            If Not CuitValido(Cls.Factura.Cliente.cuil) Then
                erpError.SetError(cbxTipo, "El cliente tiene un CUIT no valido")
                e.Cancel = True
                Exit Sub
            End If
        End If
        erpError.SetError(cbxTipo, Nothing)
    End Sub

    Private Sub cbxVendedor_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If cbxVendedor.SelectedItem Is Nothing Then
            erpError.SetError(cbxVendedor, "Seleccione un vendedor.")
            cbxVendedor.Focus()
            e.Cancel = True
        Else
            erpError.SetError(cbxVendedor, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Compares dates only, so any time today passes and only later days are rejected.
    ''' </summary>
    Private Sub dtpFecha_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If dtpFecha.Value.Date > ClsMain.FechaHoy.Date Then
            erpError.SetError(dtpFecha, "La fecha del comprobante no puede ser superior a hoy")
            e.Cancel = True
        Else
            erpError.SetError(dtpFecha, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Enter is swallowed and replaced with a Tab keystroke to move to the next control. Any other
    ''' key is replaced with whatever contDecimal returns for it.
    ''' </summary>
    Private Sub txtNroFact_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        Else
            e.KeyChar = contDecimal(sender, e.KeyChar, True, 2)
        End If

    End Sub

    Private Sub txtNroFact_Leave(sender As Object, e As System.EventArgs)
        ' Uses the same cerosAIzq call, with width 8 and fill "0", that
        ' cbxTipo_SelectedIndexChanged uses for the proposed number, so typed and proposed numbers
        ' share one format.
        txtNroFact.Text = cerosAIzq(txtNroFact.Text, 8, "0", True)
    End Sub

    ''' <summary>
    ''' With toda True it also clears the totals, number and observation. In both cases the product
    ''' code is emptied and focused for the next entry.
    ''' </summary>
    Private Sub LimpiarFactura(toda As Boolean)
        If toda Then
            lblTotalFactura.Text = 0
            lblTotalPago.Text = 0
            txtNroFact.Text = ""
            txtObservacion.Text = ""
        End If

        txtCodigoProducto.Text = ""
        txtCodigoProducto.Focus()

    End Sub

    ''' <summary>
    ''' The cache key joins branch, type and conciliado, for example "3|A|True". While
    ''' abriendoPantalla is set, a repeated key reuses the stored number instead of calling
    ''' ReturnLastNro again. Otherwise the number is queried each time and not stored.
    ''' </summary>
    Private Function UltimoNroFactura() As Integer
        Dim index As String = Cls.Factura.sucursal_id & "|" & cbxTipo.Text & "|" & Cls.Factura.conciliado
        Dim res As Integer
        If abriendoPantalla AndAlso nroPorTipoAlAbrir.TryGetValue(index, res) Then
            Return res
        End If
        res = Cls.Factura.ReturnLastNro(Cls.Factura.sucursal_id, cbxTipo.Text, Cls.Factura.conciliado, "")
        'GUARDAR RESULTADO
        If abriendoPantalla Then
            nroPorTipoAlAbrir(index) = res
        End If
        Return res
    End Function

    ''' <summary>
    ''' Proposes the number for the chosen type and copies the type to the invoice. Non-conciliado
    ''' invoices get prefix "20" plus a two-digit branch. Type "X" is checked last, so its "X" plus
    ''' three-digit branch prefix wins.
    ''' </summary>
    Private Sub cbxTipo_SelectedIndexChanged(sender As Object, e As System.EventArgs)
        txtNroFact.Text = cerosAIzq(UltimoNroFactura(), 8, "0", True)
        Cls.Factura.tipo = cbxTipo.Text

        If Cls.Factura.conciliado = False Then
            lblSuc.Text = "20" & cerosAIzq(ClsVariablesSesion.Instancia.sucursal.nro, 2, "0", True)
        End If
        If Cls.Factura.tipo = "X" Then
            lblSuc.Text = "X" & cerosAIzq(ClsVariablesSesion.Instancia.sucursal.nro, 3, "0", True)
        End If
    End Sub
    Private Sub btnSalir_Click(sender As Object, e As System.EventArgs)
        ' Asks for confirmation only while PrincipalPanel is enabled; otherwise the form closes at
        ' once.
        If PrincipalPanel.Enabled Then
            If MessageBox.Show("¿Esta seguro que desea salir?", "Atencion, ¿Salir?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Me.Close()
            End If
        Else
            Me.Close()
        End If

    End Sub
    Private Sub btnPromoEfectivo_Click(sender As System.Object, e As System.EventArgs)
        ' Picks the first EFECTIVO payment form applicable to clients in moneda_id 1. Find returns
        ' Nothing when none matches.
        Cls.Factura.v_FormaPagoPromocionEspecial = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "EFECTIVO" And x.aplicable.ToUpper().Contains("CLIENTE") And x.moneda_id = 1)
    End Sub
    Private Sub btnPromoCtaCte_Click(sender As System.Object, e As System.EventArgs)
        ' Same lookup as the cash button, but for type "CTA CTE".
        Cls.Factura.v_FormaPagoPromocionEspecial = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.tipo = "CTA CTE" And x.aplicable.ToUpper().Contains("CLIENTE") And x.moneda_id = 1)
    End Sub

    ''' <summary>
    ''' For conciliado invoices, counts non-REFINANCIACION lines against the preprinted limit, and
    ''' any refinancing line uses one slot. And binds tighter than Or, so with limit 10 a plan plus
    ''' 10 lines blocks saving (10 &gt; 9). Without a plan, 10 lines pass and 11 block.
    ''' </summary>
    Private Sub dgvLineas_RowsAdded(sender As System.Object, e As System.Windows.Forms.DataGridViewRowsAddedEventArgs)
        If Cls.Factura.conciliado Then
            Dim cantidadLinea As Integer = 0
            Dim plan As Boolean = False
            Dim cantidadParaImpresionPorParametro As Integer = parametro.GetValor("Cantidad_Lineas_Preimpreso_Conciliado", "10", "Cantidad de lineas de la factura que nos permite colocar en el papel preimpreso")

            For Each row As DataGridViewRow In dgvLineas.Rows
                If CType(row.DataBoundItem.Servicio, servicio).tipo <> "REFINANCIACION" Then
                    cantidadLinea += 1
                Else
                    plan = True
                End If

            Next

            If plan And cantidadLinea > (cantidadParaImpresionPorParametro - 1) Or cantidadLinea > cantidadParaImpresionPorParametro Then
                btnGuardar.Enabled = False
                lblError.Visible = True
                erpError.SetError(lblError, "Atención!!Se supera el limite de lineas en la factura para la impresion ( limite=" & cantidadParaImpresionPorParametro & ")")
            Else
                btnGuardar.Enabled = True
                lblError.Visible = False
                erpError.SetError(lblError, Nothing)
            End If
        Else
            btnGuardar.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Saving is disabled once the grid is empty. RowsAdded enables it again.
    ''' </summary>
    Private Sub dgvLineas_RowsRemoved(sender As Object, e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs)

        If dgvLineas.RowCount = 0 Then
            btnGuardar.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Applies only to credit notes. Without a pre-invoice, the credit payments are rebuilt through
    ''' ActualizarPagosCredito before the payment grid refreshes and the total is recalculated.
    ''' </summary>
    Private Sub dgvLineas_DataBindingComplete(sender As System.Object, e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs)
        If Cls.Factura.tipo_factura = "NOTA DE CREDITO" Then
            If Cls.Factura.prefactura_id = 0 Then
                Cls.ActualizarPagosCredito(True, False)
                bgsPagos.ResetBindings(False)
            End If
            bgsPagos.ResetBindings(False)
            CalcularTotalPago()
        End If
    End Sub

    Private Sub FrmFacturaCliente_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the cached POS terminal list held by the shared enumerations instance when the
        ' form closes.
        ClsEnumerados.Instancia.lst_Posnet = Nothing
    End Sub

#Region "PAGO"

    ''' <summary>
    ''' Keeps Cls.Pago on the payment at the binding position, which the modify and delete handlers
    ''' read.
    ''' </summary>
    Private Sub dgvPago_SelectionChanged(sender As Object, e As System.EventArgs)
        If dgvPago.CurrentRow IsNot Nothing Then
            Cls.Pago = bgsPagos(bgsPagos.Position)
        Else
            Cls.Pago = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Besides selecting the line, shows the product's first photo over the grid when the product
    ''' has any photos.
    ''' </summary>
    Private Sub dgvLineas_SelectionChanged(sender As System.Object, e As System.EventArgs)
        If dgvLineas.SelectedRows.Count > 0 Then
            SeleccionarLinea()
            Dim prod As producto = dgvLineas.CurrentRow.DataBoundItem.Producto

            If prod.lst_Foto.Count > 0 Then
                foto.Image = Bytes2Image(prod.lst_Foto.First.foto)
                foto.SizeMode = PictureBoxSizeMode.StretchImage
                foto.Visible = True
                dgvLineas.SendToBack()
                foto.BringToFront()
            End If

        Else
            Cls.FacturaLinea = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Prefills Cls.Pago, then opens FrmPago modally. On OK, the payment in the form's Tag is
    ''' linked to the invoice, appended and becomes Cls.Pago. A non-zero difference then adds an
    ''' adjustment line before the lines are updated.
    ''' </summary>
    Private Sub btnAgregarPago_Click(sender As System.Object, e As System.EventArgs)
        With Cls.Pago
            ' Card and current-account payments get the computed amount. Every other form takes
            ' the opposite sign of Diferencia.
            ' The form chosen in the combo, unless the "t" key already put the card on the payment.
            If .forma_pago_id = 0 Then .forma_pago_id = cbxFormaPago.SelectedValue
            If (DirectCast(cbxFormaPago.SelectedItem, forma_pago).tipo = "TARJETA") Then
                .forma_pago_id = cbxFormaPago.SelectedValue
                .importe = CalcularImportePago()
                .PagoTarjeta.cuotas = Convert.ToInt32(nudCuotas.Value)
                .PagoTarjeta.cupon = 0
            ElseIf (DirectCast(cbxFormaPago.SelectedItem, forma_pago).tipo = "CTA CTE") Then
                .importe = CalcularImportePago()
                .PagoCtaCte.cuotas = Convert.ToInt32(nudCuotas.Value)
                .PagoCtaCte.vencimiento = Cls.get_LastDay(Date.MinValue)
            Else

                ' For example, a Diferencia of -150 gives an importe of 150.
                .importe = Diferencia * -1
            End If
        End With

        ' Passes the pre-invoice customer when its id is above zero, otherwise the invoice
        ' customer.
        Dim formPago As Form = loadForm(New FrmPago(ClsVariablesSesion.Instancia, Cls.Factura.v_isPreFactura, Cls.Pago.importe, Cls.Pago, dtpFecha.Value, True, Convert.ToInt32(nudCuotas.Value), IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente)), False)
        ' Type "VENTA" is passed to FrmPago as "FACTURA"; other types are passed unchanged.
        CType(formPago, FrmPago).ComprobanteFormaPago = If(Cls.Factura.tipo_factura = "VENTA", "FACTURA", Cls.Factura.tipo_factura)
        formPago.MdiParent = Nothing
        If formPago.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim pagoNuevo As pago = CType(formPago.Tag, pago)
            pagoNuevo.Factura = Cls.Factura
            Cls.Pago = pagoNuevo
            Cls.Factura.lst_Pago.Add(pagoNuevo)
            bgsPagos.ResetBindings(False)
            If CalcularDiferencia() <> 0 Then
                AgregarDiferencia()
            End If
            ActualizarLineas(False)
        End If
    End Sub

    ''' <summary>
    ''' Adds one unit of the service from parameter SERVICIO_SALDO_VARIABLE_DIFERENCIA, default 1,
    ''' priced at the current difference. The message offers only OK, so the line is always added.
    ''' </summary>
    Private Sub AgregarDiferencia()
        If MessageBox.Show("Existe una diferencia de " & CalcularDiferencia() & ". Se agregará en concepto de ajuste", "Atención", MessageBoxButtons.OK) = Windows.Forms.DialogResult.OK Then
            Cls.FacturaLinea = Nothing
            Dim codigoServicio As String = parametro.GetValor("SERVICIO_SALDO_VARIABLE_DIFERENCIA", 1, "Se utiliza en belvitix para hace el redondeo en la venta cuando la financiacion no coincide con el importe de los productos que se estan venidiendo")

            Dim serv As New servicio
            With serv
                .FillByservicio(codigoServicio, ClsVariablesSesion.Instancia.getConn)

            End With

            With Cls.FacturaLinea
                .Factura = Cls.Factura
                .EstadoFila = "N"c
                .Servicio = serv
                .descripcion = serv.descripcion
                .precio = CalcularDiferencia()
                .servicio_id = serv.id
                .moneda_id = 1
                .cantidad = 1
                .iva = serv.iva
                ' Groups active lines (state other than "D") by iva and additional type, and
                ' orders the groups by summed subtotal. With 800 at one rate and 300 at another,
                ' the adjustment takes the 800 group's rate. With no lines, it keeps the service's
                ' own iva.
                Dim masAlto = From x In Cls.Factura.lst_FacturaLinea
                              Where x.EstadoFila <> "D"
                              Group x By x.iva, x.vTipoIvaAdic Into Group
                              Order By Group.Sum(Function(x) x.v_Subtotal) Descending


                If masAlto IsNot Nothing AndAlso masAlto.Any Then
                    .iva = masAlto.First.iva
                    .vTipoIvaAdic = masAlto.First.vTipoIvaAdic
                End If


                Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)

            End With


            'Validar
            If Cls.FacturaLinea.servicio_id = codigoServicio Then
                Cls.ActualizarGrilla(dgvLineas, True)
                CalcularTotalFactura()
                LimpiarFactura(False)
            End If

        End If
    End Sub


    ''' <summary>
    ''' On a conciliado invoice, a payment belonging to a non-conciliado invoice (an advance) is
    ''' routed to ModificarAnticipoPago instead.
    ''' </summary>
    Private Sub btnModificarPago_Click(sender As System.Object, e As System.EventArgs)
        If dgvPago.CurrentRow IsNot Nothing Then
            If Cls.Factura.conciliado And Cls.Pago.Factura.conciliado = False Then
                ModificarAnticipoPago()
                Exit Sub
            End If

            If Cls.Pago.Forma_pago.tipo.ToUpper = "TARJETA" Then
                ' Looks for a payment whose referenced card record has this payment's non-zero
                ' coupon. While such a payment exists, the original coupon cannot be edited.
                Dim elCupon As pago = Cls.Factura.lst_Pago.Find(Function(x) x.PagoTarjeta.Pago_Tarjeta.cupon = Cls.Pago.PagoTarjeta.cupon And x.PagoTarjeta.Pago_Tarjeta.cupon <> 0)

                If elCupon IsNot Nothing Then
                    MessageBox.Show("Se ha cargado el cupón número " & elCupon.PagoTarjeta.cupon & " que anula a este cupón. Debe eliminarlo para poder modificar el cupón original.")
                    Exit Sub
                End If
            End If

            ' Edits the payment in place through the bound object and the payment list. On OK,
            ' only refreshes the grid and updates the lines.
            Dim formPago As Form = loadForm(New FrmPago(ClsVariablesSesion.Instancia, CType(dgvPago.CurrentRow.DataBoundItem, pago), Cls.Factura.v_isPreFactura, CType(dgvPago.CurrentRow.DataBoundItem, pago).ImportePesos, Cls.Factura.lst_Pago, False, False, dtpFecha.Value, True, IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente), False, Nothing), False)
            formPago.MdiParent = Nothing
            Dim result As DialogResult = formPago.ShowDialog

            If result = Windows.Forms.DialogResult.OK Then
                bgsPagos.ResetBindings(False)
                ActualizarLineas(False)
            End If
        End If
    End Sub

    Private Sub btnEliminarPago_Click(sender As System.Object, e As System.EventArgs)
        If dgvPago.SelectedRows.Count > 0 Then
            ' An advance also leaves lstNCAnticipos, matched by its invoice id, before it is
            ' removed from the payment list.
            If Cls.Factura.conciliado And Cls.Pago.Factura.conciliado = False Then
                Cls.lstNCAnticipos.Remove(Cls.lstNCAnticipos.Find(Function(x) x.id = Cls.Pago.Factura.id))
            Else
                If Cls.Pago.Forma_pago.tipo.ToUpper = "TARJETA" Then
                    ' Same coupon check as modifying: an annulling payment must be removed first.
                    Dim elCupon As pago = Cls.Factura.lst_Pago.Find(Function(x) x.PagoTarjeta.Pago_Tarjeta.cupon = Cls.Pago.PagoTarjeta.cupon And x.PagoTarjeta.Pago_Tarjeta.cupon <> 0)

                    If elCupon IsNot Nothing Then
                        MessageBox.Show("Se ha cargado el cupón número " & elCupon.PagoTarjeta.cupon & " que anula a este cupón. Debe eliminarlo para poder eliminar el cupón original.")
                        Exit Sub
                    End If
                End If
            End If

            ' Removes the payment at the binding position, which dgvPago_SelectionChanged also
            ' mirrors into Cls.Pago.
            Cls.Factura.lst_Pago.Remove(bgsPagos(bgsPagos.Position))
            bgsPagos.ResetBindings(False)
            ActualizarLineas(False)
        End If
    End Sub

    ''' <summary>
    ''' The add-payment button is disabled whenever a payment row is added and enabled again when
    ''' one is removed. Both events recalculate the paid total.
    ''' </summary>
    Private Sub dgvPago_RowsAdded(sender As Object, e As System.Windows.Forms.DataGridViewRowsAddedEventArgs)
        CalcularTotalPago()
        btnAddPago.Enabled = False
    End Sub

    Private Sub dgvPago_RowsRemoved(sender As Object, e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs)
        CalcularTotalPago()
        btnAddPago.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens FrmPago with the absolute difference. A payment marked vuelto is forced negative, so
    ''' 200 becomes -200 and reduces the paid total.
    ''' </summary>
    Private Sub VueltoToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim formPago As Form = loadForm(New FrmPago(ClsVariablesSesion.Instancia, Math.Abs(CalcularDiferencia()), True), False)
        formPago.MdiParent = Nothing
        If formPago.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim vuelto As pago = CType(formPago.Tag, pago)
            If vuelto.vuelto Then
                vuelto.importe = Math.Abs(vuelto.importe) * -1
            End If
            Cls.Factura.lst_Pago.Add(vuelto)
            bgsPagos.ResetBindings(False)
            ActualizarLineas(False)
        End If
    End Sub

#End Region

End Class
