Imports modEntities
Imports modFunciones
Imports Xunit

''' <summary>ClsFacturaVta's public calls, as another screen of the program calls them (the invoice screen's own
''' jobs are tested through the screen).</summary>
Public Class FacturaVtaTests
    Implements IDisposable

    Public Sub New()
        ' Each test opens the session before it builds rows.
        Sesion.Abrir()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Rolls back any transaction a failed test left open in the session, then stops the dialog
        ' timers the test set up.
        ClsVariablesSesion.Instancia.getTrn?.Rollback()
        Dialogos.Terminar()
    End Sub

    ''' <summary>A new sale as the screen fills it (type B, conciliado, next number), with a cash payment.</summary>
    Private Shared Function Venta(cli As cliente, efectivo As Decimal, ParamArray lineas() As factura_linea) As ClsFacturaVta
        Dim cls As New ClsFacturaVta
        With cls.Factura
            .EstadoFila = "N"c : .tipo_factura = "VENTA" : .tipo = "B" : .conciliado = True : .pto_vta_id = 1 : .fecha = Now
            .Cliente = cli : .Sucursal = ClsVariablesSesion.Instancia.Sucursal : .Usuario = ClsVariablesSesion.Instancia.Usuario
            ' ReturnLastNro already gives the next number for sucursal 1, B, conciliado, point 1.
            ' That number is padded to 8 digits, so 42 becomes "0001-00000042".
            .nro_factura = "0001-" & CerosAIzq(.ReturnLastNro(1, "B", True, 1), 8)
            .lst_FacturaLinea.AddRange(lineas)
            ' With efectivo 0 the sale is built with no payment, so a test can add its own
            ' payments.
            If efectivo <> 0 Then .lst_Pago.Add(New pago With {.forma_pago_id = 1, .importe = efectivo})
        End With
        Return cls
    End Function

    Private Shared Function Linea(ps As producto_stk) As factura_linea
        ' Each line is one unit, copying the unit's price, VAT and current depot.
        Return New factura_linea With {.producto_stk_id = ps.id, .producto_id = ps.producto_id, .cantidad = 1, .precio = ps.precio,
                                       .iva = ps.iva, .descripcion = ps.descripcion, .v_deposito_id = ps.v_deposito_id}
    End Function

    Private Shared Function Prefactura(cli As cliente) As prefactura
        Return New prefactura With {.Cliente = cli, .nro_prefactura = "1", .fecha = Today, .usuario_id = 1, .sucursal_id = 1, .tipo_factura = "VENTA"}
    End Function

    ''' <summary>The sale saved in its own transaction.</summary>
    Private Shared Sub Guardar(cls As ClsFacturaVta)
        ' The transaction has to be opened before persisting, and it is committed through gettrn.
        cls.IniciarTrn()
        cls.PersistirFacturaVenta()
        cls.gettrn.Commit()
    End Sub

    ''' <summary>The balance (debe - haber) of each account a process posted, "U" marking another currency.</summary>
    Private Shared Function Saldos(proceso_id As Integer) As String
        ' Returns one string such as "1=210.00,U1=1.00": pesos before other currencies, accounts
        ' in ascending order.
        Return CStr(Sesion.Valor("SELECT GROUP_CONCAT(CONCAT(IF(moneda_id = 1, '', 'U'), cuenta_id, '=', s) ORDER BY moneda_id, cuenta_id) FROM " &
                                 "(SELECT moneda_id, cuenta_id, SUM(debe - haber) s FROM libro_diario WHERE proceso_id = ?p0 GROUP BY moneda_id, cuenta_id) t", proceso_id))
    End Function

    ''' <summary>The unit's last movement: state and depot.</summary>
    Private Shared Function Estado(ps As producto_stk) As String
        ' Ties in fechahora are broken by the higher id, so the movement inserted last wins.
        Return CStr(Sesion.Valor("SELECT CONCAT(e.nombre, ' ', m.deposito_id) FROM movimiento m JOIN movimiento_estado e ON e.id = m.movimiento_estado_id WHERE m.producto_stk_id = ?p0 ORDER BY m.fechahora DESC, m.id DESC LIMIT 1", ps.id))
    End Function

    <Fact>
    Public Sub FacturaVendeLaUnidadCobraYAsientaPorMoneda()
        ' The test currency (cotizacion 1000) and its forma_pago are made only once and reused on
        ' later runs.
        Dim usd = dbTABLAS.Listar(Of forma_pago)("nombre = 'TEST DOLARES'").FirstOrDefault
        If usd Is Nothing Then
            Dim m As New moneda With {.nombre = "TEST DOLAR", .cotizacion = 1000}
            m.Insert(Nothing, Nothing)
            usd = New forma_pago With {.nombre = "TEST DOLARES", .tipo = "EFECTIVO", .moneda_id = m.id, .cuenta_id = 1}
            usd.Insert(Nothing, Nothing)
        End If
        Dim cli = Datos.NuevoCliente(), ps = Datos.NuevoProductoStk(1210)
        Dim suc As New cliente_sucursal With {.punto = "NORTE"}
        cli.lst_Cliente_sucursal.Add(suc)
        ' The unit's 1210 is paid with 210 in cash plus 1 dollar at 1000.
        Dim cls = Venta(cli, 210, Linea(ps))
        cls.Factura.lst_Pago.Add(New pago With {.forma_pago_id = usd.id, .importe = 1})
        Guardar(cls)
        Dim f = cls.Factura
        Assert.Equal(1, Sesion.Cuenta("factura_linea WHERE factura_id = ?p0", f.id))
        Assert.True(CBool(Sesion.Valor("SELECT vendido FROM producto_stk WHERE id = ?p0", ps.id)))
        Assert.Equal("VENTA 1", Estado(ps))
        Assert.Equal(2, Sesion.Cuenta("pago WHERE factura_id = ?p0 AND proceso_id = ?p1", f.id, f.proceso_id))
        ' Each currency is split at the unit's 21% VAT. In pesos, 210 / 1.21 gives 173.55 with
        ' 36.45 VAT; in dollars, 1 gives 0.83 and 0.17.
        Assert.Equal("1=210.00,5=-173.55,6=-36.45,U1=1.00,U5=-0.83,U6=-0.17", Saldos(f.proceso_id))
        ' The branch existed only in memory. Saving the invoice stores it under the customer and
        ' records its id as the invoice's cliente_sucursal_id.
        Assert.Equal(cli.id, CInt(Sesion.Valor("SELECT cliente_id FROM cliente_sucursal WHERE id = ?p0", suc.id)))
        Assert.Equal(CStr(suc.id), f.getAdicional("cliente_sucursal_id"))
    End Sub

    <Fact>
    Public Sub PrefacturaReservaLaUnidadYAlRegrabarLoguea()
        Dim cli = Datos.NuevoCliente(), ps = Datos.NuevoProductoStk(300)
        Dim cls = Venta(cli, 300, Linea(ps))
        cls.Prefactura = Prefactura(cli)
        ' The same pre-invoice is saved twice, changing only observaciones, so the second save
        ' runs as an edit.
        For Each obs In {"A", "B"}
            cls.Prefactura.observaciones = obs
            cls.IniciarTrn()
            cls.PersistirPrefactura(False)
            cls.gettrn.Commit()
            ' A pre-invoice holds in memory the lines it was given, once, also when saved again.
            Assert.Equal(300D, cls.Prefactura.v_Total)
        Next
        Dim id = cls.Prefactura.id
        Assert.Equal({1, 1}, {Sesion.Cuenta("prefactura_linea WHERE prefactura_id = ?p0", id), Sesion.Cuenta("prefactura_pago WHERE prefactura_id = ?p0", id)})
        ' The reservation moves the unit out of depot 1 and into depot 2, the DEPOSITO RESERVADOS
        ' depot.
        Assert.Equal("PREFACTURA EGRESO 1,PREFACTURA INGRESO 2", CStr(Sesion.Valor("SELECT GROUP_CONCAT(e.nombre, ' ', m.deposito_id ORDER BY m.id) FROM movimiento m JOIN movimiento_estado e ON e.id = m.movimiento_estado_id WHERE m.prefactura_id = ?p0", id)))
        Assert.Equal("PREFACTURA INGRESO 2", Estado(ps))
        Dim log = CStr(Sesion.Valor("SELECT log FROM log WHERE accion = 'MODIFICACION PREVENTA' AND adicionales = CONCAT('id=', ?p0)", id))
        Assert.Contains("Observaciones: A->B", log)
        ' The line written again is logged as added, the stored one as deleted.
        Assert.Contains("Líneas Agregadas:1", log)
        Assert.Contains("Líneas Eliminadas:1", log)
    End Sub

    <Fact>
    Public Sub SinStockOSinDepositoDeReservasNadaQuedaGrabado()
        Dim cli = Datos.NuevoCliente(), ps = Datos.NuevoProductoStk(100)
        Dim tarde = Venta(cli, 100, Linea(ps))
        ' A sale to another customer takes the same unit first, so saving tarde fails for lack of
        ' stock. Its open transaction is then rolled back.
        Guardar(Venta(Datos.NuevoCliente(), 100, Linea(ps)))
        Assert.Contains("No se encuentra stock", Assert.Throws(Of Exception)(Sub() Guardar(tarde)).Message)
        tarde.gettrn.Rollback()

        ps = Datos.NuevoProductoStk(100)
        Dim mensajes As New List(Of String)
        For Each entrega In {False, True}
            Dim cls = Venta(cli, 100, Linea(ps))
            cls.Prefactura = Prefactura(cli)
            cls.IniciarTrn()
            ' The parameter is set to '0' inside the open transaction, so the rollback restores
            ' it; the assert further down reads 2 back.
            Sesion.Valor("UPDATE parametro SET valor = '0' WHERE nombre = 'DEPOSITO RESERVADOS' AND sucursal_id = 1")
            mensajes.Add(Assert.Throws(Of Exception)(Sub() If entrega Then cls.PersistirFacturaVenta(True) Else cls.PersistirPrefactura(False)).Message)
            cls.gettrn.Rollback()
        Next
        ' The pre-invoice reports the parameter as not configured, while the delivery invoice
        ' reports it as not correct.
        Assert.StartsWith("No está configurado el parámetro 'DEPOSITO RESERVADOS'", mensajes(0))
        Assert.StartsWith("No es correcto el parámetro DEPOSITO RESERVADOS", mensajes(1))
        Assert.Equal("2", parametro.GetValor("DEPOSITO RESERVADOS", "0", "", 1))
        ' Nothing was stored for cli, and the new unit keeps only its ingress movement.
        Assert.Equal({0, 0, 1}, {Sesion.Cuenta("factura WHERE entidad_id = ?p0", cli.id), Sesion.Cuenta("prefactura WHERE entidad_id = ?p0", cli.id), Sesion.Cuenta("movimiento WHERE producto_stk_id = ?p0", ps.id)})
    End Sub

    <Fact>
    Public Sub NumeroRepetidoSeRenumeraYLaTareaLoNombra()
        Dim cli = Datos.NuevoCliente()
        Dim primera = Venta(cli, 100, Linea(Datos.NuevoProductoStk(100)))
        Dim segunda = Venta(cli, 100, Linea(Datos.NuevoProductoStk(100)))
        ' Both sales got the same next number before either was saved. Saving the second one
        ' renumbers it, both in the database and in memory.
        Guardar(primera)
        Guardar(segunda)
        Dim nro = CStr(Sesion.Valor("SELECT nro_factura FROM factura WHERE id = ?p0", segunda.Factura.id))
        Assert.NotEqual(primera.Factura.nro_factura, nro)
        Assert.Equal(segunda.Factura.nro_factura, nro)
        segunda.IniciarTrn()
        ' The task is created after renumbering, so its description carries the final number.
        segunda.crearTareaFactura()
        segunda.gettrn.Commit()
        Assert.Contains(nro, CStr(Sesion.Valor("SELECT descripcion FROM tarea WHERE entidad_id = ?p0", cli.id)))
    End Sub

    <Fact>
    Public Sub PagosRehechosYMensajesDeStock()
        Dim ps = Datos.NuevoProductoStk(1000)
        Dim cls = Venta(Datos.NuevoCliente(), 600, Linea(ps))
        Dim cc As New pago With {.forma_pago_id = 2, .importe = 400}
        cc.PagoCtaCte.interes = 10
        cls.Factura.lst_Pago.Add(cc)
        ' The cuenta corriente payment stays first, and the cash payment follows it as 600 in 1
        ' cuota.
        cls.ActualizarPagos()
        Assert.Same(cc, cls.Factura.lst_Pago(0))
        With cls.Factura.lst_Pago(1)
            Assert.Equal({1D, 600D, 1D}, {.forma_pago_id, .importe, .PagoCtaCte.cuotas})
        End With

        Dim ps2 As New producto_stk With {.producto_id = ps.producto_id}
        ' A second unit of the same product, with no movements.
        ps2.Insert(Nothing, Nothing)
        cls.lst_ProductosQueNoSeCargaron.AddRange({ps.Producto, ps.Producto})
        ' Two entries for the same product collapse into one "(2)" line; the unit message also
        ' lists the ids.
        Assert.Contains("(2) " & ps.vCodDesc & vbNewLine, cls.MensajeStockDeposito)
        cls.lst_ProductosStkQueNoSeCargaron.AddRange({ps, ps2})
        Assert.Contains("(2) " & ps.vCodDesc & " IDs: " & ps.id & ", " & ps2.id, cls.MensajeProductosNoEnStock)
    End Sub

    <Fact>
    Public Sub InteresesDeCuotasYRecargoDeTarjetaEnLasLineas()
        Dim cls = Venta(Datos.NuevoCliente(), 0, Linea(Datos.NuevoProductoStk(600)), Linea(Datos.NuevoProductoStk(400)))
        If Not ClsEnumerados.Instancia.lst_PlanesFinanciacion.Exists(Function(p) p.empresa_id = 1 AndAlso p.cuota = 5) Then
            ' The 5-cuota plan is created when missing, and the cached plan list is cleared so the
            ' new plan is read.
            Call New planes_financiacion With {.empresa_id = 1, .cuota = 5, .interes = 10}.Insert(Nothing, Nothing)
            ClsEnumerados.Instancia.lst_PlanesFinanciacion = Nothing
        End If
        Dim cc As New pago With {.forma_pago_id = 2, .importe = 1000}
        cc.PagoCtaCte.cuotas = 5
        cls.Factura.lst_Pago.Add(cc)
        cls.AplicarInteresesCtaCte()
        ' The plan's 10% on 1000 is spread over the lines by their subtotals.
        Assert.Equal({60D, 40D}, cls.Factura.lst_FacturaLinea.Select(Function(l) l.interes))
        Dim tj As New pago With {.forma_pago_id = 3, .importe = 500}
        tj.PagoTarjeta.porcentaje_tarjeta = 4
        cls.Factura.lst_Pago.Add(tj)
        cls.AplicarInteresesTarjeta()
        ' The card's 4% of 500 is 20, spread 12 and 8 by subtotal on top of the earlier 60 and 40,
        ' giving 72 and 48.
        Assert.Equal({72D, 48D}, cls.Factura.lst_FacturaLinea.Select(Function(l) l.interes))
    End Sub

End Class
