' Builds and edits the line items of a customer invoice form: services and stock products are
' picked through dialogs, promotions are attached to one line or added as a line of their own, and
' lines can be removed, given a new quantity or renamed. Most methods share Cls.FacturaLinea as
' the current line. The add paths clear it and fill it in before appending it to
' Cls.Factura.lst_FacturaLinea, while most edit and delete paths first point it at the grid row's
' line through SeleccionarLinea. Cls.lst_Producto_stk carries the chosen stock items from
' btnBuscarProducto_Click into AgregarProductoStkEnLinea, and Cls.lst_PromocionesSeleccionada
' tracks the promotions in use. After a change, ActualizarLineas reapplies interest, redraws
' dgvLineas and recomputes the total.
Imports modEntities
Imports modFunciones
Imports modPermisos
Imports modVentas
Imports modStock
Imports modEstilos
Imports modTesoreria

Partial Public Class FrmFacturaCliente

    ''' <summary>
    ''' Returns True only when the user answers Yes. With no qualifying lines, including an empty
    ''' list, no question is asked and the result is False.
    ''' </summary>
    Private Function PreguntarLineasConEntrega(lineas As List(Of factura_linea)) As Boolean
        Dim res As Boolean = False

        Dim l_inc_entr As List(Of factura_linea) = New List(Of factura_linea)

        ' A line qualifies when it has later delivery and at least one of its delivery-order lines
        ' has an active withdrawal list that exists and is empty; a Nothing list does not qualify.
        For Each lin As factura_linea In lineas
            If lin.vTieneEntregaPosterior Then
                If lin.lst_OrdenEntregaLinea.Exists(Function(x) If(x.lstOrdenEntregaRetiroLineaActivas IsNot Nothing, (x.lstOrdenEntregaRetiroLineaActivas.Count = 0), False)) Then
                    l_inc_entr.Add(lin)
                End If
            End If
        Next

        ' Lines whose delivery orders are all annulled are not asked about; one non-annulled order
        ' among the qualifying lines is enough to show the prompt.
        If l_inc_entr.Exists(Function(x) x.lst_OrdenEntregaLinea.Exists(Function(y) Not y.Orden_entrega.vEstaAnulada)) Then
            ' Button2 makes No the default, so pressing Enter keeps the pending lines out of the
            ' credit note.
            If MessageBox.Show("Hay líneas que tienen una Orden de Entrega pendiente. ¿Desea incluirlas en la Nota de Crédito para devolverlas?" & vbCrLf &
                               "Las líneas de la Orden de Entrega serán anuladas.", "Atención", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                res = True
            End If
        End If

        Return res
    End Function

#Region "Actualizar Lineas y varios"
    ''' <summary>
    ''' Most changes in this file end here. The steps run in a fixed order: account interest, card
    ''' interest, grid refresh, the optional grouping view (raised by calling its click handler with
    ''' Nothing arguments), the total, then LimpiarFactura(False).
    ''' </summary>
    Private Sub ActualizarLineas(mostrarVerAgrupacion As Boolean)
        Cls.AplicarInteresesCtaCte()
        Cls.AplicarInteresesTarjeta()
        Cls.ActualizarGrilla(dgvLineas, True)
        If mostrarVerAgrupacion Then btnVerAgrupacion_Click(Nothing, Nothing)
        CalcularTotalFactura()
        LimpiarFactura(False)
    End Sub

#End Region

#Region "Métodos de Servicios"
    Private Sub btnBuscarServicio_Click(sender As Object, e As EventArgs)
        ' The invoice's conciliado flag is passed to the service picker; on OK the chosen service
        ' comes back in the form's Tag.
        Dim f As Form = loadForm(New FrmServicios(ClsVariablesSesion.Instancia, "", Cls.Factura.conciliado, "", ""), False)
        f.MdiParent = Nothing
        Dim dlgRes = f.ShowDialog()
        If dlgRes = DialogResult.OK Then
            ' The With block below works on the object Cls.FacturaLinea returns after being
            ' cleared, and that same object is the one added to the invoice's lines.
            Cls.FacturaLinea = Nothing
            With Cls.FacturaLinea
                .Factura = Cls.Factura
                .EstadoFila = "N"c
                .Servicio = f.Tag
                .servicio_id = .Servicio.id
                .descripcion = .Servicio.descripcion
                .precio = .Servicio.importe
                ' New service lines start at quantity 1 in currency 1 at the service's own amount;
                ' iva is copied from the service only on conciliado invoices.
                .moneda_id = 1
                .cantidad = 1
                Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)
                If Cls.Factura.conciliado Then
                    .iva = .Servicio.iva
                End If
            End With
            ActualizarLineas(False)
        End If
    End Sub

    Private Sub txtServicio_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Enter (character 13) starts the same search as the button.
        If e.KeyChar = Chr(13) Then
            btnBuscarServicio_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Returns the first open form whose Name matches, or Nothing when none does.
    ''' </summary>
    Private Function CheckForm(nombreForm As String) As Form
        Dim res As Form = Nothing
        For Each f As Form In Application.OpenForms
            If f.Name = nombreForm Then
                res = f
                Exit For
            End If
        Next
        Return res
    End Function
#End Region

#Region "Métodos de Productos"
    Private Sub btnBuscarProducto_Click(sender As Object, e As EventArgs)
        erpError.SetError(btnBuscarProducto, Nothing)
        Dim ClsP As New ClsProductoStkExt
        Dim Id As Integer
        ' This is a bitwise And of an Integer and a Boolean. For a 4-character numeric text it is
        ' 4 And -1 = 4, non-zero, so the branch runs; for non-numeric text it is 4 And 0 = 0.
        If txtCodigoProducto.TextLength And IsNumeric(txtCodigoProducto.Text) Then
            Integer.TryParse(txtCodigoProducto.Text, Id)
            ' Fast path for a typed stock id: a found, new id is added directly and a duplicate is
            ' rejected with an error. An id that is not found, zero, or not a whole number (such
            ' as "1.5") falls through to the search dialog.
            If Id > 0 Then
                ClsP.BuscarProductoStk(Id, New List(Of producto_stk), cbxDeposito.SelectedItem, False, Nothing)
                If ClsP.Producto_Stk.id > 0 Then
                    If Cls.Factura.lst_FacturaLinea.Exists(Function(x) x.producto_stk_id = ClsP.Producto_Stk.id) Then
                        erpError.SetError(btnBuscarProducto, "El ID ya fue agregado a la factura.")
                        Exit Sub
                    Else
                        ' The picked list is replaced by just this item before
                        ' AgregarProductoStkEnLinea reads it.
                        Cls.lst_Producto_stk = Nothing
                        Cls.lst_Producto_stk.Add(ClsP.Producto_Stk)
                        AgregarProductoStkEnLinea()
                        Exit Sub
                    End If
                End If
            End If
        End If

        Integer.TryParse(txtCodigoProducto.Text, Id)

        ' t is True only for a positive whole number; it reaches the dialog in that argument
        ' position only when ClienteMayorista is False.
        Dim t As Boolean = IsNumeric(txtCodigoProducto.Text) AndAlso Id > 0

        Dim FProd As Form
        If ClienteMayorista Then
            FProd = loadMForm(New DlgProductoStkDeposito(ClsP.ProductosStk_Buscados, True, txtCodigoProducto.Text, True, Cls.Factura.lst_Productos_stk, cbxDeposito.SelectedItem, False, True, False, True, False, 1, Nothing, False, False, Nothing, 0, False, False, Nothing, True, Nothing))
        Else
            FProd = loadMForm(New DlgProductoStkDeposito(ClsP.ProductosStk_Buscados, True, txtCodigoProducto.Text, True, Cls.Factura.lst_Productos_stk, cbxDeposito.SelectedItem, False, True, False, True, False, 1, Nothing, t, False, Nothing, 0, False, False, Nothing, True, Nothing))
        End If
        FProd.MdiParent = Nothing
        If FProd.ShowDialog = DialogResult.OK Then
            Cls.lst_Producto_stk = FProd.Tag

            Dim l_Prod_ya_ingresado As New List(Of producto_stk)
            ' ToList takes a snapshot first, so removing items from Cls.lst_Producto_stk inside
            ' the loop does not alter the sequence being enumerated. Items with id 0 are never
            ' treated as duplicates.
            For Each ps In (From s In Cls.lst_Producto_stk Where s.id > 0 AndAlso Cls.Factura.lst_FacturaLinea.Exists(Function(x) x.producto_stk_id = s.id)).ToList
                l_Prod_ya_ingresado.Add(ps)
                Cls.lst_Producto_stk.Remove(ps)
            Next

            If l_Prod_ya_ingresado.Count > 0 Then
                ' All duplicates are reported in one message, e.g. ids 12 and 15 give "El ID 12,
                ' 15 ya fue agregado a la factura.", while the remaining items are still added.
                erpError.SetError(btnBuscarProducto, String.Format("El ID {0} ya fue agregado a la factura.", String.Join(", ", l_Prod_ya_ingresado.Select(Function(x) x.id))))
            End If


            If Cls.lst_Producto_stk.Count > 0 Then
                AgregarProductoStkEnLinea()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds one new line per item in Cls.lst_Producto_stk, then refreshes with the grouping view
    ''' shown.
    ''' </summary>
    Private Sub AgregarProductoStkEnLinea()
        If Cls.lst_Producto_stk.Count > 0 Then
            For Each s In Cls.lst_Producto_stk
                Cls.FacturaLinea = Nothing
                With Cls.FacturaLinea
                    .Factura = Cls.Factura
                    .EstadoFila = "N"c
                    .descripcion = s.descripcion

                    ' Type "X" invoices price the product against the Prefactura's client instead
                    ' of the invoice's client.
                    If Not Cls.Factura.tipo.Equals("X") Then
                        .precio = s.Producto.ObtenerPrecioVtaCliente(s.Producto.lstProductoCalculo, Cls.Factura.Cliente)

                    Else
                        .precio = s.Producto.ObtenerPrecioVtaCliente(s.Producto.lstProductoCalculo, Cls.Prefactura.Cliente)
                    End If
                    .cod_bar = s.v_CodigoBarra
                    .moneda_id = 1
                    .iva = s.Producto.ObtenerIVA(s.Producto.lstProductoCalculo, True, 0, DateTime.MinValue, 0, 0)

                    .cantidad = 1
                    .Producto = s.Producto
                    .producto_id = s.producto_id
                    ' Only items with stock on hand are linked to their stock record and to the
                    ' deposit selected in cbxDeposito; the others become product-only lines with a
                    ' quantity the user types.
                    If s.cantidad > 0 Then
                        .Producto_stk = s
                        .producto_stk_id = s.id
                        .v_deposito_id = cbxDeposito.SelectedValue
                        .deposito_id = cbxDeposito.SelectedValue
                    Else
                        Dim FCant As New FrmIngresar("Ingrese la cantidad de productos sin stock", "Cantidad", 1, "I"c, 0, True, True)
                        ClsEstilo.AplicarEstilo(FCant, ClsVariablesSesion.Instancia)
                        ' Cancelling or entering 0 leaves the method at once: this line is not
                        ' added, the remaining items are skipped and ActualizarLineas is not
                        ' called, while lines added for earlier items stay in the list.
                        If FCant.ShowDialog = DialogResult.OK AndAlso CInt(FCant.Tag) <> 0 Then
                            .cantidad = CInt(FCant.Tag)
                        Else
                            Exit Sub
                        End If
                    End If
                    .vTipoIvaAdic = s.Producto.vTipoIvaAdic

                    If Cls.Factura.conciliado Then
                        .iva = s.Producto.ObtenerIVA(s.Producto.lstProductoCalculo, True, 0, DateTime.MinValue, 0, 0)
                    End If
                    Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)

                End With
            Next
            ActualizarLineas(True)
        End If
    End Sub
#End Region

#Region "Modificaciones"
    Private Sub MostrarMontoMoneda()
        Dim fp As forma_pago = cbxFormaPago.SelectedItem

        ' Only a payment method whose currency id is not 1 shows the converted amount, rounded to
        ' 2 decimals, next to its currency symbol; CDec requires txtMonto to hold a number.
        If fp IsNot Nothing AndAlso fp.moneda_id <> 1 Then
            txtMontoMoneda.Text = Math.Round(fp.Moneda.CotizarDePeso(CDec(txtMonto.Text)), 2)
            txtMontoMoneda.Visible = True
            lblImporteMoneda.Visible = True
            lblImporteMoneda.Text = fp.Moneda.simbolo
        Else
            txtMontoMoneda.Visible = False
            lblImporteMoneda.Visible = False
        End If
    End Sub

    Private Sub txtCodigoProducto_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' True is -1 when And-ed with the Integer TextLength, so the first test is non-zero
        ' exactly when Enter is pressed with text present.
        If e.KeyChar = Chr(13) And txtCodigoProducto.TextLength Then
            btnBuscarProducto_Click(sender, e)
        ElseIf e.KeyChar = Chr(13) Then
            ' Enter on an empty code moves on to payment: the amount is the total split by
            ' nudCuotas and rounded to 2 decimals, e.g. 1000 over 3 gives 333.33.
            txtMonto.Text = Math.Round(Total / nudCuotas.Value, 2)
            MostrarMontoMoneda()
            CalcularPrecioFinal()
            cbxFormaPago.Focus()
        End If
    End Sub
#End Region

#Region "Métodos de Promociones"
    Private Sub btnPromociones_Click(sender As Object, e As EventArgs)
        BuscarPromo(False)
    End Sub

    Private Sub btnPromoProducto_Click(sender As Object, e As EventArgs)
        ' Acts as a toggle: a row that already has a promotion loses it, otherwise a product
        ' promotion is searched for that row.
        If dgvLineas.CurrentRow.DataBoundItem.promocion_linea_id > 0 Then
            QuitarPromo()
        Else
            BuscarPromo(True)
        End If
    End Sub

    ''' <summary>
    ''' Acts on Cls.FacturaLinea as it stands, so that must already be the current row's line. It
    ''' drops the promotion from the selected list and clears the line's discount and link.
    ''' </summary>
    Private Sub QuitarPromo()
        With Cls.FacturaLinea
            Cls.lst_PromocionesSeleccionada.Remove(.Promocion_linea)
            .bonificacion = 0
            .promocion_linea_id = 0
            .Promocion_linea = Nothing
        End With

        ActualizarLineas(False)
    End Sub

    Private Sub BuscarPromo(prod As Boolean)
        Dim f As Form
        If prod Then
            ' A product promotion is looked up by the row's product and price; otherwise by the
            ' client (from the Prefactura when cbxTipo shows "X") and the amount Total +
            ' TotalPromo.
            f = loadForm(New DlgPromocion(CInt(dgvLineas.CurrentRow.DataBoundItem.producto_id), CDec(dgvLineas.CurrentRow.DataBoundItem.precio)), False)
        ElseIf cbxTipo.Text <> "X" Then
            f = loadForm(New DlgPromocion(Cls.Factura.Cliente, Total + TotalPromo), False)
        Else
            f = loadForm(New DlgPromocion(Cls.Prefactura.Cliente, Total + TotalPromo), False)
        End If

        f.MdiParent = Nothing
        If f.ShowDialog = DialogResult.OK Then
            Cls.PromocionLinea = f.Tag
            Cls.lst_PromocionesSeleccionada.Add(Cls.PromocionLinea)
            ' Cleared for an invoice-wide promotion, which gets its own new line; for a product
            ' promotion it is replaced by the row's first line just below.
            Cls.FacturaLinea = Nothing
            If prod Then
                ' For a product promotion, the line is the first line of the current grid row.
                Cls.FacturaLinea = CType(dgvLineas.CurrentRow.DataBoundItem.lstFacturaLinea, List(Of factura_linea)).First
            End If
            With Cls.FacturaLinea
                .Factura = Cls.Factura
                .promocion_linea_id = Cls.PromocionLinea.id
                .Promocion_linea = Cls.PromocionLinea
                If prod Then
                    If Cls.PromocionLinea.tipo = "PORCENTAJE" Then
                        ' Percentage discount on the whole line, rounded to 2 decimals, e.g. price
                        ' 250, quantity 3, descuento 10 gives 75.00. Math.Round rounds halves to
                        ' even by default, so 0.125 becomes 0.12. Any tipo other than PORCENTAJE
                        ' or IMPORTE leaves bonificacion unchanged.
                        .bonificacion = Math.Round((.precio * .cantidad * Cls.PromocionLinea.descuento) / 100, 2)
                    ElseIf Cls.PromocionLinea.tipo = "IMPORTE" Then
                        .bonificacion = Cls.PromocionLinea.descuento
                    End If
                Else
                    .EstadoFila = "N"c
                    .moneda_id = 1
                    .cantidad = 1
                    .descripcion = Cls.PromocionLinea.descripcion
                    If Cls.PromocionLinea.tipo = "PORCENTAJE" Then
                        ' The percentage applies to v_TotSinBonifGral, e.g. 1234.56 at 5 gives
                        ' 61.728, rounded to 61.73.
                        .bonificacion = Math.Round((Cls.Factura.v_TotSinBonifGral * Cls.PromocionLinea.descuento) / 100, 2)
                    ElseIf Cls.PromocionLinea.tipo = "IMPORTE" Then
                        .bonificacion = Cls.PromocionLinea.descuento
                    End If
                    Cls.Factura.lst_FacturaLinea.Add(Cls.FacturaLinea)
                End If
            End With

            ActualizarLineas(False)
        Else
            ' On cancel no line changes and the promotion held in Cls.PromocionLinea is cleared.
            Cls.PromocionLinea = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The ids are checked in a fixed order: producto_id, producto_stk_id, orden_id, servicio_id,
    ''' promocion_linea_id. The first positive id decides the search, and Find returns the first
    ''' matching line among the current grid row's own lines (lstFacturaLinea). If none is positive,
    ''' Cls.FacturaLinea keeps its previous value.
    ''' </summary>
    Private Sub SeleccionarLinea()
        With dgvLineas.CurrentRow.DataBoundItem
            Dim Lineas As List(Of factura_linea) = .lstFacturaLinea
            If .producto_id > 0 Then
                Cls.FacturaLinea = Lineas.Find(Function(x) x.producto_id = .producto_id)
            ElseIf .producto_stk_id > 0 Then
                Cls.FacturaLinea = Lineas.Find(Function(x) x.producto_stk_id = .producto_stk_id)
            ElseIf .orden_id > 0 Then
                Cls.FacturaLinea = Lineas.Find(Function(x) x.orden_id = .orden_id)
            ElseIf .servicio_id > 0 Then
                Cls.FacturaLinea = Lineas.Find(Function(x) x.servicio_id = .servicio_id)
            ElseIf .promocion_linea_id > 0 Then
                Cls.FacturaLinea = Lineas.Find(Function(x) x.promocion_linea_id = .promocion_linea_id)
                ' Selecting a promotion line also takes its promotion out of
                ' lst_PromocionesSeleccionada, whichever caller did the selecting.
                Cls.lst_PromocionesSeleccionada.Remove(Cls.FacturaLinea.Promocion_linea)
            End If
        End With
    End Sub

    Private Sub btnEliminarLinea_Click(sender As Object, e As EventArgs)
        If dgvLineas.SelectedRows.Count = 1 Then
            SeleccionarLinea()
            If Cls.FacturaLinea.producto_stk_id > 0 Then
                Dim l As List(Of producto_stk) = dgvLineas.CurrentRow.DataBoundItem.lstProductoStk
                ' When a row groups several stock items, the user picks which ones to remove, and
                ' cancelling gives an empty list, so nothing is removed. A single item is removed
                ' without asking.
                If l.Count > 1 Then
                    Dim f = loadForm(New DlgProductoStkDetalle(l, False), True)
                    f.MdiParent = Nothing
                    If f.ShowDialog = DialogResult.OK Then
                        l = f.Tag
                    Else
                        l = New List(Of producto_stk)
                    End If
                End If


                For Each ps In l
                    Cls.Factura.lst_FacturaLinea.RemoveAll(Function(x) x.producto_stk_id = ps.id)
                Next
            ElseIf Cls.FacturaLinea.producto_id > 0 Then
                ' Product lines without a stock record are not removed here; their quantity is
                ' edited instead, starting from the current quantity or 1. Convert.ToInt32 rounds
                ' to the nearest whole number, halves to even.
                Dim C As Integer = 1
                If Cls.FacturaLinea.cantidad > 0 Then
                    C = Convert.ToInt32(Cls.FacturaLinea.cantidad)
                End If

                Dim F As New FrmIngresar("Indique la cantidad para la línea.", "Cantidad", C, "I"c, 0, True, True)
                ClsEstilo.AplicarEstilo(F, ClsVariablesSesion.Instancia)

                If F.ShowDialog = DialogResult.OK Then
                    ' Bonus and financed extra are rescaled to the new quantity. The per-unit
                    ' financed amount uses the old cantidad, so cantidad must be set last, e.g.
                    ' financed 300 over quantity 3 with a new quantity of 2 gives 200.
                    Cls.FacturaLinea.bonificacion = Cls.FacturaLinea.vBonificacionUnitaria * F.Tag

                    Dim i As Decimal = (Cls.FacturaLinea.vAdicImporteFinanciado / Cls.FacturaLinea.cantidad) * F.Tag
                    Cls.FacturaLinea.setAdicional(factura_linea.vNombreAdicImporteFinanciado, i)
                    Cls.FacturaLinea.cantidad = F.Tag
                End If
            Else
                ' Lines of any other kind, such as order, service or promotion lines, are removed
                ' outright.
                Cls.Factura.lst_FacturaLinea.Remove(Cls.FacturaLinea)
            End If

            ' For a refinancing service, the journal entry tied to this line's id is also dropped
            ' from ClsCob.lst_LibroDiarioBlack.
            If Cls.FacturaLinea.servicio_id > 0 And Cls.FacturaLinea.Servicio.tipo = "REFINANCIACION" Then
                Dim libro_diario As libro_diario = ClsCob.lst_LibroDiarioBlack.Find(Function(x) x.factura_linea_id = Cls.FacturaLinea.id)
                If libro_diario IsNot Nothing Then ClsCob.lst_LibroDiarioBlack.Remove(libro_diario)
            End If

            ActualizarLineas(True)
        End If
    End Sub

    Private Sub EliminarTodaLaLineaToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' With no selected rows nothing is removed, but the lines are still refreshed.
        If dgvLineas.SelectedRows.Count = 1 Then
            EliminarLinea(dgvLineas.CurrentRow)
        ElseIf dgvLineas.SelectedRows.Count > 1 Then
            For Each Fila In dgvLineas.SelectedRows
                EliminarLinea(Fila)
            Next
        End If
        ActualizarLineas(True)
    End Sub

    Private Sub EliminarLinea(Fila As DataGridViewRow)
        ' Making the row current is what lets SeleccionarLinea, which reads CurrentRow, pick this
        ' row's line.
        dgvLineas.CurrentCell = dgvLineas.Rows(Fila.Index).Cells(0)
        dgvLineas.Rows(Fila.Index).Selected = True
        SeleccionarLinea()

        ' This removes the row's own lines and every line whose stock item has the same product.
        Cls.Factura.lst_FacturaLinea.RemoveAll(Function(x) Fila.DataBoundItem.lstFacturaLinea.Contains(x) OrElse x.producto_stk_id > 0 AndAlso x.Producto_stk.producto_id = Cls.FacturaLinea.Producto_stk.producto_id)

        If Cls.FacturaLinea.servicio_id > 0 And Cls.FacturaLinea.Servicio.tipo = "REFINANCIACION" Then
            Dim libro_diario As libro_diario = ClsCob.lst_LibroDiarioBlack.Find(Function(x) x.factura_linea_id = Cls.FacturaLinea.id)
            If libro_diario IsNot Nothing Then ClsCob.lst_LibroDiarioBlack.Remove(libro_diario)
        End If
    End Sub

    Private Sub btnAgregarDesc_Click(sender As Object, e As EventArgs)
        If dgvLineas.SelectedRows.Count = 1 Then
            SeleccionarLinea()
            ' Opens a text prompt ("S") prefilled with the current description; the line and the
            ' grid change only on OK.
            Dim f As Form = loadForm(New FrmIngresar("Ingrese la nueva descripción:", "Descripción", Cls.FacturaLinea.descripcion, "S"c, 0, True, True), True)
            If f.ShowDialog = DialogResult.OK Then
                Cls.FacturaLinea.descripcion = f.Tag
                ActualizarLineas(False)
            End If
        End If
    End Sub
#End Region

End Class
