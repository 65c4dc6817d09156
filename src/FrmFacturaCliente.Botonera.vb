' Runs the toolbar actions of the customer invoice form: saving a sale or credit note, saving only
' payments, editing the customer, adding advances and changing a line amount. The main save checks
' the form, requires a zero balance difference, copies the form values into Cls.Factura and fills
' in missing card and cash payment data through FrmPago dialogs. It then runs the QR and PAGOTIC
' external payments and persists everything in one transaction, opened by Cls.IniciarTrn and
' reached through Cls.gettrn. On failure it rolls back, clears the ids assigned during the attempt
' and requests refunds, so the same form can save again.
Imports System.Globalization
Imports modEntities
Imports modFunciones
Imports modPermisos
Imports modPermisos.ClsPermisos
Imports modReportes
Imports modTarjeta
Imports modTesoreria
Imports modVentas
Imports modWebServices

Partial Public Class FrmFacturaCliente

#Region "Atributos"

#End Region

#Region "Botonera"


    ''' <summary>
    ''' Saves only the payment side of the invoice. The AndAlso chain runs ControlarPagos only after
    ''' validation passes and the difference is exactly zero. Card lots are written before the
    ''' invoice payments in the same transaction, so an exception in either one rolls both back.
    ''' </summary>
    Public Sub btnGuardarSoloPagos_Click(sender As Object, e As EventArgs)
        Dim exito As Boolean = False
        If ValidateChildren() AndAlso CalcularDiferencia() = 0 AndAlso ControlarPagos(sender, e) Then
            ' The transaction must exist before the persist calls, because they work through
            ' Cls.gettrn.
            Cls.IniciarTrn()
            Try
                Cls.PersistirLotesTarjetas()

                Cls.PersistirFacturaSoloPagos()

                Cls.gettrn.Commit()
                DialogResult = DialogResult.OK
                exito = True
            Catch ex As Exception
                Cls.gettrn.Rollback()
                MessageBox.Show("Ha ocurrido un error al intentar guardar los datos." + vbCrLf + ex.Message)
            End Try

            ' The success message is shown outside the Try, after the commit, so an error while
            ' showing it cannot trigger a rollback of data already committed.
            If exito Then
                MessageBox.Show("¡Alta exitosa!" + vbCrLf + "Los datos fueron dados de alta con exito", My.Resources.Resources.ATENCION, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing happens for type "X": both the combo text and the stored tipo must differ from "X".
    ''' Because this uses And rather than AndAlso, both sides are always evaluated.
    ''' </summary>
    Private Sub tsbGuardar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim exito As Boolean = False
        If cbxTipo.Text <> "X" And Cls.Factura.tipo <> "X" Then

            ' forma_pago only feeds the confirmation text. It is the first payment's form of
            ' payment, or "SIN ESPECIFICAR" when there are no payments.
            Dim forma_pago = "SIN ESPECIFICAR"
            If Cls.Factura.lst_Pago.Count > 0 Then
                forma_pago = Cls.Factura.lst_Pago.First.vFormaPago
            End If

            ' At least one grid line is required. With And, ValidateChildren runs even when the
            ' grid is empty.
            If Me.ValidateChildren() And dgvLineas.RowCount > 0 Then
                ' VerificarConfiguracionCuentaContable runs only after the user answers Yes,
                ' because of the AndAlso.
                If MessageBox.Show("Esta seguro que desea dar de alta la venta con los siguientes datos?" + vbCrLf +
                               "Cliente: " + Cls.Factura.Cliente.ApeyNom + vbCrLf +
                               "Vendedor: " + CType(cbxVendedor.SelectedItem, usuario_sucursal).Usuario.ApeyNom + vbCrLf +
                               "Forma de Pago: " + forma_pago,
                               "Confirmar Venta",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes _
                        AndAlso Cls.VerificarConfiguracionCuentaContable(Nothing) Then


                    ' Any nonzero difference blocks the save and is reported as currency with two
                    ' decimals in es-AR format.
                    Dim diferencia = CalcularDiferencia()
                    If diferencia = 0 Then

                        If ControlarPromociones() Then

                            Cls.Factura.fecha = dtpFecha.Value
                            ' The due date is set equal to the issue date taken from the date
                            ' picker.
                            Cls.Factura.vencimiento = Cls.Factura.fecha
                            Cls.Factura.Usuario = CType(cbxVendedor.SelectedItem, usuario_sucursal).Usuario
                            Cls.Factura.usuario_id = CType(cbxVendedor.SelectedItem, usuario_sucursal).usuario_id
                            ' The invoice number is the branch label, a hyphen, and the CerosAIzq
                            ' result for the typed number.
                            Cls.Factura.nro_factura = lblSuc.Text & "-" + FuncUtiles.CerosAIzq(CInt(txtNroFact.Text), 8, 0, True)
                            Cls.Factura.observacion = txtObservacion.Text
                            Cls.Factura.tipo = cbxTipo.Text
                            Cls.Factura.ticket_proforma = txtLegajo.Text
                            ' The first point of sale whose tipos_fact_comprobantes contains
                            ' "TIPO_FACTURA=FC" is used. If none is found, or its id is 0, the
                            ' save stops before any database work.
                            Dim pto_vta As pto_vta = modEntities.ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.tipos_fact_comprobantes.Contains("TIPO_FACTURA=FC"))
                            If pto_vta IsNot Nothing AndAlso pto_vta.id > 0 Then
                                Cls.Factura.pto_vta_id = pto_vta.id
                            Else
                                MessageBox.Show("Debe definir un punto de venta para la facturacion (adicional:TIPO_FACTURA=FC)")
                                Exit Sub
                            End If
                            ' Only credit notes get PrecargarMovimientosParaGuardar run over their
                            ' lines before saving.
                            If Cls.Factura.tipo_factura = "NOTA DE CREDITO" Then
                                PrecargarMovimientosParaGuardar(Cls.Factura.lst_FacturaLinea)
                            End If

                            ' Each line's v_depositoOriginalID is copied into its adicional entry
                            ' "deposito_origen_id" ahead of persistence.
                            For Each fl In Cls.Factura.lst_FacturaLinea
                                fl.setAdicional("deposito_origen_id", fl.v_depositoOriginalID)
                            Next

                            ' When the number is already taken, the type change handler is re-run
                            ' and the number is rebuilt from lblSuc and txtNroFact. The check
                            ' below then decides whether the save can go on.
                            If Cls.Factura.get_nroRepetido(0) Then
                                cbxTipo_SelectedIndexChanged(sender, e)
                                Cls.Factura.nro_factura = lblSuc.Text & "-" + FuncUtiles.CerosAIzq(CInt(txtNroFact.Text), 8, 0, True)
                            End If

                            If Not Cls.Factura.get_nroRepetido(0) Then
                                'avisar si se deben generar pagos pendientes
                                If Cls.Factura.v_isHavePagoTarjeta And cbxTipo.Text <> "X" Then
                                    ' Each card payment with no lot object or a coupon of 0 opens
                                    ' FrmPago modally, and cancelling any of them aborts the save.
                                    ' Once all are completed, the handler calls itself to repeat
                                    ' every check, including the confirmation dialog, and this
                                    ' call exits.
                                    If Not Cls.Factura.v_isHaveCompleteDataPagoTarjeta Then
                                        For Each pago In (From Paux In Cls.Factura.lst_Pago
                                                          Where Paux.Forma_pago.nombre.ToLower.Contains("tarjeta") And (Paux.PagoTarjeta.Lote_ Is Nothing Or
                                                                                                                               Paux.PagoTarjeta.cupon = 0)).ToList

                                            ' The payment dialog is detached from any MDI parent
                                            ' before being shown modally.
                                            Dim formPago As Form = loadForm(New FrmPago(ClsVariablesSesion.Instancia, pago, False, 0, Nothing, False, False, Date.MinValue, True, Nothing, False, Nothing), False)
                                            formPago.MdiParent = Nothing
                                            If formPago.ShowDialog() = Windows.Forms.DialogResult.OK Then

                                                ' ResetBindings(False) refreshes the payments grid
                                                ' with the values edited in the dialog; False means
                                                ' the list's schema is unchanged.
                                                bgsPagos.ResetBindings(False)

                                            Else
                                                Exit Sub
                                            End If



                                        Next
                                        tsbGuardar_Click(sender, e)
                                        Exit Sub
                                    End If
                                End If

                                If cbxTipo.Text <> "X" Then


                                    ' Cash payments whose currency id is not 1 must list banknotes
                                    ' adding up to the amount. For example, an amount of 100 with
                                    ' notes of 50 and 20 (sum 70) reopens FrmPago. Cancelling
                                    ' aborts, but unlike cards the save continues without
                                    ' restarting.
                                    For Each pagoDolares In (From pag In Cls.Factura.lst_Pago Where pag.Forma_pago.tipo.ToLower.Contains("efectivo") And Not pag.Forma_pago.moneda_id = 1)

                                        If pagoDolares.v_lst_Billete.Sum(Function(x) x.denominacion) <> pagoDolares.importe Then
                                            Dim formPago As Form = loadForm(New FrmPago(ClsVariablesSesion.Instancia, pagoDolares, False, 0, Nothing, False, False, Date.MinValue, True, Nothing, False, Nothing), False)
                                            formPago.MdiParent = Nothing
                                            If formPago.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                                bgsPagos.ResetBindings(False)

                                            Else
                                                Exit Sub
                                            End If
                                        End If

                                    Next

                                End If

                                ' The QR payment applies only to VENTA invoices and is charged for
                                ' the payment's peso amount before the database transaction
                                ' starts. An error message aborts with a notice, a status other
                                ' than "approved" aborts silently, and approval stores the session
                                ' time and order id in PagoCuenta.
                                Dim pagomp = Cls.Factura.lst_Pago.Find(Function(x) x.Forma_pago.tipo = "MERCADOPAGO QR")
                                Dim ordenpago As New mercadopago_responseJson
                                If Cls.Factura.tipo_factura = "VENTA" AndAlso pagomp IsNot Nothing Then
                                    Dim msgerror As String = ""
                                    ordenpago = modWebServices.mp_pago.GenerarOrdenPago(Cls.Factura, pagomp.vImportePeso, msgerror)
                                    If String.IsNullOrWhiteSpace(msgerror) Then
                                        If ordenpago.Status <> "approved" Then
                                            Exit Sub
                                        Else
                                            pagomp.PagoCuenta.fechahora = ClsVariablesSesion.Instancia.FechaHora
                                            pagomp.PagoCuenta.nro_referencia = ordenpago.Id
                                        End If
                                    Else
                                        MessageBox.Show(String.Format("Ocurrio un error al intentar generar el pago por QR de Mercado Pago.{0}{1}", vbCrLf, msgerror), "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Exit Sub
                                    End If

                                End If

                                ' Proceso is set from ObtenerProcesoFactura before calling
                                ' PAGOTIC. If that payment fails, an already approved QR order is
                                ' refunded, so no external charge remains for an unsaved invoice.
                                Dim pagopaypertic = Cls.Factura.lst_Pago.Find(Function(x) x.Forma_pago.tipo = "PAGOTIC")
                                Dim notificacionpago As New List(Of modWebServices.paypertic.notificacion_pago)
                                If Cls.Factura.tipo_factura = "VENTA" AndAlso pagopaypertic IsNot Nothing Then
                                    Cls.Factura.Proceso = Cls.ObtenerProcesoFactura(Cls.Factura.conciliado)
                                    If Not paypertic.RealizarPagoDeFactura(Cls.Factura, pagopaypertic, notificacionpago) Then

                                        If Cls.Factura.tipo_factura = "VENTA" AndAlso ordenpago IsNot Nothing AndAlso ordenpago.Status IsNot Nothing AndAlso ordenpago.Status.ToUpper = "APPROVED" Then
                                            modWebServices.mp_pago.DevolverPago(ordenpago, "")
                                        End If
                                        Exit Sub
                                    End If
                                End If


                                'Inicio transaccion
                                Cls.IniciarTrn()
                                ' Holds the card lots inserted during this attempt. Payments that
                                ' share a lot number insert it once, and the Catch can clear their
                                ' ids.
                                Dim lst_lote_tarj As New List(Of lote)

                                Try

                                    With Cls.Factura

                                        'Cargar los Codigos de Lote de Tarjeta que seleccione el usuario en cada pago 
                                        Dim lote As New ClsLote
                                        ' Only card payments with lote_id 0 are handled. The lot
                                        ' is looked up by nro_lote among those inserted in this
                                        ' attempt. For example, two payments on lot 12 cause one
                                        ' insert, and both receive its id. The single ClsLote
                                        ' instance is reused, with its Lote property reassigned on
                                        ' each pass.
                                        For Each pagoTarj In (.lst_Pago.Where(Function(pag) pag.Forma_pago.tipo.ToLower.Contains("tarjeta")))

                                            If pagoTarj.PagoTarjeta.lote_id = 0 Then
                                                Dim loteaux = lst_lote_tarj.Find(Function(l) l.nro_lote = pagoTarj.PagoTarjeta.lote)

                                                If loteaux Is Nothing Then
                                                    lote.Lote = pagoTarj.PagoTarjeta.Lote_
                                                    lote.PersistirLote(Cls.getConn, Cls.gettrn)
                                                    lst_lote_tarj.Add(pagoTarj.PagoTarjeta.Lote_)
                                                Else
                                                    lote.Lote = loteaux
                                                End If
                                                pagoTarj.PagoTarjeta.lote_id = lote.Lote.id
                                                pagoTarj.PagoTarjeta.lote = lote.Lote.nro_lote
                                            End If
                                        Next

                                        If Cls.Factura.tipo_factura <> "NOTA DE CREDITO" Then
                                            ' A fiscal lot is created only for conciliated type T
                                            ' invoices that have no lot id yet. A rollback clears
                                            ' the id, so a retry creates it again.
                                            If Cls.Factura.tipo = "T" AndAlso Cls.Factura.conciliado AndAlso Cls.FiscalLote.id = 0 Then

                                                ' The session user is stamped on the lot. The id
                                                ' produced by PersistirLote is copied back to
                                                ' Cls.FiscalLote for the later steps and for the
                                                ' Catch to clear.
                                                Dim ClsLoteFiscal As New ClsFiscal
                                                Cls.FiscalLote.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                                                ClsLoteFiscal.FiscalLote = Cls.FiscalLote
                                                ClsLoteFiscal.PersistirLote(Cls.getConn, Cls.gettrn)
                                                Cls.FiscalLote.id = ClsLoteFiscal.FiscalLote.id
                                            End If

                                            ' An existing prefactura is persisted before the sale
                                            ' itself, inside the same transaction.
                                            If Cls.Factura.Prefactura.id > 0 Then
                                                Cls.PersistirPrefactura(True)
                                            End If
                                            ' The first argument is true when any line is a
                                            ' product with no stock product and no service, or
                                            ' when later pickup is checked. The second argument is
                                            ' only the no-stock condition.
                                            Cls.PersistirFacturaVenta(FacturaSinStock() Or chkRetiroPosterior.Checked, FacturaSinStock())

                                            Cls.ActualizarTareaDePrefactura()
                                        ElseIf Cls.Factura.tipo_factura = "NOTA DE CREDITO" Then

                                            ' Delivery order lines are cancelled first. If any
                                            ' line has a stock product, the user picks the return
                                            ' deposit from the branch deposits, ordered by sector
                                            ' and then by deposit number. Cancelling throws, which
                                            ' lands in the Catch and rolls back. With no stock
                                            ' lines, deposit 0 is passed.
                                            Cls.AnularOrdenesEntregaLineas()

                                            Dim id_deposito_devolucion = 0
                                            If Cls.Factura.lst_FacturaLinea.Exists(Function(x) x.producto_stk_id > 0) Then
                                                Dim mensaje = "Indique el depósito donde ingresan los productos devueltos."
                                                Dim titulo = "Indicar Depósito"
                                                Dim frmDeposito = New FrmIngresar(mensaje, titulo, modEntities.ClsEnumerados.Instancia.lst_DepositoSucursal.OrderBy(Function(d) d.sector_id).ThenBy(Function(d) d.nro_deposito).ToList, "id", "nombre", "")
                                                If frmDeposito.ShowDialog = Windows.Forms.DialogResult.OK Then
                                                    id_deposito_devolucion = CType(frmDeposito.Tag, deposito).id
                                                Else
                                                    Throw New Exception("Debe indicar el depósito")
                                                End If
                                            End If

                                            Cls.PersistirNotaCredito(id_deposito_devolucion)

                                        End If




                                    End With

                                    Cls.gettrn.Commit()

                                    DialogResult = DialogResult.OK
                                    exito = True
                                Catch ex As Exception
                                    Cls.gettrn.Rollback()
                                    ' The in-memory prefactura stops pointing at the invoice that
                                    ' was just rolled back.
                                    If Cls.Factura.Prefactura.id > 0 Then Cls.Factura.Prefactura.factura_id = 0
                                    ' The card lots and the fiscal lot this save inserted went with
                                    ' the rollback, so a retry inserts them again.
                                    For Each pagoTarj In Cls.Factura.lst_Pago.Where(Function(pag) lst_lote_tarj.Exists(Function(l) l.id = pag.PagoTarjeta.lote_id))
                                        pagoTarj.PagoTarjeta.lote_id = 0
                                    Next
                                    ' The ids are also zeroed on the lot objects themselves, so
                                    ' the lookup by nro_lote on a retry does not reuse rolled-back
                                    ' rows.
                                    lst_lote_tarj.ForEach(Sub(l) l.id = 0)
                                    Cls.FiscalLote.id = 0
                                    MessageBox.Show("Ha ocurrido un error al intentar guardar los datos." + vbCrLf + ex.Message)

                                    ' An approved QR charge is refunded because the invoice it
                                    ' paid for was not saved.
                                    If Cls.Factura.tipo_factura = "VENTA" AndAlso ordenpago IsNot Nothing AndAlso ordenpago.Status IsNot Nothing AndAlso ordenpago.Status.ToUpper = "APPROVED" Then
                                        modWebServices.mp_pago.DevolverPago(ordenpago, "")
                                    End If

                                    ' This runs on every failure with whatever notifications
                                    ' PAGOTIC returned. The list stays empty when no PAGOTIC
                                    ' payment was made.
                                    paypertic.RealizarDevolucionPagoFactura(Cls.Factura, notificacionpago)

                                End Try

                                If exito Then
                                    MessageBox.Show("¡Alta exitosa!" + vbCrLf + "Los datos fueron dados de alta con exito", "Atencion", MessageBoxButtons.OK, MessageBoxIcon.Information)

                                    ' The voucher report is printed only for non-conciliated
                                    ' invoices. Credit notes first get their products preloaded
                                    ' for the report.
                                    If Not Cls.Factura.conciliado Then

                                        If Cls.Factura.tipo_factura = "NOTA DE CREDITO" Then

                                            PrecargarProductosParaReporte(Cls.Factura.lst_FacturaLinea)

                                        End If
                                        Cls.ImprimirReporteComprobanteVenta(False, False, False)


                                    End If

                                    Close()

                                Else
                                    ' 02/01/2023: Resuelve los duplicados de la linea en la BD en caso de error 
                                    Dim lineaaux As comunicacion_linea = Cls.Factura.Comunicacion_linea
                                    ' Only for a new communication row ("N"), the ids set during
                                    ' the failed attempt are zeroed, so the next save inserts
                                    ' again.
                                    If lineaaux.Comunicacion.EstadoFila = "N" Then
                                        lineaaux.Comunicacion.id = 0
                                        lineaaux.comunicacion_id = 0
                                        lineaaux.id = 0
                                    End If

                                End If
                            Else
                                ' Reached when the number is still repeated after being rebuilt.
                                ' Nothing has been written to the database at this point.
                                MessageBox.Show("El número de factura " & Cls.Factura.nro_factura & " ya se encuentra guardado en la base de datos. Debe seleccionar otro número", "Atención", MessageBoxButtons.OK)
                            End If
                        End If
                    Else
                        MessageBox.Show("Existe una diferencia de " & diferencia.ToString("C2", New CultureInfo("es-AR")) & vbCrLf + "Debe ser cero para poder guardar la Factura.", "Atención", MessageBoxButtons.OK)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The customer is reloaded from the database by entidad_id and edited in FrmAsociado. On Yes,
    ''' the shared ClsEnumerados instance is cleared, and the edited customer and its refreshed
    ''' entity replace the invoice's copies.
    ''' </summary>
    Private Sub btnModificarCliente_Click(sender As Object, e As EventArgs)
        Dim cliente_modif As New cliente
        cliente_modif.FillBycliente(Cls.Factura.entidad_id, ClsVariablesSesion.Instancia.getConn)

        Dim formEdicion As Form = loadForm(New FrmAsociado(cliente_modif), False)


        formEdicion.MdiParent = Me.MdiParent
        If formEdicion.ShowDialog() = Windows.Forms.DialogResult.Yes Then

            ClsEnumerados.Instancia = Nothing

            Cls.Factura.Cliente = cliente_modif
            cliente_modif.Entidad.Refresh()
            Cls.Factura.Entidad = cliente_modif.Entidad

        End If

    End Sub

    ''' <summary>
    ''' Returns true when some line has a product but no stock product and no service. For example,
    ''' producto_id 5, producto_stk_id 0 and servicio_id 0 gives True.
    ''' </summary>
    Private Function FacturaSinStock() As Boolean
        If Cls.Factura.lst_FacturaLinea.Find(Function(x) x.producto_id > 0 And x.producto_stk_id = 0 And x.servicio_id = 0) IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub btnBuscarAnticipo_Click(sender As Object, e As EventArgs)
    End Sub


    Private Sub btnAgregarAnticipo_Click(sender As Object, e As EventArgs)

        ' Lines already linked to a ledger entry are collected. For a conciliated invoice, the
        ' lines of non-conciliated invoices attached to its payments are added too. The whole list
        ' is passed to the advances dialog.
        Dim listafacturalines = Cls.Factura.lst_FacturaLinea.FindAll(Function(x) x.v_LibroDiario.id > 0).ToList

        For Each fctra In (From p In Cls.Factura.lst_Pago Where Cls.Factura.conciliado And Not p.Factura.conciliado Select p.Factura).ToList
            listafacturalines.AddRange(fctra.lst_FacturaLinea)
        Next

        ' ivatoset stays Nothing for a conciliated non-prefactura invoice. For a prefactura it is
        ' set from whether the "SERVICIO SENA" line carries VAT, and it stays Nothing if the
        ' parameter is empty or no line matches. Otherwise it is False.
        Dim ivatoset As Boolean?

        If Cls.Factura.v_isPreFactura Then
            Dim pro_servi As String = parametro.GetValor("SERVICIO SENA", False)
            If pro_servi <> "" Then
                Dim servicioLinea = Cls.Factura.lst_FacturaLinea.Find(Function(x) x.descripcion = pro_servi)
                If servicioLinea IsNot Nothing Then
                    ivatoset = servicioLinea.iva > 0
                End If
            End If
        ElseIf Not Cls.Factura.conciliado Then
            ivatoset = False
        End If
        Dim opcion As New DlgAnticiposCliente(Cls.Factura.Cliente, ivatoset, listafacturalines)
        If opcion.ShowDialog() = Windows.Forms.DialogResult.OK Then

            ' A chosen advance whose invoice has the same conciliado value, or any advance on a
            ' prefactura, is added as a new line with its price negated, so 500 becomes -500 and
            ' lowers the total. Any other advance becomes a payment through NotaCreditoDeAnticipo.
            ' Cls.FacturaLinea ends up holding the last line processed.
            For Each linea In CType(opcion.Tag, List(Of factura_linea))
                Cls.FacturaLinea = linea

                With Cls.FacturaLinea

                    If .Factura.conciliado = Cls.Factura.conciliado Or Cls.Factura.v_isPreFactura Then
                        .EstadoFila = "N"
                        .precio *= -1
                        Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)
                    Else
                        Cls.Factura.lst_Pago.Add(Cls.NotaCreditoDeAnticipo(Cls.FacturaLinea))
                    End If
                End With

            Next
            ' The payments grid, the lines grid, the totals and the form state are all refreshed
            ' after the new lines or payments are added.
            bgsPagos.ResetBindings(False)
            Cls.ActualizarGrilla(dgvLineas, True)
            CalcularTotalFactura()
            LimpiarFactura(False)

        End If


    End Sub


    ''' <summary>
    ''' Works on Cls.FacturaLinea. Lines linked to a ledger entry go to ModificarAnticipo. Any other
    ''' line gets a new price from FrmIngresar, prefilled with the current price and read back from
    ''' its Tag as a Decimal, and then the grid and totals are refreshed.
    ''' </summary>
    Private Sub btnModificarImporte_Click(sender As Object, e As EventArgs)
        With Cls.FacturaLinea

            If .v_LibroDiario.id > 0 Then
                ModificarAnticipo()
            Else
                Dim frmImporte As New FrmIngresar("Modificar importe de " + .Servicio.descripcion, "Importe", CStr(.precio), "D"c, 0, True, True)
                If frmImporte.ShowDialog = DialogResult.OK Then
                    .precio = CType(frmImporte.Tag, Decimal)

                    Cls.ActualizarGrilla(dgvLineas, True)
                    CalcularTotalFactura()
                    LimpiarFactura(False)

                End If

            End If
        End With

    End Sub


#End Region


End Class
