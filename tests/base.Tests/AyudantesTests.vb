Imports System.Globalization
Imports System.Reflection
Imports modEntities
Imports modFunciones
Imports modPermisos
Imports Xunit

''' <summary>The rules of the helpers the invoice screen leans on.</summary>
Public Class AyudantesTests
    Implements IDisposable

    Public Sub New()
        Sesion.Abrir()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogos.Terminar()
    End Sub

    ''' <summary>A control of the form, as the user sees it.</summary>
    Private Shared Function C(f As Form, nombre As String) As Object
        Dim b = BindingFlags.NonPublic Or BindingFlags.Instance
        Return If(f.GetType.GetField(nombre, b), f.GetType.GetField("_" & nombre, b)).GetValue(f)
    End Function

    <Fact>
    Public Sub CuitCerosYDecimales()
        Assert.True(CuitValido("20123456786"))
        Assert.True(CuitValido("20-00000006-0"))
        Assert.False(CuitValido("20-12345678-7"))
        Assert.False(CuitValido("2012345678"))
        Assert.False(CuitValido(""))

        Assert.Equal("0001", CerosAIzq(1, 4))
        Assert.Equal("0012", CerosAIzq("12", 4))
        Assert.Equal("00000042", CerosAIzq(42, 8, 0, True))
        Assert.Equal("00000123", CerosAIzq("123", 8, "0", True))

        Dim sep = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator(0)
        Dim t As New TextBox With {.Text = "12"}
        t.SelectionStart = 2
        Assert.Equal("5"c, contDecimal(t, "5"c, True, 2))
        Assert.Equal(ChrW(0), contDecimal(t, ","c, True, 2))
        Assert.Equal(ChrW(8), contDecimal(t, ChrW(8), True, 2))
        Assert.Equal(sep, contDecimal(t, ","c, False, 2))
        Assert.Equal(ChrW(0), contDecimal(t, "a"c, False, 2))
        t.Text = "12" & sep & "34"
        t.SelectionStart = t.TextLength
        Assert.Equal(ChrW(0), contDecimal(t, "5"c, False, 2))
        Assert.Equal(ChrW(0), contDecimal(t, "."c, False, 2))
        t.SelectionStart = 0
        Assert.Equal("9"c, contDecimal(t, "9"c, False, 2))
    End Sub

    <Fact>
    Public Sub FrmIngresarRechazaLoVacioYLoQueNoEsDelTipo()
        Dialogos.ResponderMensajes(DialogResult.OK)
        Dim leer = Function(tipo As Char, textos As String()) As Object
                       Dim fi As New FrmIngresar("", "", "", tipo, 0, True, True)
                       Dialogos.Al(Of FrmIngresar)(Function(f) f Is fi,
                           Sub(f)
                               For Each t In textos
                                   C(f, "txtValor").Text = t
                                   f.AcceptButton.PerformClick()
                               Next
                               If f.DialogResult = DialogResult.None Then f.DialogResult = DialogResult.Cancel
                           End Sub)
                       Return If(fi.ShowDialog = DialogResult.OK, fi.Tag, Nothing)
                   End Function
        Assert.Equal(3, leer("I"c, {"abc", "3"}))
        Assert.Equal(2.5D, leer("D"c, {"", (2.5D).ToString}))
        Assert.Null(leer("S"c, {"", " "}))
        Assert.Equal(4, Dialogos.Mensajes.Count)
    End Sub

    <Fact>
    Public Sub PermisoConcedidoRechazadoYCreado()
        Dim usr = ClsVariablesSesion.Instancia.Usuario
        Dim nombre = "TEST " & Guid.NewGuid.ToString("N")
        Assert.False(EstaAutorizadoPara(usr, nombre, False, "", "Creado por el test"))
        Dim p = dbTABLAS.Listar(Of permiso)("nombre = ?p0", nombre).Single
        Assert.Equal("Creado por el test", p.descripcion)

        Dim otro As New rol With {.nombre = "OTRO"}
        otro.Insert(Nothing, Nothing)
        Call (New rol_permiso With {.rol_id = otro.id, .permiso_id = p.id}).Insert(Nothing, Nothing)
        Dialogos.ResponderMensajes(DialogResult.OK)
        Assert.False(EstaAutorizadoPara(usr, nombre, True, "", ""))
        Assert.Contains(nombre, Dialogos.Mensajes.Single)

        Call (New rol_permiso With {.rol_id = usr.lst_UsuarioRol(0).rol_id, .permiso_id = p.id}).Insert(Nothing, Nothing)
        Assert.True(EstaAutorizadoPara(usr, nombre, True, "", ""))
        Assert.Single(Dialogos.Mensajes)
    End Sub

    <Fact>
    Public Sub BuscarStockSinLasUnidadesDeLaFactura()
        Dim ps1 = Datos.NuevoProductoStk(100)
        Dim ps2 As New producto_stk With {.producto_id = ps1.producto_id, .precio = 100, .iva = 21}
        ps2.Insert(Nothing, Nothing)
        Call (New movimiento With {.producto_stk_id = ps2.id, .deposito_id = 1, .usuario_id = 1, .fechahora = Now.AddMinutes(-5),
                                   .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")}).Insert(Nothing, Nothing)
        Dim fac As New factura
        fac.lst_FacturaLinea.Add(New factura_linea With {.producto_stk_id = ps1.id})

        Dialogos.ResponderMensajes(DialogResult.OK)
        Dim filas As Integer = -1
        Dialogos.Al(Of modStock.DlgProductoStkDeposito)(Function(f) True,
            Sub(f)
                C(f, "txtBuscar").Text = "NO EXISTE " & Guid.NewGuid.ToString
                C(f, "btnBuscar").PerformClick()
                C(f, "btnAceptar").PerformClick()
                C(f, "txtBuscar").Text = ps1.Producto.descripcion
                C(f, "btnBuscar").PerformClick()
                filas = C(f, "dgvProductos").Rows.Count
                C(f, "btnAceptar").PerformClick()
            End Sub)
        Dim dlg = modPermisos.loadMForm(New modStock.DlgProductoStkDeposito(Nothing, True, "", True, fac.lst_Productos_stk,
            ClsEnumerados.Instancia.lst_Deposito.Find(Function(d) d.id = 1), False, True, False, True, False, 1, Nothing, False, False, Nothing, 0, False, False, Nothing, True, Nothing))
        Assert.Equal(DialogResult.OK, dlg.ShowDialog)
        Assert.Equal(1, filas)
        Assert.Equal(ps2.id, CType(dlg.Tag, List(Of producto_stk)).Single.id)
        Assert.Equal(2, Dialogos.Mensajes.Count)
    End Sub

    <Fact>
    Public Sub FrmPagoConTarjetaCompletoOIncompleto()
        Dim tc As New tarjeta_cobro With {.nombre = "TEST"}
        tc.Insert(Nothing, Nothing)
        Dim fp = ClsEnumerados.Instancia.Formas_Pago.First(Function(x) x.tipo = "TARJETA")
        Dialogos.ResponderMensajes(DialogResult.OK)
        Dim abierto As New List(Of Boolean)
        Dialogos.Al(Of modTesoreria.FrmPago)(Function(f) True,
            Sub(f)
                C(f, "cbxFormaPago").SelectedValue = fp.id
                C(f, "txtImporte").Text = ""
                C(f, "btnAceptar").PerformClick()
                abierto.Add(f.DialogResult = DialogResult.None)
                C(f, "txtImporte").Text = (150.5D).ToString("0.00")
                C(f, "cbxTarjeta").SelectedValue = tc.id
                C(f, "txtLote").Text = "7"
                C(f, "nudCuotasTarjeta").Value = 3
                C(f, "btnAceptar").PerformClick()
                abierto.Add(f.DialogResult = DialogResult.None)
                C(f, "txtCupon").Text = "1234"
                C(f, "btnAceptar").PerformClick()
            End Sub)
        Dim frm = modPermisos.loadForm(New modTesoreria.FrmPago(ClsVariablesSesion.Instancia, False, 0D, New pago, Date.Today, True, 1, Nothing), False)
        Assert.Equal(DialogResult.OK, frm.ShowDialog)
        Assert.Equal({True, True}, abierto)
        Assert.Equal(2, Dialogos.Mensajes.Count)
        Dim pago As pago = frm.Tag
        Assert.Equal(fp.id, pago.forma_pago_id)
        Assert.Equal(150.5D, pago.importe)
        With pago.PagoTarjeta
            Assert.Equal({tc.id, 7, 1234, 3}, {.tarjeta_cobro_id, .lote, .cupon, .cuotas})
        End With
    End Sub

    <Fact>
    Public Sub ClienteBloqueado()
        Dim cli = Datos.NuevoCliente()
        Assert.False(modEntidad.ClsCliente.EstaBloqueado(cli))
        cli.bloqueado = True
        cli.motivo_bloqueo = "DEUDA"
        cli.Update(Nothing, Nothing)
        cli.FillBycliente(cli.id, Nothing)
        Dialogos.ResponderMensajes(DialogResult.OK)
        Assert.True(modEntidad.ClsCliente.EstaBloqueado(cli))
        Assert.Contains("DEUDA", Dialogos.Mensajes.Single)
    End Sub

End Class
