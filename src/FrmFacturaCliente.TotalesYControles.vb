' Keeps the invoice form's totals, payment difference and payment-menu state in step, and checks
' the payments before the invoice is accepted. CalcularTotalPago sums the payments and collects
' account-credit interest into TotalIntereses. CalcularTotalFactura adds that interest to the
' invoice total. Both finish through CalcularDiferencia, which compares the shared TotalPago and
' TotalPedido fields. The payment context menu enables its items from the selected payment and the
' payment list, the coupon-reversal handler adds a negated copy of a card payment linked back to
' the original, and ControlarPagos reopens the payment dialog for each payment whose data is
' incomplete.
Imports System.ComponentModel
Imports System.Math
Imports System.Runtime.CompilerServices
Imports Telerik.Reporting
Imports Telerik.WinControls.UI
Imports System.Globalization
Imports modComunicacion
Imports modCompras
Imports modCuentas
Imports modEntidad
Imports modEntities
Imports modEstilos
Imports modFiscal
Imports modFunciones
Imports modGeografia
Imports modImagenes
Imports modPermisos
Imports modRecursos
Imports modReportes
Imports modStock
Imports modTarjeta
Imports modTesoreria
Imports modVentas
Imports modWebServices
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports modSiut
Partial Public Class FrmFacturaCliente


    ''' <summary>
    ''' Prompts for a new coupon number, suggesting the current one plus one (coupon 57 suggests
    ''' 58), and on OK appends a reversal payment for the negated amount. A number already used by
    ''' any payment in the list shows a message and reopens the prompt by calling itself again;
    ''' cancelling ends it with no change.
    ''' </summary>
    Private Sub btnAnularCupon_Click(sender As Object, e As EventArgs)
        Dim PagoActual As pago = Cls.Pago
        Dim _cupon As New FrmIngresar("Cupón de anulación por " & CStr(PagoActual.importe * -1), "Número de Cupón:", CStr(PagoActual.PagoTarjeta.cupon + 1), "N"c, 0D, True, True)
        If _cupon.ShowDialog = DialogResult.OK Then
            If Cls.Factura.lst_Pago.Exists(Function(cupon) cupon.PagoTarjeta.cupon = _cupon.Tag) Then
                MessageBox.Show("El número de cupón indicado ya existe. Intente nuevamente.")
                btnAnularCupon_Click(sender, e)
                Exit Sub
            End If
            ' The reversal starts as a copy of the original payment. Its card detail is cloned
            ' separately before the coupon is changed, so the new coupon is written on the
            ' reversal's own card record.
            Dim pago_anulatorio = PagoActual.Clone()
            pago_anulatorio.PagoTarjeta = PagoActual.PagoTarjeta.Clone()
            pago_anulatorio.importe = PagoActual.importe * -1
            pago_anulatorio.PagoTarjeta.cupon = _cupon.Tag
            ' This link from the reversal's card detail back to the original card detail is what
            ' cmsPagos_Opening checks to hide the reversal option, both for a payment that already
            ' has a reversal and for the reversal itself.
            pago_anulatorio.PagoTarjeta.Pago_Tarjeta = PagoActual.PagoTarjeta
            pago_anulatorio.PagoTarjeta.Lote_ = PagoActual.PagoTarjeta.Lote_
            Cls.Factura.lst_Pago.Add(pago_anulatorio)
            ' Rebinding shows the new row in the payments grid before the lines are recalculated.
            bgsPagos.ResetBindings(False)
            ActualizarLineas(False)
        End If
        PagoActual = Nothing
    End Sub

    Private Sub cmsPagos_Opening(sender As Object, e As CancelEventArgs)
        ' The parameter defaults to NO, so unless it is set otherwise, adding is blocked once one
        ' payment exists. Because And evaluates both sides, the parameter is read on every
        ' opening.
        If Cls.Factura.lst_Pago.Count > 0 And parametro.GetValor("ACEPTA MAS DE UNA FORMA DE PAGO", "NO", "Especifica si al momento de facturar el cliente se reciben mas de una forma de pago") = "NO" Then
            btnAgregarPago.Enabled = False
        Else
            btnAgregarPago.Enabled = True
        End If
        btnVuelto.Enabled = False
        btnAnularCupon.Visible = False
        'si esta operando
        If dgvPago.CurrentRow IsNot Nothing Then
            btnAgregarPago.Visible = False
            btnEliminarPago.Enabled = True
            btnModificarPago.Enabled = True
            ' Change is enabled only when the rounded difference (payments minus invoice total) is
            ' above zero.
            If CalcularDiferencia() > 0 Then
                btnVuelto.Enabled = True
            End If
            ' Reversal is offered only for a card payment that has a coupon and is not itself a
            ' reversal (its linked card detail has coupon 0). No payment in the list may already
            ' reference it as its original.
            btnAnularCupon.Visible = Cls.Pago.PagoTarjeta.cupon <> 0 And Cls.Pago.PagoTarjeta.Pago_Tarjeta.cupon = 0 And Not Cls.Factura.lst_Pago.Exists(Function(x) x.PagoTarjeta.Pago_Tarjeta.cupon = Cls.Pago.PagoTarjeta.cupon)
        Else        'si no esta operando
            btnEliminarPago.Enabled = False
            btnModificarPago.Enabled = False
            btnAgregarPago.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the promotion totals, the invoice total with financing interest and the product
    ''' count. It stores the total in TotalPedido and refreshes the difference label. TotalPromoEsp
    ''' covers only promotion lines tied to neither an order nor a stock product, and
    ''' ControlarPromociones subtracts it from TotalPromo.
    ''' </summary>
    Private Function CalcularTotalFactura() As Decimal
        TotalPromo = Cls.Factura.lst_FacturaLinea.Where(Function(l) l.promocion_linea_id <> Nothing).ToList.Sum(Function(x) x.bonificacion)
        TotalPromoEsp = Cls.Factura.lst_FacturaLinea.Where(Function(l) l.promocion_linea_id <> Nothing And l.orden_id = Nothing And l.producto_stk_id = Nothing).ToList.Sum(Function(x) x.bonificacion)
        lblPromocion.Text = String.Format("Promoción: {0:c}", TotalPromo)

        Total = Cls.Factura.v_TotalFactura
        Total += TotalIntereses
        lblTotalFactura.Text = String.Format("Total: {0:c}", Total)
        TotalPedido = Total
        CalcularDiferencia()
        ' Zero-priced promotion lines of PORCENTAJE type get their discount as a percentage of the
        ' total without the general discount: 10000 at 15 gives 1500. This runs after Total has
        ' already been taken.
        For Each lin In Cls.Factura.lst_FacturaLinea.Where(Function(l) l.promocion_linea_id > 0 And l.precio = 0).ToList
            If lin.Promocion_linea.tipo = "PORCENTAJE" Then
                lin.bonificacion = Cls.Factura.v_TotSinBonifGral * lin.Promocion_linea.descuento / 100
            End If
        Next
        ' Only lines with a stock product count, and their quantities are summed rather than the
        ' lines themselves.
        lblCantProductos.Text = "Productos: " & Cls.Factura.lst_FacturaLinea.Where(Function(l) l.producto_stk_id > 0).Sum(Function(l) l.cantidad)

        ' With installments set, the installment amount is the invoice total without interest,
        ' divided by the number of installments and rounded to cents: 1000 over 3 gives 333.33.
        If nudCuotas.Value > 0 Then
            txtMonto.Text = Round(Cls.Factura.v_TotalFactura / nudCuotas.Value, 2)
            MostrarMontoMoneda()
            CalcularImportePago()
        End If

        Return Total
    End Function

    Private Function CalcularTotalPago() As Decimal
        ' Each matching account payment adds its interest to TotalIntereses. CalcularTotalFactura
        ' then adds it to the invoice total.
        TotalIntereses = 0
        Dim v_total As Decimal
        For Each pago In Cls.Factura.lst_Pago
            v_total += pago.v_total
            ' Type matching uses Contains, so any payment type with CTA CTE in its name qualifies.
            ' A payment's interest is its total minus its peso amount: 1200 against 1000 adds 200.
            ' CalcularTotalFactura runs after each such payment, so Total includes the interest
            ' added so far.
            If pago.Forma_pago.tipo.Contains("CTA CTE") AndAlso pago.PagoCtaCte.interes > 0 Then
                TotalIntereses += pago.v_total - pago.ImportePesos
                CalcularTotalFactura()
            End If
        Next
        lblFinanciacion.Text = String.Format("Financiación: {0:c}", TotalIntereses)
        lblTotalPago.Text = String.Format("Total Pesos: {0:c}", v_total)
        ' TotalPago is the field that CalcularDiferencia compares with TotalPedido, so it must be
        ' set before that call.
        TotalPago = v_total
        CalcularDiferencia()
        Return v_total
    End Function

    ''' <summary>
    ''' Multiplies installments by the installment amount (3 × 333.33 = 999.99). The label reads
    ''' Financiación when the payment type is exactly CTA CTE and Precio Final otherwise. With an
    ''' empty amount the label keeps its previous text and 0 is returned. The amount text is
    ''' converted to a number implicitly.
    ''' </summary>
    Protected Function CalcularPrecioFinal() As Decimal
        Dim PrecioFinal As Decimal
        Dim For_pago As forma_pago = cbxFormaPago.SelectedItem

        If txtMonto.Text <> "" Then
            PrecioFinal = nudCuotas.Value * txtMonto.Text

            If Not For_pago Is Nothing AndAlso For_pago.tipo = "CTA CTE" Then
                lblTotalCuotas.Text = String.Format("Financiación: {0:c}", PrecioFinal)
            Else
                lblTotalCuotas.Text = String.Format("Precio Final: {0:c}", PrecioFinal)
            End If
        End If
        MostrarMontoMoneda()
        Return Math.Round(PrecioFinal, 2)

    End Function
    ''' <summary>
    ''' Both sides are rounded to cents before subtracting, so 1000.004 paid against 999.996 owed
    ''' gives 0 and a green label; any other value turns it red. A positive value means overpayment,
    ''' which cmsPagos_Opening uses to enable change. Unlike the other labels here, this one is
    ''' formatted with es-AR currency whatever the current culture.
    ''' </summary>
    Protected Function CalcularDiferencia() As Decimal
        Diferencia = Round(TotalPago, 2) - Round(TotalPedido, 2)
        lblDiferencia.Text = "Diferencia: " & Diferencia.ToString("C2", New CultureInfo("es-AR"))
        If Round(Diferencia, 2) = 0 Then
            lblDiferencia.ForeColor = Color.LightGreen
        Else
            lblDiferencia.ForeColor = Color.IndianRed
        End If
        Return Round(Diferencia, 2)
    End Function

    ''' <summary>
    ''' Passes the total before the ordinary promotions as the base and those promotions as the
    ''' discount: Total 900, TotalPromo 150 and TotalPromoEsp 50 give 1000 and 100.
    ''' </summary>
    Private Function ControlarPromociones() As Boolean
        Dim cls_prom As New ClsPromocion
        Return cls_prom.ControlarPorcentaje(Total + TotalPromo - TotalPromoEsp, TotalPromo - TotalPromoEsp, "IMPORTE")
    End Function

    ''' <summary>
    ''' Returns True when the type is X or no payment needs completing. Otherwise it opens the
    ''' payment dialog for each incomplete payment in turn, and cancelling any of them returns False
    ''' at once. For card and cheque payments it returns False even after every dialog is confirmed,
    ''' so the check has to run again to pass. Cash and retention corrections fall through to True.
    ''' </summary>
    Private Function ControlarPagos(sender As Object, e As EventArgs) As Boolean

        With Cls.Factura
            If cbxTipo.Text <> "X" Then
                If Cls.Factura.v_isHavePagoTarjeta AndAlso Not Cls.Factura.v_isHaveCompleteDataPagoTarjeta Then

                    For Each Paux In Cls.Factura.lst_Pago.Where(Function(p) p.Forma_pago.nombre.ToLower.Contains("tarjeta") And (p.PagoTarjeta.Lote_ Is Nothing Or p.PagoTarjeta.cupon = 0)).ToList
                        ' The customer passed is the pre-invoice's when it has an id above 0, and
                        ' the invoice's otherwise.
                        Dim _frmPago As Form = ClsPermisos.loadForm(New FrmPago(ClsVariablesSesion.Instancia, Paux, False, 0D, Nothing, False, False, DateTime.MinValue, True, IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente), False, Nothing), False)

                        With CType(_frmPago, FrmPago)
                            ' For a pre-invoice, reconciliation comes from the payment methods:
                            ' any SI wins over NO, and with neither it is left unset.
                            If Cls.Factura.v_isPreFactura Then
                                If Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "SI") Then
                                    .Conciliado = True
                                ElseIf Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "NO") Then
                                    .Conciliado = False
                                Else
                                    .Conciliado = Nothing
                                End If
                            Else
                                .Conciliado = Cls.Factura.conciliado

                            End If

                            ' A VENTA invoice is presented to the payment dialog as FACTURA; other
                            ' types are passed as they are.
                            If Cls.Factura.tipo_factura = "VENTA" Then
                                .ComprobanteFormaPago = "FACTURA"
                            Else
                                .ComprobanteFormaPago = Cls.Factura.tipo_factura
                            End If
                        End With
                        ' Clearing MdiParent is needed because a form that is an MDI child cannot
                        ' be shown with ShowDialog.
                        _frmPago.MdiParent = Nothing
                        If _frmPago.ShowDialog() = DialogResult.OK Then
                            bgsPagos.ResetBindings(False)
                        Else
                            Return False
                        End If
                    Next
                    Return False
                ElseIf Cls.Factura.lst_Pago.Exists(Function(x) (x.Forma_pago.tipo.ToUpper = "CHEQUE TERCERO" OrElse x.Forma_pago.tipo = "E-CHEQ CHEQUE TERCERO") AndAlso Not x.ChequeMovimiento.Cheque.vDatosCargados) Then

                    For Each Paux In Cls.Factura.lst_Pago.Where(Function(p) (p.Forma_pago.tipo.ToUpper = "CHEQUE TERCERO" OrElse p.Forma_pago.tipo = "E-CHEQ CHEQUE TERCERO") And Not p.ChequeMovimiento.Cheque.vDatosCargados).ToList
                        Dim _frmPago As Form = ClsPermisos.loadForm(New FrmPago(ClsVariablesSesion.Instancia, Paux, False, 0D, Nothing, False, False, DateTime.MinValue, True, IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente), False, Nothing), False)
                        With CType(_frmPago, FrmPago)
                            If Cls.Factura.v_isPreFactura Then
                                If Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "SI") Then
                                    .Conciliado = True
                                ElseIf Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "NO") Then
                                    .Conciliado = False
                                Else
                                    .Conciliado = Nothing
                                End If
                            Else
                                .Conciliado = Cls.Factura.conciliado

                            End If

                            If Cls.Factura.tipo_factura = "VENTA" Then
                                .ComprobanteFormaPago = "FACTURA"
                            Else
                                .ComprobanteFormaPago = Cls.Factura.tipo_factura
                            End If
                        End With
                        _frmPago.MdiParent = Nothing
                        If _frmPago.ShowDialog() = DialogResult.OK Then
                            bgsPagos.ResetBindings(False)
                        Else
                            Return False
                        End If
                    Next
                    Return False

                Else
                    'HACER REVERSION DE EFECTIVO EXTRANJERO PARA CAMBIOS QUE GENEREN DIFERENCIA
                    For Each pag In Cls.Factura.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToLower.Contains("efectivo") And Not p.Forma_pago.moneda_id = 1)
                        ' Cash in a currency whose id is not 1 is reopened when its bill
                        ' denominations do not add up to its amount, for example bills of 50 and
                        ' 20 against 100.
                        If pag.v_lst_Billete.Sum(Function(x) x.denominacion) <> pag.importe Then
                            Dim _frmPago As Form = ClsPermisos.loadForm(New FrmPago(ClsVariablesSesion.Instancia, pag, False, 0D, Nothing, False, False, DateTime.MinValue, True, IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente), False, Nothing), False)
                            With CType(_frmPago, FrmPago)
                                If Cls.Factura.v_isPreFactura Then
                                    If Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "SI") Then
                                        .Conciliado = True
                                    ElseIf Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "NO") Then
                                        .Conciliado = False
                                    Else
                                        .Conciliado = Nothing
                                    End If
                                Else
                                    .Conciliado = Cls.Factura.conciliado
                                End If

                                If Cls.Factura.tipo_factura = "VENTA" Then
                                    .ComprobanteFormaPago = "FACTURA"
                                Else
                                    .ComprobanteFormaPago = Cls.Factura.tipo_factura
                                End If
                            End With
                            _frmPago.MdiParent = Nothing
                            If _frmPago.ShowDialog() = DialogResult.OK Then
                                bgsPagos.ResetBindings(False)
                            Else
                                Return False
                            End If
                        End If
                    Next

                    For Each pag In Cls.Factura.lst_Pago.Where(Function(p) p.Forma_pago.tipo.ToLower = "retencion")
                        With pag.PagoRetencion

                            ' A retention counts as incomplete when it lacks a number, a retention
                            ' record or a net amount.
                            If .nro_retencion.Trim.Length = 0 Or .Retencion.id = 0 Or .importe_neto = 0 Then
                                Dim _frmPago As Form = ClsPermisos.loadForm(New FrmPago(ClsVariablesSesion.Instancia, pag, False, 0D, Nothing, False, False, DateTime.MinValue, True, IIf(Cls.Prefactura.Cliente.id > 0, Cls.Prefactura.Cliente, Cls.Factura.Cliente), False, Nothing), False)
                                With CType(_frmPago, FrmPago)
                                    If Cls.Factura.v_isPreFactura Then
                                        If Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "SI") Then
                                            .Conciliado = True
                                        ElseIf Cls.Factura.lst_Pago.Exists(Function(x) x.Forma_pago.operacion_conciliada.ToUpper = "NO") Then
                                            .Conciliado = False
                                        Else
                                            .Conciliado = Nothing
                                        End If
                                    Else
                                        .Conciliado = Cls.Factura.conciliado
                                    End If

                                    If Cls.Factura.tipo_factura = "VENTA" Then
                                        .ComprobanteFormaPago = "FACTURA"
                                    Else
                                        .ComprobanteFormaPago = Cls.Factura.tipo_factura
                                    End If
                                End With
                                _frmPago.MdiParent = Nothing
                                If _frmPago.ShowDialog() = DialogResult.OK Then
                                    bgsPagos.ResetBindings(False)
                                Else
                                    Return False
                                End If
                            End If
                        End With
                    Next

                End If
            End If
            Return True
        End With

    End Function

End Class
