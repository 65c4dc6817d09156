Imports System.IO
Imports modEntities
Imports modFunciones
Imports Xunit

''' <summary>Printing invoices: selection by payment and date, renumbering to a plain or an electronic point of
''' sale (authorization stand-in), the pre-printed preview and the PDFs.</summary>
Public Class ImpresionTests

    ''' <summary>
    ''' Point-of-sale numbers are drawn from 1000 to 9998 (Next excludes its upper bound), so each
    ''' test's points of sale normally get distinct numbers.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random

    Private Shared Function NuevoPtoVta(tipos As String, Optional fiscal As Boolean = False) As pto_vta
        ' There is no constructor here, so the session is opened for each point of sale created.
        Sesion.Abrir()
        ' tipos holds KEY=VALUE pairs separated by ";", as used below: TIPO_FACTURA=E and
        ' IMPRIMIR_OBSERVACIONES=SI.
        Dim p As New pto_vta With {.nro = Azar.Next(1000, 9999), .nombre = "PV PRUEBA", .sucursal_id = 1, .tipos_fact_comprobantes = tipos}
        p.Insert(Nothing, Nothing)
        If fiscal Then
            ' The fiscal row with modelo "WS"; a TIPO_FACTURA=E point without it is refused in the
            ' last test.
            Dim pf As New pto_vta_fiscal With {.pto_vta_id = p.id, .modelo = "WS"}
            pf.Insert(Nothing, Nothing)
        End If
        ' The cached list is set to Nothing after the insert so it is not kept as it was before
        ' the new point of sale.
        ClsEnumerados.Instancia.lstPtoVta = Nothing
        Return p
    End Function

    ''' <summary>A non-conciliated sale of one line, one payment and its journal entry, numbered in pto.</summary>
    Private Shared Function NuevaFactura(pto As pto_vta, fecha As Date, formaPago As Integer, precio As Decimal, Optional cae As String = "") As factura
        Dim cli = Datos.NuevoCliente()
        Dim f As New factura With {.tipo_factura = "VENTA", .tipo = "X", .fecha = fecha, .entidad_id = cli.id, .usuario_id = 1, .sucursal_id = 1, .pto_vta_id = pto.id, .observacion = "OBS " & cli.id}
        ' The point's number padded to four digits, a dash, and the next number padded to eight;
        ' for example, 1234 and 7 give "1234-00000007".
        f.nro_factura = CerosAIzq(pto.nro, 4) & "-" & CerosAIzq(f.ReturnLastNro(1, "X", False, pto.id), 8)
        If cae <> "" Then f.setAdicional("fe_cae", cae)
        f.Insert(Nothing, Nothing)
        Dim l As New factura_linea With {.factura_id = f.id, .cantidad = 1, .precio = precio, .iva = 21, .descripcion = "ITEM", .moneda_id = 1}
        l.Insert(Nothing, Nothing)
        Dim p As New pago With {.factura_id = f.id, .forma_pago_id = formaPago, .importe = precio}
        p.Insert(Nothing, Nothing)
        ' The journal row names the invoice by number. Asiento reads it back by customer, which
        ' works because every invoice here has its own customer.
        Dim ld As New libro_diario With {.entidad_id = cli.id, .comprobante = f.nro_factura, .debe = precio, .fecha = fecha, .moneda_id = 1}
        ld.Insert(Nothing, Nothing)
        Return f
    End Function

    ''' <summary>The screen's grid with every invoice selected.</summary>
    Private Shared Function Grilla(lista As IEnumerable(Of factura)) As DataGridView
        ' A BindingContext lets the DataSource bind without a form, and with FullRowSelect,
        ' SelectAll selects every invoice row. No blank new row is added.
        Dim g As New DataGridView With {.SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False,
                                        .BindingContext = New BindingContext, .DataSource = lista.ToList}
        g.SelectAll()
        Return g
    End Function

    Private Shared Function Nro(f As factura) As String
        Return CStr(Sesion.Valor("SELECT nro_factura FROM factura WHERE id = ?p0", f.id))
    End Function

    Private Shared Function Asiento(f As factura) As String
        Return CStr(Sesion.Valor("SELECT comprobante FROM libro_diario WHERE entidad_id = ?p0", f.entidad_id))
    End Function

    <Fact>
    Public Sub SeleccionaYRenumeraElectronicasConCAEYGuardaPDF()
        Dim origen = NuevoPtoVta("")
        Dim fe = NuevoPtoVta("TIPO_FACTURA=E;IMPRIMIR_OBSERVACIONES=SI", True)
        Dim hoy = Date.Today
        Dim f1 = NuevaFactura(origen, hoy, 1, 100)
        NuevaFactura(origen, hoy, 3, 50)
        NuevaFactura(origen, hoy.AddDays(-10), 1, 70)
        Dim f2 = NuevaFactura(origen, hoy, 1, 30)
        Dim cls As New ClsFacturaVta
        Dim bgs As New BindingSource With {.DataSource = New List(Of forma_pago) From {New forma_pago With {.id = 1, .v_Seleccionada = True}, New forma_pago With {.id = 3}}}
        ' Only forma 1 is ticked, and the dates run from yesterday to today, so the forma 3
        ' invoice and the one ten days old are left out; only f1 and f2 remain.
        cls.CargarFacturasAImprimir(hoy.AddDays(-1), hoy, cls.ArmarListaFormaPago(bgs), "VENTA", 1, origen.id)
        Assert.Equal({f1.id, f2.id}, cls.lst_Factura.Select(Function(f) f.id))

        Dim lista = cls.ImrimirFacturasActualizarPtoVenta(Grilla(cls.lst_Factura), fe, False)
        Dim n1 = Nro(f1), n2 = Nro(f2)
        Assert.StartsWith(CerosAIzq(fe.nro, 4) & "-", n1)
        ' Substring(5) skips the "NNNN-" prefix, so f2's number must be f1's plus one.
        Assert.Equal(CInt(n1.Substring(5)) + 1, CInt(n2.Substring(5)))
        Assert.Equal(n1, Asiento(f1))
        Dim g As New factura
        g.FillByfactura(f1.id, Nothing)
        Assert.Equal(fe.id, g.pto_vta_id)
        ' Moving to the electronic point also changes the type to C and stores a 14-digit CAE and
        ' its due date.
        Assert.Equal("C", g.tipo)
        Assert.Matches("^\d{14}$", g.getAdicional("fe_cae"))
        Assert.NotEqual("", g.getAdicional("fe_vto_cae"))

        Dim carpeta = Path.Combine(Path.GetTempPath, "facturas_pdf")
        ' The parameter row is then set to a folder under the temp path, so the PDFs land where
        ' the test reads them.
        parametro.GetValor("CARPETA PDF FACTURAS ELECTRONICAS", carpeta, "")
        Sesion.Valor("UPDATE parametro SET valor = ?p0 WHERE nombre = 'CARPETA PDF FACTURAS ELECTRONICAS'", carpeta)
        cls.ImprimirFacturas(lista, fe, "")
        For Each n In {n1, n2}
            ' Each PDF is named FACTURA_C_ followed by the new number and starts with the %PDF
            ' header.
            Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(carpeta, "FACTURA_C_" & n & ".pdf")))
        Next
        ' The point of sale prints the observations.
        Dim pagina = PdfSharp.Pdf.IO.PdfReader.Open(Path.Combine(carpeta, "FACTURA_C_" & n1 & ".pdf"), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).Pages(0)
        ' The first page's content stream is read as ASCII to find the observation text.
        Assert.Contains(f1.observacion, Text.Encoding.ASCII.GetString(pagina.Contents.CreateSingleContent.Stream.UnfilteredValue))
    End Sub

    <Fact>
    Public Sub RenumeraEnPuntoDeVentaComunYMuestraElPreimpreso()
        Dim origen = NuevoPtoVta("")
        Dim destino = NuevoPtoVta("IMPRIMIR_OBSERVACIONES=SI")
        Dim f1 = NuevaFactura(origen, Date.Today, 1, 100)
        Dim f2 = NuevaFactura(origen, Date.Today, 1, 40)
        ' f2 gets a second line of 3 × 10, making its total 40 + 30 = 70.
        Call New factura_linea With {.factura_id = f2.id, .cantidad = 3, .precio = 10, .descripcion = "OTRO", .moneda_id = 1}.Insert(Nothing, Nothing)
        Dim viejo = f1.nro_factura
        Dim cls As New ClsFacturaVta
        ' Although the grid lists f2 first, f1 takes number 1 on the new point of sale.
        Dim lista = cls.ImrimirFacturasActualizarPtoVenta(Grilla({f2, f1}), destino, True)
        ' Each invoice prints as one line of its whole amount.
        Assert.Equal({100D, 70D}, {f1, f2}.Select(Function(f) lista.Single(Function(x) x.id = f.id).lst_FacturaLinea.Single.precio))
        Dim pre = CerosAIzq(destino.nro, 4) & "-"
        Assert.Equal(pre & "00000001", Nro(f1))
        Assert.Equal(pre & "00000002", Nro(f2))
        Assert.Equal(pre & "00000001", Asiento(f1))
        Dim lg = Sesion.Valor("SELECT CONCAT(log, '|', adicionales) FROM log WHERE accion = 'ACTUALIZAR PTO VTA' AND registro_id = ?p0", f1.id)
        ' The log records the old and new type and number, plus nro_anterior with the old number.
        Assert.Contains("(X)" & viejo & " -> (C)" & pre & "00000001", lg)
        Assert.Contains("nro_anterior=" & viejo, lg)

        cls.ImprimirFacturas(lista, destino, "")
        ' The most recently opened report form holds the preview; its text must list the invoices
        ' in number order and include the observation.
        Dim frm = Application.OpenForms.OfType(Of modReportes.FrmConsultaReports).Last
        Dim texto = frm.ReportViewer1.Controls(0).Text
        frm.Close()
        Assert.True(texto.IndexOf(pre & "00000001") < texto.IndexOf(pre & "00000002"))
        Assert.Contains(f1.observacion, texto)
    End Sub

    <Fact>
    Public Sub RechazoOFacturaConCAEDetienenLaCorrida()
        Dim origen = NuevoPtoVta("")
        Dim fe = NuevoPtoVta("TIPO_FACTURA=E", True)
        Dim cls As New ClsFacturaVta
        ' The authorization refuses a zero total: the invoice keeps its number.
        Dim cero = NuevaFactura(origen, Date.Today, 1, 0)
        Dim viejo = cero.nro_factura
        ' The run stops with a message about the total, and the invoice keeps its old number.
        Dim ex = Assert.Throws(Of Exception)(Sub() cls.ImrimirFacturasActualizarPtoVenta(Grilla({cero}), fe, False))
        Assert.Contains("importe total", ex.Message)
        Assert.Equal(viejo, Nro(cero))
        ' An invoice that already has a CAE stops the run before the next one.
        Dim conCae = NuevaFactura(origen, Date.Today, 1, 10, "12345678901234")
        Dim otra = NuevaFactura(origen, Date.Today, 1, 10)
        viejo = otra.nro_factura
        ' The error names the invoice that already has a CAE, and otra, ahead of it in the grid,
        ' still keeps its old number.
        ex = Assert.Throws(Of Exception)(Sub() cls.ImrimirFacturasActualizarPtoVenta(Grilla({otra, conCae}), fe, False))
        Assert.Contains(conCae.nro_factura, ex.Message)
        Assert.Equal(viejo, Nro(otra))
        ' A point of sale without its fiscal row is refused.
        ex = Assert.Throws(Of Exception)(Sub() cls.ImrimirFacturasActualizarPtoVenta(Grilla({otra}), NuevoPtoVta("TIPO_FACTURA=E"), False))
        Assert.Contains("pto_vta_fiscal", ex.Message)
        Assert.Equal(viejo, Nro(otra))
    End Sub

End Class
