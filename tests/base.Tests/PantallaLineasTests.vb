Imports System.Reflection
Imports modEntities
Imports Xunit

''' <summary>The invoice screen: its ways of opening and the jobs on its lines, as a user drives them.</summary>
Public Class PantallaLineasTests
    Implements IDisposable

    ''' <summary>
    ''' The screen under test, which every helper reads; Abrir closes the one held here before
    ''' replacing it, and Dispose closes whatever is still open.
    ''' </summary>
    Private frm As FrmFacturaCliente

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test opens its session here before it
        ' touches the screen or the data.
        Sesion.Abrir()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pending dialog answers are ended before the forms close. The list is copied first
        ' because closing a form removes it from Application.OpenForms while the loop would still
        ' be walking it.
        Dialogos.Terminar()
        For Each f In Application.OpenForms.Cast(Of Form).ToList
            f.Close() : f.Dispose()
        Next
    End Sub

    Private Function Fac() As factura
        ' The invoice is held in the form's non-public instance field "Cls", reached by
        ' reflection, so renaming that field breaks every test that reads the invoice through this
        ' helper.
        Return CType(GetType(FrmFacturaCliente).GetField("Cls", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), ClsFacturaVta).Factura
    End Function

    Private Sub Abrir(Optional f As FrmFacturaCliente = Nothing, Optional conciliado As Boolean = False)
        ' Only the previous form is closed; customer 2 is loaded even when a ready-made form is
        ' passed in, and then goes unused.
        If frm IsNot Nothing Then frm.Close()
        Dim cli As New cliente
        cli.Llenar(2)
        frm = Pantalla.Abrir(If(f, New FrmFacturaCliente(cli, conciliado)))
    End Sub

    ''' <summary>The code typed and Enter.</summary>
    Private Sub Codigo(texto As String)
        ' Setting Text alone adds nothing: the line is added by the form's KeyPress handler, which
        ' reacts to the Enter raised next.
        frm.txtCodigoProducto.Text = texto
        Pantalla.Tecla(frm.txtCodigoProducto, ChrW(13))
    End Sub

    ''' <summary>"Producto" for the text (or the text typed in the code box and Enter): the rows the search dialog
    ''' lists, as "descripcion precio", which it accepts when there are any.</summary>
    Private Function Buscar(texto As String, Optional enter As Boolean = False) As String()
        Dim filas As String() = Nothing
        ' The handler is registered before the search is triggered, so it is already waiting when
        ' the product dialog appears. Cells 3 and 4 are read as description and price. With no
        ' rows the dialog is cancelled, which leaves the invoice unchanged.
        Dialogos.Al(Of modStock.DlgProductoStkDeposito)(Function(f) True, Sub(f)
                                                                            filas = f.Controls.OfType(Of DataGridView).Single.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(3).Value & " " & r.Cells(4).Value)).ToArray
                                                                            Dialogos.Boton(f, If(filas.Length > 0, "Aceptar", "Cancelar"))
                                                                        End Sub)
        ' In this single-line If, both statements after Else belong to the Else branch, so the
        ' button is clicked only when Enter is not used. filas stays Nothing if no dialog ever
        ' shows.
        If enter Then Codigo(texto) Else frm.txtCodigoProducto.Text = texto : frm.btnBuscarProducto.PerformClick()
        Return filas
    End Function

    ''' <summary>A product without stock (no stock product, its only unit sold), found at its price by its numeric
    ''' code typed in the code box, and added with the quantity typed.</summary>
    Private Function SinStock(precio As Decimal, cant As Integer) As producto
        ' The unit is marked sold and its product is flagged as not a stock product, so the only
        ' way to sell it is by quantity. The quantity dialog is primed before the code is typed,
        ' and the search must list exactly one row at the price with two decimals.
        Dim s = Datos.NuevoProductoStk(precio)
        s.vendido = True
        s.Update(Nothing, Nothing)
        s.Producto.es_producto_stk = False
        s.Producto.Update(Nothing, Nothing)
        Al(Of modFunciones.FrmIngresar)(cant)
        Assert.Equal({s.descripcion & " " & precio.ToString("N2")}, Buscar(s.cod_bar, True))
        Return s.Producto
    End Function

    Private Shared Function OtraUnidad(ps As producto_stk) As producto_stk
        ' The new unit shares the product and price, and its INGRESO movement into deposit 1, five
        ' minutes back, places it in stock there.
        Dim u As New producto_stk With {.producto_id = ps.producto_id, .precio = ps.precio}
        u.Insert(Nothing, Nothing)
        Call New movimiento With {.producto_stk_id = u.id, .deposito_id = 1, .usuario_id = 1, .fechahora = Now.AddMinutes(-5),
                                  .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")}.Insert(Nothing, Nothing)
        Return u
    End Function

    Private Shared Function Promo(producto_id As Integer, tipo As String, descuento As Decimal) As promocion_linea
        ' With producto_id 0, as PromocionesGeneralYPorProducto passes for g, the promotion is
        ' tied to no product. The line's description "PROMO <id>" is the text the grid later shows
        ' for it.
        Dim p As New promocion With {.nombre = "T", .producto_id = producto_id}
        p.Insert(Nothing, Nothing)
        Dim l As New promocion_linea With {.promocion_id = p.id, .tipo = tipo, .descuento = descuento, .descripcion = "PROMO " & p.id}
        l.Insert(Nothing, Nothing)
        Return l
    End Function

    ''' <summary>The next dialog of type T is accepted with this value.</summary>
    Private Shared Sub Al(Of T As Form)(valor As Object)
        Dialogos.Al(Of T)(Function(f) True, Sub(f)
                                                ' The answer is handed over in the dialog's Tag and
                                                ' accepted with OK. Each call primes only one
                                                ' dialog, so it must come right before the action
                                                ' that opens it.
                                                f.Tag = valor
                                                f.DialogResult = DialogResult.OK
                                            End Sub)
    End Sub

    Private Sub Fila(i As Integer)
        ' Selecting the description cell makes row i current. DoEvents lets the selection handlers
        ' run before the context menu is opened, and the menu acts on that current row.
        frm.dgvLineas.CurrentCell = frm.dgvLineas.Rows(i).Cells(frm.descripcion.Index)
        Application.DoEvents()
    End Sub

    ''' <summary>The lines' context menu opened on the current row, and the item clicked.</summary>
    Private Sub Menu(item As ToolStripItem)
        Pantalla.Menu(frm.cmsLinea, item)
    End Sub

    ''' <summary>Each grid row as "descripcion x cantidad = subtotal".</summary>
    Private Function Filas() As String()
        ' The 0.## format drops trailing zeros, so 27.50 reads "27.5" and 100.00 reads "100".
        Return frm.dgvLineas.Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{r.Cells(frm.descripcion.Index).Value} x{CDec(r.Cells(frm.colCantidad.Index).Value):0.##} = {CDec(r.Cells(frm.SubTotal.Index).Value):0.##}").ToArray
    End Function

    Private Sub Total(t As Decimal)
        ' The expected text uses the current culture's currency format, the same one the label is
        ' compared in.
        Assert.Equal(String.Format("Total: {0:c}", t), frm.lblTotalFactura.Text)
    End Sub

    <Fact>
    Public Sub AbreParaClientePrefacturaOrdenNotaYPagos()
        ' A new invoice for customer 2 opens with no lines but with one payment row already in the
        ' grid.
        Abrir()
        Assert.Equal("Factura", frm.lblTitulo.Text)
        Assert.Empty(Filas)
        Assert.Equal(1, frm.dgvPago.Rows.Count)

        Dim ps = Datos.NuevoProductoStk(100D)
        Dim pre As New prefactura With {.entidad_id = 2, .usuario_id = 1, .sucursal_id = 1, .fecha = Now}
        pre.Insert(Nothing, Nothing)
        Call New prefactura_linea With {.prefactura_id = pre.id, .producto_stk_id = ps.id, .producto_id = ps.producto_id, .cantidad = 1, .precio = 100D, .deposito_id = 1, .descripcion = "PRE"}.Insert(Nothing, Nothing)
        pre.Llenar(pre.id)
        ' The unit is sold after the pre-invoice was filled, so opening it reports the unit's id
        ' in a message (answered OK), yet the line is still shown.
        ps.vendido = True
        ps.Update(Nothing, Nothing)
        Dialogos.ResponderMensajes(DialogResult.OK)
        Abrir(New FrmFacturaCliente(pre, False))
        Assert.Contains("IDs: " & ps.id, Dialogos.Mensajes.Single)
        Assert.Equal({"PRE x1 = 100"}, Filas)
        Total(100D)

        Dim ord As New orden With {.nro_orden = "T1", .entidad_id = 2}
        ord.Insert(Nothing, Nothing)
        Call New orden_linea With {.orden_id = ord.id, .descripcion = "RELOJ", .precio = 50D}.Insert(Nothing, Nothing)
        ' A repair order line is shown with the order number and the item's description built into
        ' its text.
        Abrir(New FrmFacturaCliente(ord, False))
        Assert.Equal({"COMPOSTURA NRO: T1 PARA RELOJ x1 = 50"}, Filas)

        Dim fac As New factura With {.tipo_factura = "VENTA", .tipo = "C", .entidad_id = 2, .usuario_id = 1, .sucursal_id = 1, .fecha = Now}
        fac.Insert(Nothing, Nothing)
        Call New factura_linea With {.factura_id = fac.id, .servicio_id = 1, .cantidad = 2, .precio = 30D, .moneda_id = 1, .descripcion = "SERV"}.Insert(Nothing, Nothing)
        Dim nc As New factura
        nc.Llenar(fac.id)
        ' Casting Nothing to Boolean? selects the constructor overload taking a nullable flag;
        ' with no value it opens a credit note, where the line's subtotal turns negative: 2 x 30 =
        ' -60.
        Abrir(New FrmFacturaCliente(nc, CType(Nothing, Boolean?)))
        Assert.Equal("Nota de Credito", frm.lblTitulo.Text)
        Assert.Equal({"SERV x2 = -60"}, Filas)
        Assert.False(frm.txtCodigoProducto.CanFocus)

        fac.Llenar(fac.id)
        ' Opened with only the invoice, it shows the saved invoice as positive and leaves neither
        ' the code box nor the lines grid focusable.
        Abrir(New FrmFacturaCliente(fac))
        Assert.Equal({"SERV x2 = 60"}, Filas)
        Assert.False(frm.txtCodigoProducto.CanFocus Or frm.dgvLineas.CanFocus)
    End Sub

    <Fact>
    Public Sub PrefacturaConCuotaAdeudadaYDosPagosConInteres()
        Dim pre As New prefactura With {.entidad_id = 2, .usuario_id = 1, .sucursal_id = 1, .fecha = Now}
        pre.Insert(Nothing, Nothing)
        ' A line for an instalment the ledger still shows owed, with no product, unit or service.
        Dim cuota As New libro_diario With {.entidad_id = 2, .cuenta_id = 2, .comprobante = "PRE " & pre.id, .cuota = 1, .debe = 70D, .fecha = Today, .moneda_id = 1}
        cuota.Insert(Nothing, Nothing)
        Call New prefactura_linea With {.prefactura_id = pre.id, .orden_id = cuota.id, .cantidad = 1, .precio = 70D, .descripcion = "CUOTA"}.Insert(Nothing, Nothing)
        ' Two current-account payments, of 30 and 40, each in 2 instalments at 10% interest.
        For Each importe In {30D, 40D}
            Dim pp As New prefactura_pago With {.prefactura_id = pre.id, .forma_pago_id = 2, .importe = importe}
            pp.Insert(Nothing, Nothing)
            Call New prepago_ctacte With {.pago_id = pp.id, .cuotas = 2, .interes = 10}.Insert(Nothing, Nothing)
        Next
        ' The pre-invoice is reloaded so that its lines and payments are present when the screen
        ' reads it.
        pre.Llenar(pre.id)
        Abrir(New FrmFacturaCliente(pre, False))
        Assert.Equal({"CUOTA x1 = 70"}, Filas)
        ' Both account payments' 10% count: 3 + 4.
        Assert.Equal(String.Format("Financiación: {0:c}", 7D), frm.lblFinanciacion.Text)
    End Sub

    <Fact>
    Public Sub UnProductoDeDosDepositosVaEnDosFilas()
        ' Deposit 2 is linked to entity 1 only for this test, and the Finally block removes the
        ' link so other tests don't see the extra deposit.
        Dim de As New deposito_entidad With {.entidad_id = 1, .deposito_id = 2}
        de.Insert(Nothing, Nothing)
        Try
            Abrir()
            Dim a = Datos.NuevoProductoStk(100D), a2 = OtraUnidad(a)
            ' This second INGRESO, one minute back, is newer than the unit's five-minute-old entry
            ' into deposit 1, so its latest movement places it in deposit 2.
            Call New movimiento With {.producto_stk_id = a2.id, .deposito_id = 2, .usuario_id = 1, .fechahora = Now.AddMinutes(-1),
                                      .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")}.Insert(Nothing, Nothing)
            Codigo(a.id)
            frm.cbxDeposito.SelectedValue = 2
            ' With deposit 2 chosen, the same product's second unit goes into its own row instead
            ' of joining the first.
            Codigo(a2.id)
            Assert.Equal({"SALON", "RESERVADOS"}, frm.dgvLineas.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(frm.coldeposito.Index).Value)))
        Finally
            de.Delete(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub AgregaQuitaYDescribeLineasCadaUnaEnSuFila()
        Abrir()
        Dim a = Datos.NuevoProductoStk(100D), a2 = OtraUnidad(a), a3 = OtraUnidad(a), b = Datos.NuevoProductoStk(40D)
        ' Typing a's code a second time adds nothing: the three units of one product share a
        ' single row, x3 = 300.
        Codigo(a.id) : Codigo(a2.id) : Codigo(a3.id) : Codigo(a.id)
        Assert.Equal({a.descripcion & " x3 = 300"}, Filas)
        ' The detail dialog answers with a3, so removing from the row takes that unit out, leaving
        ' x2 = 200.
        Fila(0) : Al(Of modStock.DlgProductoStkDetalle)(New List(Of producto_stk) From {a3}) : Menu(frm.btnEliminarLinea)
        Assert.Single(Buscar(b.descripcion))
        Dim serv As New servicio With {.descripcion = "SERV " & b.id, .importe = 25D}
        serv.Insert(Nothing, Nothing)
        Al(Of modVentas.FrmServicios)(serv)
        frm.btnBuscarServicio.PerformClick()
        ' Total 325 = 200 + 40 for b + 25 for the service + 3 x 20 for the product without stock.
        Dim s = SinStock(20D, 3)
        Assert.Equal({a.descripcion & " x2 = 200", b.descripcion & " x1 = 40", serv.descripcion & " x1 = 25", s.descripcion & " x3 = 60"}, Filas)
        Total(325D)

        ' Each edit acts on the line of the row it is made on, also for two rows of one product.
        Fila(0) : Al(Of modFunciones.FrmIngresar)("UNA") : Menu(frm.btnAgregarDesc)
        Fila(1) : Al(Of modFunciones.FrmIngresar)("OTRA") : Menu(frm.btnAgregarDesc)
        Assert.Equal({"UNA x1 = 100", "OTRA x1 = 100"}, Filas.Take(2))
        ' The value entered is the quantity that remains: the x3 row drops to x1. The next three
        ' removals take out OTRA (a single unit, so nothing is asked), then b, then the service,
        ' leaving 100 + 20 = 120.
        Fila(4) : Al(Of modFunciones.FrmIngresar)(1) : Menu(frm.btnEliminarLinea)
        Fila(1) : Menu(frm.btnEliminarLinea)
        Fila(1) : Menu(frm.btnEliminarTodaLinea)
        Fila(1) : Menu(frm.btnEliminarTodaLinea)
        Assert.Equal({"UNA x1 = 100", s.descripcion & " x1 = 20"}, Filas)
        Total(120D)
    End Sub

    <Fact>
    Public Sub ProductoSinStockVaALaOrdenDeEntrega()
        Dim cli = Datos.NuevoCliente()
        ' The sale goes to a new customer, so the delivery-order query at the end finds only this
        ' sale's line.
        frm = Pantalla.Abrir(New FrmFacturaCliente(cli, False))
        Dim s = SinStock(50D, 3)
        Assert.Equal({s.descripcion & " x3 = 150"}, Filas)
        ' The quantity entered is what remains, so x3 becomes x2 = 100.
        Fila(0) : Al(Of modFunciones.FrmIngresar)(2) : Menu(frm.btnEliminarLinea)
        Assert.Equal({s.descripcion & " x2 = 100"}, Filas)
        Dialogos.ResponderMensajes(DialogResult.Yes)
        ' Messages are answered Yes from here on, the payment is set to 100 to cover the total,
        ' and the receipt dialog is primed to close.
        Dialogos.Pagar("100") : frm.btnModificarPago.PerformClick()
        Dialogos.Al(Of modReportes.FrmConsultaReports)(Function(f) True, Sub(f) f.Close())
        frm.btnGuardar.PerformClick()
        ' The sold product without stock is written to a delivery order line for this customer
        ' with the quantity left on the line, 2.
        Assert.Equal(2D, CDec(Sesion.Valor("SELECT l.cantidad FROM orden_entrega o JOIN orden_entrega_linea l ON l.orden_entrega_id = o.id WHERE o.entidad_id = ?p0 AND l.producto_id = ?p1", cli.id, s.id)))
    End Sub

    <Fact>
    Public Sub PromocionesGeneralYPorProducto()
        Abrir()
        Dim a = Datos.NuevoProductoStk(200D)
        Codigo(a.id)
        Dim s = SinStock(50D, 2)
        Promo(a.producto_id, "IMPORTE", 15)
        Promo(s.id, "PORCENTAJE", 10)
        For i = 0 To 1
            Fila(i)
            ' Each pass selects one row and accepts its product promotion in the dialog: 200 - 15
            ' = 185 for a, and 100 less 10% = 90 for s.
            Dialogos.Al(Of modVentas.DlgPromocion)(Function(f) True, Sub(f) Dialogos.Boton(f, "Aceptar"))
            Menu(frm.btnPromoProducto)
        Next
        Dim g = Promo(0, "PORCENTAJE", 10)
        ' The general promotion g applies 10% to the 275 of lines already discounted, giving
        ' -27.5. The total is 275 - 27.5 = 247.5, and Promoción adds up 15 + 10 + 27.5 = 52.5.
        Al(Of modVentas.DlgPromocion)(g)
        frm.btnPromociones.PerformClick()
        Assert.Equal({a.descripcion & " x1 = 185", s.descripcion & " x2 = 90", g.descripcion & " x1 = -27.5"}, Filas)
        Total(247.5D)
        Assert.Equal(String.Format("Promoción: {0:c}", 52.5D), frm.lblPromocion.Text)

        ' With no dialog primed, the product-promotion item on row 0 removes a's promotion,
        ' putting it back to 200. Removing row 2 drops the general promotion line.
        Fila(0) : Menu(frm.btnPromoProducto)
        Fila(2) : Menu(frm.btnEliminarLinea)
        Assert.Equal({a.descripcion & " x1 = 200", s.descripcion & " x2 = 90"}, Filas)
    End Sub

    <Fact>
    Public Sub ModificarPrecioConPermisoYDivision()
        Abrir()
        Dim s = SinStock(100D, 3)
        Fila(0)
        ' The call's result is discarded; it runs before the permission's id is read by name on
        ' the next line.
        modPermisos.EstaAutorizadoPara(Nothing, "MODIFICAR_PRECIO_FACTURA", False, "", "")
        ' The role permission is built here but only inserted later, so the first attempt is
        ' refused with a message.
        Dim rp As New rol_permiso With {.rol_id = 1, .permiso_id = CInt(Sesion.Valor("SELECT id FROM permiso WHERE nombre = 'MODIFICAR_PRECIO_FACTURA'"))}
        Dialogos.ResponderMensajes(DialogResult.OK)
        Menu(frm.btnModificarPrecio)
        Assert.Contains("No está autorizado", Dialogos.Mensajes.Single)

        rp.Insert(Nothing, Nothing)
        Try
            ' The new price is 80 and only 1 of the 3 units takes it, which splits the row into x1
            ' = 80 and x2 = 200, for a total of 280. The permission is deleted in Finally so role
            ' 1 does not keep it.
            Al(Of modFunciones.FrmIngresar)(80D)
            Dialogos.Al(Of Form)(Function(f) f.Text.StartsWith("Cantidad"), Sub(f)
                                                                                 f.Controls.OfType(Of NumericUpDown).Single.Value = 1
                                                                                 f.DialogResult = DialogResult.OK
                                                                             End Sub)
            Menu(frm.btnModificarPrecio)
        Finally
            rp.Delete(Nothing, Nothing)
        End Try
        Assert.Equal({s.descripcion & " x1 = 80", s.descripcion & " x2 = 200"}, Filas)
        Total(280D)
    End Sub

    <Fact>
    Public Sub RedondeoAgrupacionStockComboYFoto()
        Abrir()
        Dim a = Datos.NuevoProductoStk(100D), a2 = OtraUnidad(a), a3 = OtraUnidad(a)
        Call New combo With {.producto_id = a.producto_id}.Insert(Nothing, Nothing)
        Using ms As New IO.MemoryStream
            ' A blank 4x4 PNG is enough for the screen to show a photo for the product.
            Call New Bitmap(4, 4).Save(ms, Imaging.ImageFormat.Png)
            Call New producto_foto With {.producto_id = a.producto_id, .foto = ms.ToArray}.Insert(Nothing, Nothing)
        End Using
        Codigo(a.id) : Codigo(a2.id)
        Fila(0)
        Assert.True(frm.foto.Visible AndAlso frm.foto.Image IsNot Nothing)

        ' The grouping item toggles: the first click opens a dialog listing the row's two units,
        ' and the second click closes it and clears the field.
        Menu(frm.btnVerAgrupacion)
        Assert.Equal(2, frm.DlgVerAgrupacion.Controls.OfType(Of DataGridView).Single.Rows.Count)
        Menu(frm.btnVerAgrupacion)
        Assert.Null(frm.DlgVerAgrupacion)

        ' Current stock: the user swaps the second unit for a third.
        Al(Of modStock.DlgProductoStkDetalle)(New List(Of producto_stk) From {a, a3})
        ' The stock dialog swaps the row's units for a and a3, and the row's id list then reads
        ' "a, a3".
        Menu(frm.btnBuscarStockActual)
        Assert.Equal(a.id & ", " & a3.id, frm.dgvLineas.Rows(0).Cells(frm.colProdStkIds.Index).Value)

        Menu(frm.btnDetalleCombo)
        Assert.Single(Application.OpenForms.OfType(Of modStock.AboutCombo))

        Al(Of modFunciones.FrmIngresar)(0.5D)
        ' The 0.5 rounding brings 200 down to 199.5. Once a rounding line exists, the menu's
        ' Opening disables adding another.
        Menu(frm.btnAgregarRedondeo)
        Total(199.5D)
        Pantalla.Evento(frm.cmsLinea, "Opening", New ComponentModel.CancelEventArgs)
        Assert.False(frm.btnAgregarRedondeo.Enabled)
    End Sub

    <Fact>
    Public Sub DiferenciaYLimiteDeLineasDelPreimpreso()
        Abrir(conciliado:=True)
        ' The limit is read from the parameter table, with "10" as its default.
        Dim limite = CInt(parametro.GetValor("Cantidad_Lineas_Preimpreso_Conciliado", "10", ""))
        For i = 1 To limite + 1
            ' Saving stays enabled and the error label stays hidden while the lines are within the
            ' limit. The extra line flips both.
            Codigo(Datos.NuevoProductoStk(10D).id)
            Assert.Equal(i <= limite, frm.btnGuardar.Enabled)
            Assert.Equal(i > limite, frm.lblError.Visible)
        Next
        Total(10D * (limite + 1))
        ' No payment covers these lines, so the difference is minus the total. With the default
        ' limit of 10 that is 110 and -110, formatted for es-AR.
        Assert.Equal("Diferencia: " & (-10D * (limite + 1)).ToString("C2", New Globalization.CultureInfo("es-AR")), frm.lblDiferencia.Text)
    End Sub

End Class
