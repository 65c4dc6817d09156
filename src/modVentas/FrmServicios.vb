Imports modEntities

''' <summary>Picks a service (servicio rows). OK leaves the chosen servicio in Tag.</summary>
Public Class FrmServicios
    Inherits Form

    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly dgvServicios As New DataGridView
    Private ReadOnly btnAceptar As New Button
    Private ReadOnly btnCancelar As New Button
    ''' <summary>
    ''' Holds the services that pass tipo and tipoExcluido, read once here. Filtrar narrows this
    ''' list in memory and never queries again.
    ''' </summary>
    Private ReadOnly lstServicios As List(Of servicio)

    ''' <param name="filtro">Text the list starts filtered by (descripcion).</param>
    ''' <param name="conciliado">When False the VAT column is hidden (non-conciliated invoices carry no VAT).</param>
    ''' <param name="tipo">When not empty, only services of this tipo are listed.</param>
    ''' <param name="tipoExcluido">When not empty, services of this tipo are left out.</param>
    Public Sub New(sesion As ClsVariablesSesion, filtro As String, conciliado As Boolean, tipo As String, tipoExcluido As String)
        Text = "Servicios"
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        ClientSize = New Size(560, 380)

        ' The empty condition lists every servicio row. Sorting once here keeps every filtered
        ' view in descripcion order.
        lstServicios = dbTABLAS.Listar(Of servicio)("").OrderBy(Function(s) s.descripcion).ToList
        ' Both tipo filters ignore case and can apply together; when tipo equals tipoExcluido, the
        ' list ends empty.
        If Not String.IsNullOrEmpty(tipo) Then lstServicios = lstServicios.FindAll(Function(s) s.tipo.Equals(tipo, StringComparison.OrdinalIgnoreCase))
        If Not String.IsNullOrEmpty(tipoExcluido) Then lstServicios = lstServicios.FindAll(Function(s) Not s.tipo.Equals(tipoExcluido, StringComparison.OrdinalIgnoreCase))

        Dim lblBuscar As New Label With {.Text = "Buscar:", .AutoSize = True, .Location = New Point(12, 15)}
        With txtBuscar
            .Location = New Point(65, 12)
            .Size = New Size(483, 20)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            ' A Nothing filtro becomes empty text. Setting Text here runs before the TextChanged
            ' handler is attached, so the final Filtrar call applies it.
            .Text = If(filtro, "")
        End With
        With dgvServicios
            .Location = New Point(12, 40)
            .Size = New Size(536, 292)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            ' Columns bind to servicio properties through DataPropertyName; turning off
            ' AutoGenerateColumns keeps the other properties out of the grid.
            .AutoGenerateColumns = False
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "descripcion", .HeaderText = "Descripción", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            .Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "tipo", .HeaderText = "Tipo", .Width = 110})
            .Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "importe", .HeaderText = "Importe", .Width = 90})
            ' The IVA column exists in every case and is only hidden when conciliado is False.
            .Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "iva", .HeaderText = "IVA %", .Width = 60, .Visible = conciliado})
        End With
        With btnAceptar
            .Text = "Aceptar"
            .Location = New Point(392, 342)
            .Size = New Size(75, 26)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        End With
        With btnCancelar
            .Text = "Cancelar"
            .DialogResult = DialogResult.Cancel
            .Location = New Point(473, 342)
            .Size = New Size(75, 26)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        End With
        ' Each change to the search text rebinds the grid.
        AddHandler txtBuscar.TextChanged, Sub() Filtrar()
        AddHandler btnAceptar.Click, Sub() Aceptar()
        AddHandler dgvServicios.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Aceptar()
        Controls.AddRange(New Control() {lblBuscar, txtBuscar, dgvServicios, btnAceptar, btnCancelar})
        CancelButton = btnCancelar
        Filtrar()
    End Sub

    Private Sub Filtrar()
        Dim texto = txtBuscar.Text.Trim.ToUpper
        ' The match ignores case because both sides are upper-cased, and empty text keeps every
        ' service. For example, "flet" becomes "FLET" and matches "FLETE LOCAL". FindAll returns a
        ' new list each time, so each keystroke gives the grid a new DataSource.
        dgvServicios.DataSource = lstServicios.FindAll(Function(s) texto = "" OrElse s.descripcion.ToUpper.Contains(texto))
    End Sub

    Private Sub Aceptar()
        If dgvServicios.CurrentRow Is Nothing Then
            MessageBox.Show("Seleccione un servicio.", "Servicios", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' DataBoundItem is the servicio object from the bound list, so Tag holds the same instance
        ' that was loaded in the constructor.
        Tag = CType(dgvServicios.CurrentRow.DataBoundItem, servicio)
        DialogResult = DialogResult.OK
    End Sub

End Class
