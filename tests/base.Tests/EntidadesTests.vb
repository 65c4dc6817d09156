Imports modEntities
Imports Xunit

''' <summary>The entity rules the invoice and customer-account jobs rest on.</summary>
Public Class EntidadesTests

    Public Sub New()
        ' Each test opens the session first. The rows each test needs are made fresh through
        ' Datos, with random names.
        Sesion.Abrir()
    End Sub

    Private Shared Function Mov(ps As producto_stk, estado As String, tipo As String, deposito_id As Integer) As movimiento
        ' The movement is stamped with the current ClsMain.FechaHora, which makes it newer than
        ' the ingress Datos writes five minutes earlier. The asserts after each Mov rely on stock
        ' being judged by that newer movement.
        Dim m As New movimiento With {.fechahora = ClsMain.FechaHora, .movimiento_estado_id = movimiento_estado.getIdEstado(estado, tipo),
                                      .producto_stk_id = ps.id, .deposito_id = deposito_id, .usuario_id = 1}
        m.Insert(Nothing, Nothing)
        Return m
    End Function

    <Fact>
    Public Sub StockSegunElUltimoMovimiento()
        Dim ps = Datos.NuevoProductoStk(100), otro = Datos.NuevoProductoStk(100)
        Dim ids As New List(Of Integer) From {ps.id, otro.id}
        Dim dep = ClsEnumerados.Instancia.lst_Deposito
        ' NuevoProductoStk's ingress is in depot 1, so the unit is in stock for 0 and for depot 1,
        ' but not for depot 2.
        Assert.True(ps.isStock(0))
        Assert.True(ps.isStock(dep.Find(Function(d) d.id = 1)))
        Assert.False(ps.isStock(dep.Find(Function(d) d.id = 2)))
        Assert.True(ps.get_isStock(ps.vUltimoDeposito))

        ' A reserved ingress into depot 2 moves otro there: depot 2 now lists only otro, and depot
        ' 1 lists only ps.
        Mov(otro, "RESERVADO", "INGRESO", 2)
        Assert.Equal({otro.id}, producto_stk.IdsEnStock(ids, 2))
        Assert.Equal({ps.id}, producto_stk.IdsEnStock(ids, 1))

        ' The sale egress takes ps out of stock in every depot, so depot 0 now lists only otro.
        Mov(ps, "VENTA", "EGRESO", 1)
        Assert.False(ps.isStock(0))
        Assert.Equal({otro.id}, producto_stk.IdsEnStock(ids, 0))
        ' lst_Movimiento is reset before cantidad and v_deposito_id are read, so these asserts see
        ' the movements inserted above.
        ps.lst_Movimiento = Nothing
        Assert.Equal(0D, ps.cantidad)
        otro.lst_Movimiento = Nothing
        Assert.Equal(2, otro.v_deposito_id)
    End Sub

    <Fact>
    Public Sub TotalesConBonificacionEIva()
        ' l1's subtotal is 121 × 2 − 42 = 200, with VAT inside the price: 200 − 200 / 1.21 =
        ' 34.71. For l2, 50 − 50 / 1.105 = 4.75.
        Dim l1 As New factura_linea With {.precio = 121, .cantidad = 2, .bonificacion = 42, .iva = 21}
        Dim l2 As New factura_linea With {.precio = 50, .cantidad = 1, .iva = 10.5D}
        Dim promo As New factura_linea With {.promocion_linea_id = 1, .cantidad = 1}
        Dim borrada As New factura_linea With {.precio = 1000, .cantidad = 1, .EstadoFila = "D"c}
        Dim f As New factura With {.lst_FacturaLinea = New List(Of factura_linea) From {l1, l2, promo, borrada}}
        Assert.Equal(200D, l1.v_Subtotal)
        Assert.Equal(34.71D, l1.vImporteIva)
        Assert.Equal(4.75D, l2.vImporteIva)
        ' The promotion line's bonificacion is 10% of the total before the general discount. That
        ' total is 250 (200 + 50, without the deleted line), so the bonificacion is 25 and the
        ' invoice totals 225.
        promo.bonificacion = f.v_TotSinBonifGral * 10 / 100
        Assert.Equal(250D, f.v_TotSinBonifGral)
        Assert.Equal(225D, f.v_TotalFactura)
    End Sub

    <Fact>
    Public Sub LetraNumeroSiguienteYRepetido()
        Assert.Equal({"A", "T", "X"}, factura.getTipoDeFactura("RESPONSABLE INSCRIPTO", "RESPONSABLE INSCRIPTO").ToArray)
        Assert.Equal("B", factura.getTipoDeFactura("RESPONSABLE INSCRIPTO", "CONSUMIDOR FINAL", False, False, True, True, False).First)
        Assert.Equal("C", factura.getTipoDeFactura("MONOTRIBUTO", "RESPONSABLE INSCRIPTO").First)

        ' A random sucursal keeps these numbers apart from the invoices of other runs.
        Dim suc = New Random().Next(100000, 999999)
        Dim f1 As New factura With {.tipo_factura = "VENTA", .tipo = "A", .conciliado = True, .sucursal_id = suc, .pto_vta_id = 7, .nro_factura = suc & "-00000041"}
        f1.Insert(Nothing, Nothing)
        Dim f2 = f1.Clone
        f2.pto_vta_id = 8
        f2.nro_factura = suc & "-00000100"
        f2.Insert(Nothing, Nothing)
        Dim nueva As New factura With {.tipo_factura = "VENTA", .tipo = "A", .conciliado = True, .nro_factura = f1.nro_factura}
        ' Each answer is one past the highest number for the sucursal, letter, conciliado flag and
        ' point of sale. Point 7 gives 41 + 1 = 42, and "" (every point) gives 100 + 1 = 101.
        ' Letter B, or conciliado False, finds nothing and gives 1.
        Assert.Equal(42, nueva.ReturnLastNro(suc, "A", True, 7))
        Assert.Equal(101, nueva.ReturnLastNro(suc, "A", True, ""))
        Assert.Equal(1, nueva.ReturnLastNro(suc, "B", True, ""))
        Assert.Equal(1, nueva.ReturnLastNro(suc, "A", False, 7))
        ' nueva carries f1's number, so it counts as repeated. f1 does not repeat itself because
        ' its own id is excluded.
        Assert.True(nueva.get_nroRepetido(0))
        Assert.False(f1.get_nroRepetido(f1.id))
        Dim nc As New factura With {.tipo_factura = "NOTA DE CREDITO", .tipo = "A", .conciliado = True, .nro_factura = f1.nro_factura}
        ' A credit note is numbered apart from VENTA invoices, so it gets 1 and f1's number is not
        ' a repeat for it. The same holds once nueva's letter changes to B.
        Assert.Equal(1, nc.ReturnLastNro(suc, "A", True, 7))
        Assert.False(nc.get_nroRepetido(0))
        nueva.tipo = "B"
        Assert.False(nueva.get_nroRepetido(0))
    End Sub

    <Fact>
    Public Sub DeudasDelLibroDiario()
        Dim cli = Datos.NuevoCliente()
        ' Uses the account of the first forma_pago whose tipo contains CTA CTE.
        Dim cc = CInt(Sesion.Valor("SELECT cuenta_id FROM forma_pago WHERE tipo LIKE '%CTA CTE%' ORDER BY id LIMIT 1"))
        Dim e = Function(cta As Integer, debe As Decimal, haber As Decimal, cuota As Integer) New libro_diario(cta, debe, haber, True, Today.AddDays(30), 0, cli.id, 1, True, "") With {.comprobante = "FC A 1", .cuota = cuota}
        ' For this account, cuota 1 leaves 1000 − 400 = 600 owed, and cuota 2 is settled by 500
        ' against 500. Cuota 3 goes to a different account, so a single debt of 600 remains,
        ' carrying the first entry's id.
        Dim asiento As New List(Of libro_diario) From {e(cc, 1000, 0, 1), e(cc, 0, 400, 1), e(cc, 500, 0, 2), e(cc, 0, 500, 2), e(cc + 1000, 300, 0, 3)}
        ' The Finally resets AsentarEnLote even when posting throws, so later tests do not post in
        ' batch.
        libro_diario.AsentarEnLote = True
        Try
            libro_diario.AsientoContable(asiento, Nothing, Nothing)
        Finally
            libro_diario.AsentarEnLote = False
        End Try
        Dim deuda = Assert.Single(libro_diario.FillListDeudas(Nothing, Date.MinValue, Date.MinValue, cli.id, New List(Of Integer)))
        Assert.Equal(asiento(0).id, deuda.id)
        Assert.Equal(600D, deuda.v_Importe)
        ' The debt disappears when its id is in the last list, and also when Today + 1 is passed
        ' as the first date.
        Assert.Empty(libro_diario.FillListDeudas(Nothing, Date.MinValue, Date.MinValue, cli.id, New List(Of Integer) From {deuda.id}))
        Assert.Empty(libro_diario.FillListDeudas(Nothing, Today.AddDays(1), Date.MinValue, cli.id, Nothing))
    End Sub

End Class
