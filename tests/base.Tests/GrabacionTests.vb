Imports System.IO
Imports System.Reflection
Imports modEntities
Imports modFunciones
Imports PdfSharp.Pdf.IO
Imports Xunit

''' <summary>What a save sets up reaching the database or the user: the communication line, advances,
''' refinancing, the receipt printout, a new pre-invoice's lines and the electronic invoice's PDF.</summary>
Public Class GrabacionTests
    Implements IDisposable

    ''' <summary>The text of each report shown modally, which is then closed.</summary>
    Private ReadOnly Reportes As New List(Of String)

    Public Sub New()
        Sesion.Abrir()
        Dialogos.ResponderMensajes(DialogResult.Yes)
        Dialogos.Al(Of modReportes.FrmConsultaReports)(Function(f) True, Sub(f)
                                                                          Reportes.Add(f.ReportViewer1.Controls(0).Text)
                                                                          f.Close()
                                                                      End Sub, True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClsVariablesSesion.Instancia.getTrn?.Rollback()
        Application.OpenForms.Cast(Of Form).ToList.ForEach(Sub(f) f.Dispose())
        Dialogos.Terminar()
    End Sub

    ''' <summary>A dialog's own control.</summary>
    Private Shared Function C(f As Form, nombre As String) As Object
        Dim b = BindingFlags.NonPublic Or BindingFlags.Instance
        Return If(f.GetType.GetField(nombre, b), f.GetType.GetField("_" & nombre, b)).GetValue(f)
    End Function

    ''' <summary>A new invoice of cli on the screen with a product line of 1000, typed and entered.</summary>
    Private Shared Function Pantalla1000(cli As cliente) As FrmFacturaCliente
        Dim frm = Pantalla.Abrir(New FrmFacturaCliente(cli, False))
        frm.txtCodigoProducto.Text = Datos.NuevoProductoStk(1000).id
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.txtCodigoProducto, {New KeyPressEventArgs(ChrW(13))})
        Return frm
    End Function

    Private Shared Function Venta(cli As cliente, ParamArray lineas() As factura_linea) As ClsFacturaVta
        Dim cls As New ClsFacturaVta
        cls.Factura.Cliente = cli
        cls.Factura.lst_FacturaLinea.AddRange(lineas)
        Return cls
    End Function

    ''' <summary>Saves the sale as the screen does (type X, next number of point of sale 1), paid with pago.</summary>
    Private Shared Function Guardar(cls As ClsFacturaVta, pago As pago) As factura
        With cls.Factura
            .tipo_factura = "VENTA" : .tipo = "X" : .fecha = Date.Today : .pto_vta_id = 1 : .sucursal_id = 1 : .usuario_id = 1
            .nro_factura = "0001-" & CerosAIzq(.ReturnLastNro(1, "X", .conciliado, 1), 8)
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
    Public Sub OrdenDeReparacionGuardaSuLineaDeComunicacion()
        Dim cli = Datos.NuevoCliente()
        Dim com As New comunicacion With {.entidad_id = cli.id}
        com.Insert(Nothing, Nothing)
        Dim cl As New comunicacion_linea With {.comunicacion_id = com.id}
        cl.Insert(Nothing, Nothing)
        Dim ord As New orden With {.nro_orden = "OR-" & cli.id, .entidad_id = cli.id}
        ord.Insert(Nothing, Nothing)
        Call (New orden_linea With {.orden_id = ord.id, .comunicacion_linea_id = cl.id, .descripcion = "RELOJ", .precio = 800}).Insert(Nothing, Nothing)
        Dim cls As New ClsFacturaVta With {.Orden = ord}
        cls.CargarFactura(False)
        Dim f = Guardar(cls, New pago With {.forma_pago_id = 1, .importe = 800})
        Assert.Equal(ord.nro_orden & "|" & com.id, Sesion.Valor("SELECT CONCAT(l.observaciones, '|', l.comunicacion_id) FROM factura f JOIN comunicacion_linea l ON l.id = f.comunicacion_linea_id WHERE f.id = ?p0", f.id))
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
        Dim sena = Venta(cli, Linea(1000, CInt(parametro.GetValor("SERVICIO SENA"))))
        sena.Factura.conciliado = True
        Guardar(sena, New pago With {.forma_pago_id = 1, .importe = 1000})

        Dim ofrecidos As New List(Of Integer)
        For i = 1 To 2
            Dim frm = Pantalla1000(cli)
            frm.btnEliminarPago.PerformClick()
            Dialogos.Al(Of modTesoreria.DlgAnticiposCliente)(Function(f) True, Sub(f)
                                                                                 Dim g = CType(C(f, "dgvAnticipos"), DataGridView)
                                                                                 ofrecidos.Add(g.Rows.Count)
                                                                                 If g.Rows.Count > 0 Then g.Rows(0).Cells(0).Value = True
                                                                                 CType(If(g.Rows.Count > 0, C(f, "btnAceptar"), f.CancelButton), Button).PerformClick()
                                                                             End Sub)
            frm.btnBuscarAnticipo.PerformClick()
            frm.btnGuardar.PerformClick()
        Next
        Assert.Equal({1, 0}, ofrecidos)
        Assert.Equal(-1000D, CDec(Sesion.Valor("SELECT SUM(p.importe) FROM factura f JOIN pago p ON p.factura_id = f.id WHERE f.entidad_id = ?p0 AND f.tipo_factura = 'NOTA DE CREDITO'", cli.id)))
    End Sub

    <Fact>
    Public Sub RefinanciarLaSegundaCuotaDeUnComprobante()
        Dim cli = Datos.NuevoCliente()
        Dim ctacte = Function(importe As Decimal, cuotas As Integer) New pago With {.forma_pago_id = 2, .importe = importe, .PagoCtaCte = New pago_ctacte With {.cuotas = cuotas, .vencimiento = Date.Today}}
        Dim v = Guardar(Venta(cli, Linea(1000)), ctacte(1000, 2))
        For cuota = 1 To 2
            Dim cls = Venta(cli)
            Dim cob As New ClsCobranzas With {.Cliente = cli, .Factura = cls.Factura}
            cob.AgregarCuotasAFactura(cob.FillListByEstadoCuenta(cli.id, Date.MinValue, Date.MinValue).FindAll(Function(d) d.comprobante = v.nro_factura AndAlso d.cuota = cuota), cls.FacturaLinea)
            Guardar(cls, ctacte(500, 1))
        Next
        Assert.Equal(2, CInt(Sesion.Valor("SELECT COUNT(*) FROM factura WHERE entidad_id = ?p0 AND tipo_factura = 'NOTA DE CREDITO'", cli.id)))
    End Sub

    <Fact>
    Public Sub ComprobanteNoConciliadoSeVeAntesDeCerrar()
        Dim cli = Datos.NuevoCliente()
        Dim frm = Pantalla1000(cli)
        Dialogos.Al(Of modTesoreria.FrmPago)(Function(f) True, Sub(f)
                                                                   CType(C(f, "txtImporte"), TextBox).Text = "1000"
                                                                   CType(C(f, "btnAceptar"), Button).PerformClick()
                                                               End Sub)
        frm.btnModificarPago.PerformClick()
        frm.btnGuardar.PerformClick()
        Assert.True(frm.IsDisposed)
        Assert.Contains("Nro. " & CStr(Sesion.Valor("SELECT nro_factura FROM factura WHERE entidad_id = ?p0", cli.id)), Reportes.Single)
    End Sub

    <Fact>
    Public Sub PrefacturaNuevaTieneSusLineasUnaVez()
        Dim cli = Datos.NuevoCliente()
        Dim cls = Venta(cli, Linea(1000), Linea(500))
        cls.Prefactura = New prefactura With {.Cliente = cli, .nro_prefactura = "1", .fecha = Date.Today, .usuario_id = 1, .sucursal_id = 1, .tipo_factura = "VENTA"}
        cls.IniciarTrn()
        cls.PersistirPrefactura(False)
        cls.gettrn.Commit()
        Assert.Equal(1500D, cls.Prefactura.v_Total)
    End Sub

    <Fact>
    Public Sub PdfElectronicoImprimeLasObservaciones()
        Dim pto As New pto_vta With {.nro = New Random().Next(1000, 9999), .nombre = "PV FE", .sucursal_id = 1, .tipos_fact_comprobantes = "TIPO_FACTURA=E;IMPRIMIR_OBSERVACIONES=SI"}
        pto.Insert(Nothing, Nothing)
        Call (New pto_vta_fiscal With {.pto_vta_id = pto.id, .modelo = "WS"}).Insert(Nothing, Nothing)
        ClsEnumerados.Instancia.lstPtoVta = Nothing
        Dim cls = Venta(Datos.NuevoCliente(), Linea(100))
        cls.Factura.observacion = "ENTREGAR EN CASA"
        Dim f = Guardar(cls, New pago With {.forma_pago_id = 1, .importe = 100})
        Dim g As New DataGridView With {.SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False,
                                        .BindingContext = New BindingContext, .DataSource = New List(Of factura) From {f}}
        g.SelectAll()
        cls.ImprimirFacturas(cls.ImrimirFacturasActualizarPtoVenta(g, pto, False), pto, "")
        Dim pdf = Path.Combine(parametro.GetValor("CARPETA PDF FACTURAS ELECTRONICAS"), "FACTURA_" & f.tipo & "_" & f.nro_factura & ".pdf")
        Dim pagina = PdfReader.Open(pdf, PdfDocumentOpenMode.Import).Pages(0)
        Assert.Contains("ENTREGAR EN CASA", Text.Encoding.ASCII.GetString(pagina.Contents.CreateSingleContent.Stream.UnfilteredValue))
    End Sub

End Class
