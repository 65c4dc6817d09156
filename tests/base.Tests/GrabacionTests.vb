Imports modEntities
Imports modFunciones
Imports Xunit

''' <summary>Saves from a pre-invoice and from a repair order on the screen, and what a save sets up reaching the
''' database: the communication line, advances, refinancing.</summary>
Public Class GrabacionTests
    Implements IDisposable

    Public Sub New()
        ' Each test starts on an open session, and every question is answered Yes.
        Sesion.Abrir()
        Dialogos.ResponderMensajes(DialogResult.Yes)
        Dialogos.Al(Of modReportes.FrmConsultaReports)(Function(f) True, Sub(f) f.Close(), True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Rolls back any transaction a refused save left open; getTrn?. does nothing when there is
        ' none.
        ClsVariablesSesion.Instancia.getTrn?.Rollback()
        ' Copied with ToList first, because disposing a form removes it from OpenForms while the
        ' loop runs.
        Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Dispose())
        Dialogos.Terminar()
    End Sub

    ''' <summary>A new invoice of cli on the screen with a product line of 1000, typed and entered.</summary>
    Private Shared Function Pantalla1000(cli As cliente) As FrmFacturaCliente
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(cli, False))
        ' A new stock unit of 1000 is typed as the product code, and Enter (ChrW(13)) adds it as a
        ' line.
        frm.txtCodigoProducto.Text = Datos.NuevoProductoStk(1000).id
        Pantalla.Tecla(frm.txtCodigoProducto, ChrW(13))
        Return frm
    End Function

    ''' <summary>A repair order of cli with a line of this price on a communication line of com, its own.</summary>
    Private Shared Function Orden(cli As cliente, precio As Decimal, ByRef com As comunicacion) As orden
        ' com is ByRef so the caller gets the communication back and can compare its id with the
        ' one the saved invoice points to.
        com = New comunicacion With {.entidad_id = cli.id}
        com.Insert(Nothing, Nothing)
        Dim cl As New comunicacion_linea With {.comunicacion_id = com.id}
        cl.Insert(Nothing, Nothing)
        ' The order number embeds the customer id, so it is distinct across the tests' fresh
        ' customers.
        Dim ord As New orden With {.nro_orden = "OR-" & cli.id, .entidad_id = cli.id}
        ord.Insert(Nothing, Nothing)
        Call (New orden_linea With {.orden_id = ord.id, .comunicacion_linea_id = cl.id, .descripcion = "PANTALLA", .precio = precio}).Insert(Nothing, Nothing)
        Return ord
    End Function

    ''' <summary>
    ''' Only the customer and lines are set; Guardar fills in the header and the payment.
    ''' </summary>
    Private Shared Function Venta(cli As cliente, ParamArray lineas() As factura_linea) As ClsFacturaVta
        Dim cls As New ClsFacturaVta
        cls.Factura.Cliente = cli
        cls.Factura.lst_FacturaLinea.AddRange(lineas)
        Return cls
    End Function

    ''' <summary>Saves the sale as the screen does (type X, next number of point of sale 1), paid with pago.</summary>
    Private Shared Function Guardar(cls As ClsFacturaVta, pago As pago, Optional nro As String = "") As factura
        With cls.Factura
            .tipo_factura = "VENTA" : .tipo = "X" : .fecha = Date.Today : .pto_vta_id = 1 : .sucursal_id = 1 : .usuario_id = 1
            ' A given nro wins; otherwise the next X number of point of sale 1 is used, taking the
            ' invoice's conciliado flag into account.
            .nro_factura = If(nro <> "", nro, "0001-" & CerosAIzq(.ReturnLastNro(1, "X", .conciliado, 1), 8))
            .lst_Pago.Add(pago)
        End With
        cls.IniciarTrn()
        cls.PersistirFacturaVenta()
        cls.gettrn.Commit()
        Return cls.Factura
    End Function

    Private Shared Function Linea(precio As Decimal, Optional servicio_id As Integer = 1) As factura_linea
        Return New factura_linea With {.servicio_id = servicio_id, .cantidad = 1, .precio = precio, .descripcion = "SERVICIO"}
    End Function

    <Fact>
    Public Sub PrefacturaConTareaSeFacturaYLaCierra()
        ' Makes sure an INICIADA state exists. The cached state list is set to Nothing after the
        ' insert so it is not kept as it was before the new row.
        If Sesion.Cuenta("comunicacion_estado WHERE nombre = 'INICIADA'") = 0 Then
            Call (New comunicacion_estado With {.nombre = "INICIADA"}).Insert(Nothing, Nothing)
            ClsEnumerados.Instancia.lst_ComunicacionEstado = Nothing
        End If
        Dim cli = Datos.NuevoCliente(), ps = Datos.NuevoProductoStk(300)
        Dim pre = Venta(cli, New factura_linea With {.producto_stk_id = ps.id, .producto_id = ps.producto_id, .cantidad = 1, .precio = 300, .v_deposito_id = 1})
        pre.Factura.lst_Pago.Add(New pago With {.forma_pago_id = 1, .importe = 300})
        pre.Prefactura = New prefactura With {.Cliente = cli, .nro_prefactura = "1", .fecha = Date.Today, .usuario_id = 1, .sucursal_id = 1, .tipo_factura = "VENTA"}
        pre.IniciarTrn()
        ' The pre-invoice and its communication (a line and a task) are created in the same
        ' transaction and committed together.
        pre.PersistirPrefactura(False)
        pre.crearComunicionPreFactura()
        pre.gettrn.Commit()
        Dim tarea = dbTABLAS.Listar(Of tarea)("comunicacion_linea_id = ?p0", pre.Prefactura.comunicacion_linea_id).Single

        Dim p As New prefactura
        ' The pre-invoice is reloaded from the database and saved from the invoice screen as a
        ' user would.
        p.FillByprefactura(pre.Prefactura.id, Nothing)
        Pantalla.Abrir(New FrmFacturaCliente(p, False)).btnGuardar.PerformClick()
        p.Llenar(p.id)
        ' Invoicing marks the pre-invoice baja, moves its unit in deposito_id 2 under the new
        ' invoice, puts the invoice on the pre-invoice's communication line, and finishes the
        ' task.
        Assert.True(p.baja)
        Assert.Equal(1, Sesion.Cuenta("movimiento WHERE factura_id = ?p0 AND producto_stk_id = ?p1 AND deposito_id = 2", p.factura_id, ps.id))
        Assert.Equal(p.comunicacion_linea_id, CInt(Sesion.Valor("SELECT comunicacion_linea_id FROM factura WHERE id = ?p0", p.factura_id)))
        tarea.Llenar(tarea.id)
        Assert.Equal("FINALIZADA", tarea.estado)
    End Sub

    <Fact>
    Public Sub OrdenDeReparacionSeFacturaConSuLineaDeComunicacion()
        Dim cli = Datos.NuevoCliente()
        Dim com As comunicacion = Nothing
        Dim ord = Orden(cli, 800, com)
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(ord, False))
        ' The payment is set to the order's 800 through the payment dialog before saving.
        Dialogos.Pagar("800") : frm.btnModificarPago.PerformClick()
        frm.btnGuardar.PerformClick()
        ord.Llenar(ord.id)
        Assert.True(ord.facturada)
        Dim fac = dbTABLAS.Listar(Of factura)("entidad_id = ?p0", cli.id).Single
        ' The invoice line keeps the order's id. The invoice's communication line carries the
        ' order number as observations and belongs to the order's communication.
        Assert.Equal(ord.id, CInt(Sesion.Valor("SELECT orden_id FROM factura_linea WHERE factura_id = ?p0 AND precio = 800", fac.id)))
        Assert.Equal(ord.nro_orden & "|" & com.id, Sesion.Valor("SELECT CONCAT(observaciones, '|', comunicacion_id) FROM comunicacion_linea WHERE id = ?p0", fac.comunicacion_linea_id))
    End Sub

    <Fact>
    Public Sub GuardarRechazadoPorUnaUnidadVendidaSeReintentaConSuLineaDeComunicacion()
        ' The same refusal and retry is run for an invoice from a repair order and for a plain
        ' one.
        For Each deOrden In {False, True}
            Dim cli = Datos.NuevoCliente()
            Dim frm = If(deOrden, Pantalla.Abrir(New FrmFacturaCliente(Orden(cli, 1000, Nothing), False)), Pantalla1000(cli))
            ' A unit sold meanwhile refuses the save; its line removed, the save is retried.
            Dim vendida = Datos.NuevoProductoStk(500)
            frm.txtCodigoProducto.Text = vendida.id
            Pantalla.Tecla(frm.txtCodigoProducto, ChrW(13))
            ' 1500 covers both lines: 1000 plus the 500 unit.
            Dialogos.Pagar("1500") : frm.btnModificarPago.PerformClick()
            ' Marking the unit sold after it was added makes the first save fail on stock.
            Sesion.Valor("UPDATE producto_stk SET vendido = 1 WHERE id = ?p0", vendida.id)
            ' Counted before the refused save. The check after the retry expects exactly one more
            ' line, so the refused attempt leaves no extra communication line behind.
            Dim lineas = Sesion.Cuenta("comunicacion_linea")
            frm.btnGuardar.PerformClick()
            Assert.Contains(Dialogos.Mensajes, Function(m) m.Contains("No se encuentra stock"))
            ' Row 1 is the second line added, the sold unit; it is removed through the line's
            ' context menu.
            frm.dgvLineas.CurrentCell = frm.dgvLineas.Rows(1).Cells(frm.descripcion.Index)
            Pantalla.Menu(frm.cmsLinea, frm.btnEliminarTodaLinea)
            ' With the 500 line gone, the payment goes back to 1000 before retrying.
            Dialogos.Pagar("1000") : frm.btnModificarPago.PerformClick()
            frm.btnGuardar.PerformClick()
            Assert.Equal(lineas + 1, Sesion.Cuenta("comunicacion_linea"))
            ' The customer ends with one invoice, linked through its communication line to a
            ' communication.
            Assert.Equal(1, Sesion.Cuenta("factura f JOIN comunicacion_linea l ON l.id = f.comunicacion_linea_id JOIN comunicacion c ON c.id = l.comunicacion_id WHERE f.entidad_id = ?p0", cli.id))
        Next
    End Sub

    <Fact>
    Public Sub GuardarRechazadoSeReintentaConSuLoteDeTarjetaYSuLoteFiscal()
        Dim cli = Datos.NuevoCliente()
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(cli, True))
        frm.cbxTipo.SelectedItem = "T"
        Dim unidad = Datos.NuevoProductoStk(1000)
        frm.txtCodigoProducto.Text = unidad.id
        Pantalla.Tecla(frm.txtCodigoProducto, ChrW(13))
        ' The default payment is removed so the card payment entered next is the only one.
        frm.btnEliminarPago.PerformClick()
        ' The payment dialog is filled with card 1, lot 5 and coupon 77, and typing "t" in the
        ' payment-method box brings it up.
        Dialogos.Pagar(Nothing, Sub(f)
                                    Dialogos.Campo(f, "cbxTarjeta").SelectedValue = 1
                                    Dialogos.Campo(f, "txtLote").Text = "5"
                                    Dialogos.Campo(f, "txtCupon").Text = "77"
                                End Sub)
        Pantalla.Tecla(frm.cbxFormaPago, "t"c)
        ' The unit sold meanwhile refuses the save; back in stock, the same save is retried.
        Sesion.Valor("UPDATE producto_stk SET vendido = 1 WHERE id = ?p0", unidad.id)
        ' Counted before the refused save. After the retry there must be exactly one more fiscal
        ' lot, and the card payment must still reach lot 5.
        Dim lotes = Sesion.Cuenta("fiscal_lote")
        frm.btnGuardar.PerformClick()
        Assert.Contains(Dialogos.Mensajes, Function(m) m.Contains("No se encuentra stock"))
        Sesion.Valor("UPDATE producto_stk SET vendido = 0 WHERE id = ?p0", unidad.id)
        frm.btnGuardar.PerformClick()
        Assert.Equal(5, CInt(Sesion.Valor("SELECT l.nro_lote FROM factura f JOIN pago p ON p.factura_id = f.id JOIN pago_tarjeta t ON t.pago_id = p.id JOIN lote l ON l.id = t.lote_id WHERE f.entidad_id = ?p0", cli.id)))
        Assert.Equal(lotes + 1, Sesion.Cuenta("fiscal_lote"))
    End Sub

    <Fact>
    Public Sub AnticipoVendidoSeOfreceYUsadoEnOtraConciliacionYaNo()
        ' The advance service and account, set when the database has none.
        For Each p In {"SERVICIO SENA", "APORTE MERCANTIL POR CUENTA DE TERCERO"}
            If {"", "0"}.Contains(parametro.GetValor(p, "", "")) Then
                Dim s As New servicio With {.descripcion = "SEÑA"}
                s.Insert(Nothing, Nothing)
                Sesion.Valor("UPDATE parametro SET valor = ?p1 WHERE nombre = ?p0", p, If(p = "SERVICIO SENA", CStr(s.id), "ANTICIPOS"))
            End If
        Next
        Dim cli = Datos.NuevoCliente()
        ' A conciliated advance of 1000 paid with forma 1, which the two sales below can draw on.
        Dim sena = Venta(cli, Linea(1000, CInt(parametro.GetValor("SERVICIO SENA"))))
        sena.Factura.conciliado = True
        Guardar(sena, New pago With {.forma_pago_id = 1, .importe = 1000})

        Dim ofrecidos As New List(Of Integer)
        ' Two sales of 1000 to the same customer. On each, the advances dialog records how many
        ' rows it offers, ticks the first and accepts, or cancels when it offers none.
        For i = 1 To 2
            Dim frm = Pantalla1000(cli)
            frm.btnEliminarPago.PerformClick()
            Dialogos.Al(Of modTesoreria.DlgAnticiposCliente)(Function(f) True, Sub(f)
                                                                                 Dim g = CType(Dialogos.Campo(f, "dgvAnticipos"), DataGridView)
                                                                                 ofrecidos.Add(g.Rows.Count)
                                                                                 If g.Rows.Count > 0 Then g.Rows(0).Cells(0).Value = True
                                                                                 CType(If(g.Rows.Count > 0, Dialogos.Campo(f, "btnAceptar"), f.CancelButton), Button).PerformClick()
                                                                             End Sub)
            frm.btnBuscarAnticipo.PerformClick()
            frm.btnGuardar.PerformClick()
        Next
        ' The advance is offered once and, once used, not again.
        Assert.Equal({1, 0}, ofrecidos)
        ' Using it produces credit-note payments summing −1000.
        Assert.Equal(-1000D, CDec(Sesion.Valor("SELECT SUM(p.importe) FROM factura f JOIN pago p ON p.factura_id = f.id WHERE f.entidad_id = ?p0 AND f.tipo_factura = 'NOTA DE CREDITO'", cli.id)))
    End Sub

    <Fact>
    Public Sub RefinanciarLaSegundaCuotaDeUnComprobante()
        Dim cli = Datos.NuevoCliente()
        Dim ctacte = Function(importe As Decimal, cuotas As Integer) New pago With {.forma_pago_id = 2, .importe = importe, .PagoCtaCte = New pago_ctacte With {.cuotas = cuotas, .vencimiento = Date.Today}}
        ' The ledger names a voucher by its number alone: the voucher's must not be one a credit note takes.
        Dim v = Guardar(Venta(cli, Linea(1000)), ctacte(1000, 2), "0009-" & CerosAIzq(cli.id, 8))
        For cuota = 1 To 2
            Dim cls = Venta(cli)
            Dim cob As New ClsCobranzas With {.Cliente = cli, .Factura = cls.Factura}
            ' Each pass keeps only one instalment of v, turns it into lines of a new sale, and
            ' saves that sale on account for 500.
            cob.AgregarCuotasAFactura(cob.FillListByEstadoCuenta(cli.id, Date.MinValue, Date.MinValue).FindAll(Function(d) d.comprobante = v.nro_factura AndAlso d.cuota = cuota), cls.FacturaLinea)
            Guardar(cls, ctacte(500, 1))
        Next
        ' Each refinanced instalment gives its own credit note, two in all.
        Assert.Equal(2, CInt(Sesion.Valor("SELECT COUNT(*) FROM factura WHERE entidad_id = ?p0 AND tipo_factura = 'NOTA DE CREDITO'", cli.id)))
    End Sub

End Class
