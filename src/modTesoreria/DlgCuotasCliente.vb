Imports modEntities
Imports modFunciones
''' <summary>
''' The customer's open current-account instalments (libro_diario.FillListDeudas), less those already on the
''' invoice (the blacklist); the user picks several. OK → Tag = List(Of libro_diario).
''' </summary>
Public Class DlgCuotasCliente
    Inherits Form

    Private ReadOnly lblCliente As New Label
    Private WithEvents dgvCuotas As New DataGridView
    ''' <summary>
    ''' Shows how many instalments are checked and what they add up to; dgvCuotas_CellValueChanged
    ''' fills it, and it stays empty while nothing is checked.
    ''' </summary>
    Private ReadOnly lblTotal As New Label
    Private WithEvents btnAceptar As New Button
    Private WithEvents btnCancelar As New Button
    Private ReadOnly colSel As New DataGridViewCheckBoxColumn With {.HeaderText = "Sel", .Width = 40}

    ''' <param name="blacklist">Instalments already taken: never offered (matched by id).</param>
    ''' <param name="conciliado">The invoice's conciliation, kept for the callers' signature.</param>
    Public Sub New(sesion As ClsVariablesSesion, cli As cliente, blacklist As List(Of libro_diario), multiple As Boolean, b5 As Boolean, b6 As Boolean, conciliado As Boolean)
        ' The form is built before the customer check, so the early Return below still leaves a
        ' complete, empty dialog with only the message.
        Armar()
        If cli Is Nothing OrElse cli.id = 0 Then
            lblCliente.Text = "No hay un cliente seleccionado."
            Return
        End If
        lblCliente.Text = "Cuotas pendientes de " & cli.ApeyNom

        ' A Nothing blacklist counts as empty; null entries and unsaved ones (id 0) are dropped
        ' and repeated ids collapse, so negras holds only real ids.
        Dim negras = If(blacklist, New List(Of libro_diario)).Where(Function(x) x IsNot Nothing AndAlso x.id > 0).Select(Function(x) x.id).Distinct.ToList
        ' The customer's entidad_id when set, otherwise its own id; DlgAnticiposCliente picks the
        ' entity by the same rule.
        Dim entidad_id = If(cli.entidad_id > 0, cli.entidad_id, cli.id)
        ' The connection comes from the session singleton, not from the sesion argument; the
        ' blacklist is passed here and also filtered again on the next line, so a blacklisted id
        ' is never shown whatever the call returns.
        Dim cuotas = libro_diario.FillListDeudas(ClsVariablesSesion.Instancia.getConn, Date.MinValue, Date.MinValue, entidad_id, negras)
        For Each ld In cuotas.Where(Function(x) Not negras.Contains(x.id))
            ' Values follow the column order; the instalment reads "cuota/cuotas" (cuota 2 of 6 →
            ' "2/6") or just "2" when cuotas is 0, and an unset due date shows blank.
            Dim i = dgvCuotas.Rows.Add(False, ld.comprobante, ld.cuota & If(ld.cuotas > 0, "/" & ld.cuotas, ""),
                                       If(ld.vencimiento = Date.MinValue, "", ld.vencimiento.ToString("dd/MM/yyyy")), ld.v_Importe.ToString("N2"))
            ' FilasMarcadas reads the selection back from this Tag, so each row must carry its
            ' libro_diario.
            dgvCuotas.Rows(i).Tag = ld
        Next
        If dgvCuotas.Rows.Count = 0 Then lblCliente.Text &= ": no tiene cuotas pendientes."
    End Sub

    Private Sub Armar()
        Text = "Cuotas del cliente"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(560, 360)
        MinimizeBox = False

        lblCliente.SetBounds(10, 8, 540, 20)
        With dgvCuotas
            .SetBounds(10, 32, 540, 280)
            .Columns.Add(colSel)
            .Columns.Add("comprobante", "Comprobante")
            .Columns.Add("cuota", "Cuota")
            .Columns.Add("vencimiento", "Vencimiento")
            .Columns.Add("saldo", "Saldo")
        End With
        ArmarGrillaSeleccion(dgvCuotas, colSel)
        lblTotal.SetBounds(10, 328, 300, 20)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnAceptar.SetBounds(394, 324, 75, 26)
        btnAceptar.Text = "Aceptar"
        btnCancelar.SetBounds(475, 324, 75, 26)
        btnCancelar.Text = "Cancelar"
        btnAceptar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancelar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({lblCliente, dgvCuotas, lblTotal, btnAceptar, btnCancelar})
        CancelButton = btnCancelar
    End Sub

    Private Sub dgvCuotas_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvCuotas.CellValueChanged
        ' The header row (RowIndex -1) and edits outside the check column are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> colSel.Index Then Return
        Dim sel = FilasMarcadas(Of libro_diario)(dgvCuotas, colSel)
        ' Two checked instalments of 100.50 and 200 give "2 cuota(s): 300.50" in the current
        ' culture's N2 format.
        lblTotal.Text = If(sel.Count = 0, "", sel.Count & " cuota(s): " & sel.Sum(Function(x) x.v_Importe).ToString("N2"))
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        ' Commits a check box still in edit mode, so the last click counts in the selection.
        dgvCuotas.EndEdit()
        Dim sel = FilasMarcadas(Of libro_diario)(dgvCuotas, colSel)
        If sel.Count = 0 Then
            MessageBox.Show("Seleccione al menos una cuota.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The caller reads the List(Of libro_diario) from Tag once the dialog returns OK.
        Tag = sel
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
