Imports modEntities
Imports modFunciones
''' <summary>
''' The customer's advances ("seña"): the lines of the customer's sales with the service of the "SERVICIO SENA"
''' parameter whose ledger entry (in the invoice's process, on an "APORTE MERCANTIL POR CUENTA DE TERCERO"
''' account) still has credit left. Filtered by VAT (ivatoset: Nothing = all, True = with VAT, False = without)
''' and less the lines already used (excluir, matched by line id or by ledger entry). The user picks several.
''' OK → Tag = List(Of factura_linea): copies of the advance lines with precio = the credit left (VAT included),
''' cantidad 1, v_LibroDiario = the entry (its debe/haber the group's totals, so v_ImporteAcreedor is the credit
''' left) and Factura = the advance's invoice.
''' </summary>
Public Class DlgAnticiposCliente
    Inherits Form

    Private ReadOnly lblCliente As New Label
    Private WithEvents dgvAnticipos As New DataGridView
    Private WithEvents btnAceptar As New Button
    Private WithEvents btnCancelar As New Button
    Private ReadOnly colSel As New DataGridViewCheckBoxColumn With {.HeaderText = "Sel", .Width = 40}

    Public Sub New(cli As cliente, ivatoset As Boolean?, excluir As List(Of factura_linea))
        Armar()
        If cli Is Nothing OrElse cli.id = 0 Then
            lblCliente.Text = "No hay un cliente seleccionado."
            Return
        End If
        lblCliente.Text = "Anticipos de " & cli.ApeyNom
        For Each l In Anticipos(If(cli.entidad_id > 0, cli.entidad_id, cli.id), ivatoset, If(excluir, New List(Of factura_linea)))
            Dim i = dgvAnticipos.Rows.Add(False, l.Factura.nro_factura, If(l.Factura.fecha = Date.MinValue, "", l.Factura.fecha.ToString("dd/MM/yyyy")),
                                          l.descripcion, l.iva.ToString("0.##"), l.precio.ToString("N2"))
            dgvAnticipos.Rows(i).Tag = l
        Next
        If dgvAnticipos.Rows.Count = 0 Then lblCliente.Text &= ": no tiene anticipos disponibles."
    End Sub

    Private Shared Function Anticipos(entidad_id As Integer, ivatoset As Boolean?, excluir As List(Of factura_linea)) As List(Of factura_linea)
        Dim res As New List(Of factura_linea)
        Dim servicioSena As Integer
        If Not Integer.TryParse(If(parametro.GetValor("SERVICIO SENA"), "").Trim, servicioSena) OrElse servicioSena <= 0 Then Return res

        Dim cuentas As New List(Of Integer)
        For Each nombre In {"POST APORTE MERCANTIL POR CUENTA DE TERCERO", "APORTE MERCANTIL POR CUENTA DE TERCERO"}
            Dim valor = parametro.GetValor(nombre)
            If Not String.IsNullOrEmpty(valor) Then
                Dim cix = cix_Cuenta.GetIdCuenta(valor)
                If cix > 0 Then cuentas.Add(cix)
            End If
        Next
        If cuentas.Count = 0 Then Return res

        Dim idsExcluidos = excluir.Where(Function(x) x IsNot Nothing AndAlso x.id > 0).Select(Function(x) x.id).ToList
        Dim asientosExcluidos = excluir.Where(Function(x) x IsNot Nothing AndAlso x.v_LibroDiario.id > 0).Select(Function(x) x.v_LibroDiario.id).ToList

        Dim lineas = dbTABLAS.Listar(Of factura_linea)("servicio_id = ?p0 AND precio > 0 AND factura_id IN (SELECT id FROM factura WHERE entidad_id = ?p1 AND tipo_factura = 'VENTA') ORDER BY factura_id, id",
                                                        servicioSena, entidad_id)
        Dim usados As New HashSet(Of Integer)
        For Each l In lineas
            If idsExcluidos.Contains(l.id) Then Continue For
            If ivatoset.HasValue AndAlso (l.iva > 0) <> ivatoset.Value Then Continue For
            Dim fac = l.Factura
            If fac.proceso_id = 0 Then Continue For

            ' The advance's ledger entry, as the credit note finds it (ClsFacturaVta.5).
            Dim valores As New List(Of Object) From {fac.proceso_id}
            Dim asiento = dbTABLAS.Listar(Of libro_diario)("proceso_id = ?p0 AND capital_cix_id IN (" & dbTABLAS.Marcadores(cuentas, valores) & ") ORDER BY id", valores.ToArray).FirstOrDefault
            If asiento Is Nothing OrElse asientosExcluidos.Contains(asiento.id) OrElse Not usados.Add(asiento.id) Then Continue For

            ' What is left of it: every entry of the same customer, account and voucher.
            Using cmd = dbTABLAS.Comando("SELECT IFNULL(SUM(debe),0), IFNULL(SUM(haber),0) FROM libro_diario WHERE entidad_id = ?p0 AND cuenta_id = ?p1 AND comprobante = ?p2 AND capital_cix_id = ?p3",
                                         Nothing, Nothing, asiento.entidad_id, asiento.cuenta_id, asiento.comprobante, asiento.capital_cix_id)
                Using dr = cmd.ExecuteReader
                    If dr.Read Then
                        asiento.debe = Convert.ToDecimal(dr(0))
                        asiento.haber = Convert.ToDecimal(dr(1))
                    End If
                End Using
            End Using
            Dim disponible = Math.Round(asiento.v_ImporteAcreedor * (100 + l.iva) / 100, 2)
            If disponible <= 0 Then Continue For

            Dim anticipo = l.Clone
            anticipo.Factura = fac
            anticipo.v_LibroDiario = asiento
            anticipo.cantidad = 1
            anticipo.bonificacion = 0
            anticipo.precio = disponible
            res.Add(anticipo)
        Next
        Return res
    End Function

    Private Sub Armar()
        Text = "Anticipos del cliente"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(640, 360)
        MinimizeBox = False

        lblCliente.SetBounds(10, 8, 620, 20)
        With dgvAnticipos
            .SetBounds(10, 32, 620, 280)
            .Columns.Add(colSel)
            .Columns.Add("factura", "Factura")
            .Columns.Add("fecha", "Fecha")
            .Columns.Add("descripcion", "Descripción")
            .Columns.Add("iva", "IVA %")
            .Columns.Add("disponible", "Disponible")
            .Columns("descripcion").FillWeight = 200
        End With
        ArmarGrillaSeleccion(dgvAnticipos, colSel)
        btnAceptar.SetBounds(474, 324, 75, 26)
        btnAceptar.Text = "Aceptar"
        btnCancelar.SetBounds(555, 324, 75, 26)
        btnCancelar.Text = "Cancelar"
        btnAceptar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancelar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({lblCliente, dgvAnticipos, btnAceptar, btnCancelar})
        CancelButton = btnCancelar
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        dgvAnticipos.EndEdit()
        Dim sel = FilasMarcadas(Of factura_linea)(dgvAnticipos, colSel)
        If sel.Count = 0 Then
            MessageBox.Show("Seleccione al menos un anticipo.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Tag = sel
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
