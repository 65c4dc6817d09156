Imports modEntities
Imports Xunit

''' <summary>The entity rules the invoice and customer-account jobs rest on.</summary>
Public Class EntidadesTests

    Public Sub New()
        Sesion.Abrir()
    End Sub

    Private Shared Function Mov(ps As producto_stk, estado As String, tipo As String, deposito_id As Integer) As movimiento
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
        Assert.True(ps.isStock(0))
        Assert.True(ps.isStock(dep.Find(Function(d) d.id = 1)))
        Assert.False(ps.isStock(dep.Find(Function(d) d.id = 2)))
        Assert.True(ps.get_isStock(ps.vUltimoDeposito))

        Mov(otro, "RESERVADO", "INGRESO", 2)
        Assert.Equal({otro.id}, producto_stk.IdsEnStock(ids, 2))
        Assert.Equal({ps.id}, producto_stk.IdsEnStock(ids, 1))

        Mov(ps, "VENTA", "EGRESO", 1)
        Assert.False(ps.isStock(0))
        Assert.Equal({otro.id}, producto_stk.IdsEnStock(ids, 0))
        ps.lst_Movimiento = Nothing
        Assert.Equal(0D, ps.cantidad)
        otro.lst_Movimiento = Nothing
        Assert.Equal(2, otro.v_deposito_id)
    End Sub

    <Fact>
    Public Sub TotalesConBonificacionEIva()
        Dim l1 As New factura_linea With {.precio = 121, .cantidad = 2, .bonificacion = 42, .iva = 21}
        Dim l2 As New factura_linea With {.precio = 50, .cantidad = 1, .iva = 10.5D}
        Dim promo As New factura_linea With {.promocion_linea_id = 1, .cantidad = 1}
        Dim borrada As New factura_linea With {.precio = 1000, .cantidad = 1, .EstadoFila = "D"c}
        Dim f As New factura With {.lst_FacturaLinea = New List(Of factura_linea) From {l1, l2, promo, borrada}}
        Assert.Equal(200D, l1.v_Subtotal)
        Assert.Equal(34.71D, l1.vImporteIva)
        Assert.Equal(4.75D, l2.vImporteIva)
        promo.bonificacion = f.v_TotSinBonifGral * 10 / 100
        Assert.Equal(250D, f.v_TotSinBonifGral)
        Assert.Equal(225D, f.v_TotalFactura)
    End Sub

    <Fact>
    Public Sub LetraNumeroSiguienteYRepetido()
        Assert.Equal({"A", "T", "X"}, factura.getTipoDeFactura("RESPONSABLE INSCRIPTO", "RESPONSABLE INSCRIPTO").ToArray)
        Assert.Equal("B", factura.getTipoDeFactura("RESPONSABLE INSCRIPTO", "CONSUMIDOR FINAL", False, False, True, True, False).First)
        Assert.Equal("C", factura.getTipoDeFactura("MONOTRIBUTO", "RESPONSABLE INSCRIPTO").First)

        Dim suc = New Random().Next(100000, 999999)
        Dim f1 As New factura With {.tipo_factura = "VENTA", .tipo = "A", .conciliado = True, .sucursal_id = suc, .pto_vta_id = 7, .nro_factura = suc & "-00000041"}
        f1.Insert(Nothing, Nothing)
        Dim f2 = f1.Clone
        f2.pto_vta_id = 8
        f2.nro_factura = suc & "-00000100"
        f2.Insert(Nothing, Nothing)
        Dim nueva As New factura With {.tipo_factura = "VENTA", .tipo = "A", .conciliado = True, .nro_factura = f1.nro_factura}
        Assert.Equal(42, nueva.ReturnLastNro(suc, "A", True, 7))
        Assert.Equal(101, nueva.ReturnLastNro(suc, "A", True, ""))
        Assert.Equal(1, nueva.ReturnLastNro(suc, "B", True, ""))
        Assert.Equal(1, nueva.ReturnLastNro(suc, "A", False, 7))
        Assert.True(nueva.get_nroRepetido(0))
        Assert.False(f1.get_nroRepetido(f1.id))
        Dim nc As New factura With {.tipo_factura = "NOTA DE CREDITO", .tipo = "A", .conciliado = True, .nro_factura = f1.nro_factura}
        Assert.Equal(1, nc.ReturnLastNro(suc, "A", True, 7))
        Assert.False(nc.get_nroRepetido(0))
        nueva.tipo = "B"
        Assert.False(nueva.get_nroRepetido(0))
    End Sub

    <Fact>
    Public Sub ParametroSeCreaConSuDefectoYLuegoDaLoGuardado()
        Dim nombre = "PRUEBA " & Guid.NewGuid.ToString("N")
        Assert.Null(parametro.GetValor(nombre))
        Assert.Equal("7", parametro.GetValor(nombre, "7", "Una prueba"))
        Assert.Equal("Una prueba", Sesion.Valor("SELECT descripcion FROM parametro WHERE nombre = ?p0 AND sucursal_id = 0 AND valor = '7'", nombre))
        Sesion.Valor("UPDATE parametro SET valor = '9' WHERE nombre = ?p0", nombre)
        Assert.Equal("9", parametro.GetValor(nombre, "7", "Una prueba"))
        Assert.Equal("9", parametro.GetValor(nombre))
        Assert.Equal(1L, CLng(Sesion.Valor("SELECT COUNT(*) FROM parametro WHERE nombre = ?p0", nombre)))
    End Sub

    <Fact>
    Public Sub AdicionalesConListasYClavesSinMayusculas()
        Dim f As New factura With {.tipo_factura = "VENTA"}
        f.setAdicional("Clave", "a, B")
        f.setAdicional("CLAVE", "a,b,c")
        f.setAdicional("fecha", New Date(2024, 3, 5, 10, 20, 30))
        f.setAdicional("nro", 12)
        f.Insert(Nothing, Nothing)
        Dim g As New factura
        g.FillByfactura(f.id, Nothing)
        Assert.Equal("a,b,c", g.getAdicional("clave"))
        Assert.Equal("2024-03-05 10:20:30", g.getAdicional("FECHA"))
        Assert.Equal("12", g.getAdicional("Nro"))
        Assert.Equal("", g.getAdicional("nada"))
        Assert.True(g.hasAdicional("clave", "x, C"))
        Assert.False(g.hasAdicional("clave", "d"))
        Assert.False(g.hasAdicional("nada", ""))
        Dim fp = ClsEnumerados.Instancia.Formas_Pago.Find(Function(x) x.id = 1)
        Assert.True(fp.hasAdicional("comprobante", "NOTA DE CREDITO"))
        Assert.True(New pto_vta With {.tipos_fact_comprobantes = "TIPO_FACTURA=FC,E"}.hasAdicional("TIPO_FACTURA", "E"))
    End Sub

    <Fact>
    Public Sub NavegacionYListasRecarganTrasNothing()
        Dim ps = Datos.NuevoProductoStk(10)
        Dim fl As New factura_linea With {.producto_id = ps.producto_id, .producto_stk_id = ps.id}
        Dim desc = ps.descripcion
        Assert.StartsWith("PRODUCTO ", desc)
        Assert.Equal(desc, fl.Producto_stk.descripcion)
        fl.Producto.descripcion = "CAMBIADA"
        fl.Producto = Nothing
        Assert.Equal(desc, fl.Producto.descripcion)

        Dim f As New factura With {.tipo_factura = "VENTA"}
        f.Insert(Nothing, Nothing)
        Call New factura_linea With {.factura_id = f.id, .cantidad = 1}.Insert(Nothing, Nothing)
        Assert.Single(f.lst_FacturaLinea)
        Call New factura_linea With {.factura_id = f.id, .cantidad = 2}.Insert(Nothing, Nothing)
        Assert.Single(f.lst_FacturaLinea)
        f.lst_FacturaLinea = Nothing
        Assert.Equal(2, f.lst_FacturaLinea.Count)
    End Sub

    <Fact>
    Public Sub InsercionEnLoteDevuelveIdsEnOrden()
        Dim f As New factura With {.tipo_factura = "NOTA DE CREDITO"}
        f.Insert(Nothing, Nothing)
        Dim lineas = Enumerable.Range(1, 5).Select(Function(i) New factura_linea With {.factura_id = f.id, .cantidad = 1, .precio = i}).ToList
        Dim ids = dbTABLAS.InsertarMultiFila(Of factura_linea)(lineas, "factura_linea", dbTABLAS.EncabezadoInsert("factura_linea"),
                                                              Function(x, suf, cmd) dbTABLAS.ArmarValoresInsert(x, "factura_linea", suf, cmd), Nothing, Nothing, "factura_id=" & f.id, 2)
        Assert.Equal(5, ids.Count)
        For i = 0 To 4
            Assert.Equal(CDec(i + 1), CDec(Sesion.Valor("SELECT precio FROM factura_linea WHERE id = ?p0 AND factura_id = ?p1", ids(i), f.id)))
        Next
    End Sub

    <Fact>
    Public Sub DeudasDelLibroDiario()
        Dim cli = Datos.NuevoCliente()
        Dim cc = CInt(Sesion.Valor("SELECT cuenta_id FROM forma_pago WHERE tipo LIKE '%CTA CTE%' ORDER BY id LIMIT 1"))
        Dim e = Function(cta As Integer, debe As Decimal, haber As Decimal, cuota As Integer) New libro_diario(cta, debe, haber, True, Today.AddDays(30), 0, cli.id, 1, True, "") With {.comprobante = "FC A 1", .cuota = cuota}
        Dim asiento As New List(Of libro_diario) From {e(cc, 1000, 0, 1), e(cc, 0, 400, 1), e(cc, 500, 0, 2), e(cc, 0, 500, 2), e(cc + 1000, 300, 0, 3)}
        libro_diario.AsentarEnLote = True
        Try
            libro_diario.AsientoContable(asiento, Nothing, Nothing)
        Finally
            libro_diario.AsentarEnLote = False
        End Try
        Dim deuda = Assert.Single(libro_diario.FillListDeudas(Nothing, Date.MinValue, Date.MinValue, cli.id, New List(Of Integer)))
        Assert.Equal(asiento(0).id, deuda.id)
        Assert.Equal(600D, deuda.v_Importe)
        Assert.Empty(libro_diario.FillListDeudas(Nothing, Date.MinValue, Date.MinValue, cli.id, New List(Of Integer) From {deuda.id}))
        Assert.Empty(libro_diario.FillListDeudas(Nothing, Today.AddDays(1), Date.MinValue, cli.id, Nothing))
    End Sub

    <Fact>
    Public Sub MonedaYPagoEnPesos()
        Dim dolar As New moneda With {.cotizacion = 350D}
        Assert.Equal(20D, dolar.CotizarDePeso(7000D))
        Assert.Equal(2.86D, dolar.CotizarDePeso(1000D))
        Assert.Equal(7000D, New pago With {.importe = 20D, .Forma_pago = New forma_pago With {.Moneda = dolar}}.ImportePesos)
        Assert.Equal(150.5D, New pago With {.importe = 150.5D, .forma_pago_id = 1}.ImportePesos)
    End Sub

End Class
