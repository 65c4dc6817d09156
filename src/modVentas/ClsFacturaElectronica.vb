Imports System.IO
Imports modEntities
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

''' <summary>Electronic invoices: writes one PDF per authorized invoice.</summary>
Public Class ClsFacturaElectronica

    ''' <summary>
    ''' Margen is the page margin in points on every side. Renglon is the height of one text line; y
    ''' advances by it.
    ''' </summary>
    Private Const Margen As Double = 40
    Private Const Renglon As Double = 14

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Saves one PDF per invoice (number, date, customer, lines, totals, the observations when the point
    ''' of sale prints them (imprimir_observaciones) and CAE) into the folder named
    ''' by the parametro "CARPETA PDF FACTURAS ELECTRONICAS" (created on first use), named
    ''' FACTURA_B_0003-00000125.pdf (NOTA DE CREDITO_... for a credit note); an existing file is overwritten.
    ''' </summary>
    Public Sub GuardarPDF(lista As List(Of factura), ptoVta As pto_vta)
        ' The second argument names a FacturasPDF folder under the user's Documents as the default
        ' value.
        Dim carpeta As String = parametro.GetValor("CARPETA PDF FACTURAS ELECTRONICAS",
                                                   Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "FacturasPDF"),
                                                   "Carpeta donde se guardan los PDF de las facturas electrónicas")
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(carpeta)
        ' The resolver must be registered before Escribir creates any XFont, because the family
        ' "Fuente Factura" exists only through FuenteDelSistema.
        FuenteDelSistema.Registrar()

        For Each f In lista
            ' Empty parts are dropped. For example, "NOTA DE CREDITO", "B" and "0003-00000125"
            ' give "NOTA DE CREDITO_B_0003-00000125", and the spaces become underscores at save
            ' time.
            Dim nombre = String.Join("_", {Comprobante(f), f.tipo, f.nro_factura}.Where(Function(s) s <> ""))
            ' Characters not allowed in file names become "-", so a "/" in the number cannot point
            ' into a subfolder.
            For Each c In Path.GetInvalidFileNameChars
                nombre = nombre.Replace(c, "-"c)
            Next
            Using doc As New PdfDocument
                doc.Info.Title = Comprobante(f) & " " & f.tipo & " " & f.nro_factura
                Escribir(doc, f, ptoVta)
                doc.Save(Path.Combine(carpeta, nombre.Replace(" ", "_") & ".pdf"))
            End Using
        Next
    End Sub

    ''' <summary>The document's name: FACTURA for a sale, else its tipo_factura (NOTA DE CREDITO...).</summary>
    Private Shared Function Comprobante(f As factura) As String
        ' An empty tipo_factura counts as a sale.
        Return If(f.tipo_factura = "VENTA" OrElse f.tipo_factura = "", "FACTURA", f.tipo_factura)
    End Function

    Private Shared Sub Escribir(doc As PdfDocument, f As factura, ptoVta As pto_vta)
        Dim normal As New XFont(FuenteDelSistema.Familia, 9, XFontStyleEx.Regular)
        Dim negrita As New XFont(FuenteDelSistema.Familia, 9, XFontStyleEx.Bold)
        Dim titulo As New XFont(FuenteDelSistema.Familia, 14, XFontStyleEx.Bold)
        ' Only type A invoices show the IVA % column and the split into neto and IVA.
        Dim discrimina As Boolean = f.tipo = "A"

        Dim pagina = doc.AddPage()
        Dim gfx = XGraphics.FromPdfPage(pagina)
        ' Text is drawn from y - 10, so starting at Margen + 10 puts the first line's top on the
        ' margin.
        Dim y As Double = Margen + 10
        ' ancho is the usable width. Every x passed to texto is measured from the left margin.
        Dim ancho As Double = pagina.Width.Point - 2 * Margen

        ' The lambda captures gfx and y as variables, so after a page break it draws on the new
        ' page at the current y. With alinearDerecha, x is the right edge of a 200-point box;
        ' otherwise the text runs from x to the right margin.
        Dim texto = Sub(s As String, fuente As XFont, x As Double, alinearDerecha As Boolean)
                        If alinearDerecha Then
                            gfx.DrawString(s, fuente, XBrushes.Black, New XRect(Margen + x - 200, y - 10, 200, Renglon), XStringFormats.TopRight)
                        Else
                            gfx.DrawString(s, fuente, XBrushes.Black, New XRect(Margen + x, y - 10, ancho - x, Renglon), XStringFormats.TopLeft)
                        End If
                    End Sub

        ' Header
        texto(ClsVariablesSesion.Instancia.Empresa.nombre, titulo, 0, False)
        texto(Comprobante(f) & " " & f.tipo, titulo, ancho, True)
        y += Renglon * 1.5
        texto("Condición IVA: " & ClsVariablesSesion.Instancia.Empresa.condicion_iva, normal, 0, False)
        texto("Nro.: " & f.nro_factura, negrita, ancho, True)
        y += Renglon
        ' Pads the point of sale to four digits, e.g. 3 becomes 0003.
        texto("Punto de venta: " & ptoVta.nro.ToString("0000"), normal, 0, False)
        texto("Fecha: " & f.fecha.ToString("dd/MM/yyyy"), normal, ancho, True)
        y += Renglon * 1.5

        ' Customer
        Dim cli = f.Cliente
        texto("Cliente: " & cli.AyN, negrita, 0, False)
        y += Renglon
        texto("Documento: " & cli.nro_documento & "   CUIT/CUIL: " & cli.cuil & "   IVA: " & cli.iva, normal, 0, False)
        y += Renglon
        texto("Domicilio: " & cli.domicilio, normal, 0, False)
        y += Renglon
        gfx.DrawLine(XPens.Black, Margen, y, Margen + ancho, y)
        y += Renglon

        ' Lines
        Dim encabezado = Sub()
                             ' Column header, also redrawn at the top of each new page. The
                             ' right-aligned columns end at ancho - 170, ancho - 100, ancho - 60
                             ' (IVA, type A only) and ancho.
                             texto("Cant.", negrita, 0, False)
                             texto("Descripción", negrita, 45, False)
                             texto("P. Unit.", negrita, ancho - 170, True)
                             texto("Bonif.", negrita, ancho - 100, True)
                             If discrimina Then texto("IVA %", negrita, ancho - 60, True)
                             texto("Subtotal", negrita, ancho, True)
                             y += Renglon
                         End Sub
        encabezado()
        ' Lines marked "D" are skipped, here and in the IVA sum below.
        For Each l In f.lst_FacturaLinea.Where(Function(x) x.EstadoFila <> "D"c)
            ' A new page starts when fewer than four lines of space remain above the bottom
            ' margin. The old page's gfx is disposed before the new one is taken.
            If y > pagina.Height.Point - Margen - 4 * Renglon Then
                gfx.Dispose()
                pagina = doc.AddPage()
                gfx = XGraphics.FromPdfPage(pagina)
                y = Margen + 10
                encabezado()
            End If
            Dim desc = l.descripcion
            If desc.Length > 60 Then desc = desc.Substring(0, 60)
            ' "0.##" drops trailing zeros: 2 prints as "2" and 1.5 as "1.5".
            texto(l.cantidad.ToString("0.##"), normal, 0, False)
            texto(desc, normal, 45, False)
            texto(l.precio.ToString("N2"), normal, ancho - 170, True)
            texto(l.bonificacion.ToString("N2"), normal, ancho - 100, True)
            If discrimina Then texto(l.iva.ToString("0.##"), normal, ancho - 60, True)
            texto(l.v_Subtotal.ToString("N2"), normal, ancho, True)
            y += Renglon
        Next
        gfx.DrawLine(XPens.Black, Margen, y, Margen + ancho, y)
        y += Renglon

        ' Totals
        Dim total As Decimal = f.v_TotalFactura
        If discrimina Then
            ' Neto is the total minus the summed line VAT. For example, total 1210 with iva 210
            ' gives neto 1000.
            Dim iva As Decimal = f.lst_FacturaLinea.Where(Function(x) x.EstadoFila <> "D"c).Sum(Function(x) x.vImporteIva)
            texto("Neto gravado: " & (total - iva).ToString("N2"), normal, ancho, True)
            y += Renglon
            texto("IVA: " & iva.ToString("N2"), normal, ancho, True)
            y += Renglon
        End If
        texto("Total: " & total.ToString("N2"), titulo, ancho, True)
        y += Renglon * 2
        ' Observations print only when the adicional is exactly "1" and there is text.
        If f.getAdicional("imprimir_observaciones") = "1" AndAlso f.observacion <> "" Then
            texto("Observaciones: " & f.observacion, normal, 0, False)
            y += Renglon
        End If

        ' Authorization
        texto("CAE: " & f.getAdicional("fe_cae"), negrita, 0, False)
        ' The CAE due date goes right-aligned on the CAE line, only when it is set.
        If f.getAdicional("fe_vto_cae") <> "" Then texto("Vto. CAE: " & f.getAdicional("fe_vto_cae"), normal, ancho, True)
        gfx.Dispose()
    End Sub

    ''' <summary>Serves a TrueType font of the system to PDFsharp (needed where PDFsharp finds none, e.g. under Mono).</summary>
    Private Class FuenteDelSistema
        Implements IFontResolver

        ''' <summary>
        ''' Every font in Escribir asks for this family. ResolveTypeface ignores familyName, so any
        ''' request maps to the files below.
        ''' </summary>
        Public Const Familia As String = "Fuente Factura"
        ''' <summary>
        ''' Candidate paths are tried in order, and the first file that exists is used.
        ''' </summary>
        Private Shared ReadOnly Regular As String() = {"/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf", "C:\Windows\Fonts\arial.ttf"}
        Private Shared ReadOnly Negrita As String() = {"/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf", "C:\Windows\Fonts\arialbd.ttf"}

        Public Shared Sub Registrar()
            ' GlobalFontSettings.FontResolver is process-wide, so a resolver already set is kept.
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FuenteDelSistema
        End Sub

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            ' The bold face is used only when a bold file exists. Otherwise the regular face is
            ' returned with bold simulation on. Italic is always simulated when requested.
            If isBold AndAlso Negrita.Any(AddressOf File.Exists) Then Return New FontResolverInfo("negrita", False, isItalic)
            Return New FontResolverInfo("regular", isBold, isItalic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            ' FirstOrDefault gives Nothing when none of the candidate files exists.
            Dim archivo = If(faceName = "negrita", Negrita, Regular).FirstOrDefault(AddressOf File.Exists)
            If archivo Is Nothing Then Throw New FileNotFoundException("No se encontró una fuente TrueType para el PDF (instale fonts-dejavu-core).")
            Return File.ReadAllBytes(archivo)
        End Function
    End Class

End Class
