Imports modEntities

''' <summary>
''' Picks a promotion line among the current promotions of a product, or of the whole invoice.
''' OK leaves the chosen promocion_linea in Tag.
''' </summary>
Public Class DlgPromocion
    Inherits Form

    ''' <summary>
    ''' The grid is the only store of the choices: each row's Tag carries its promocion_linea, and
    ''' Aceptar reads it back from the current row.
    ''' </summary>
    Private ReadOnly dgvPromociones As New DataGridView
    Private ReadOnly btnAceptar As New Button
    Private ReadOnly btnCancelar As New Button

    ''' <summary>Promotions of the product; the discount shown is on precio.</summary>
    Public Sub New(producto_id As Integer, precio As Decimal)
        ' The product's id becomes the producto_id filter for the promocion query in Armar.
        Armar("Promociones del producto", producto_id, precio)
    End Sub

    ''' <summary>Promotions on the whole invoice; the discount shown is on total.</summary>
    Public Sub New(cli As cliente, total As Decimal)
        ' Invoice-wide promotions are looked up with producto_id 0. The customer's AyN is added to
        ' the title only for a customer with a positive id, so a Nothing customer gives the bare
        ' title.
        Armar("Promociones de la factura" & If(cli IsNot Nothing AndAlso cli.id > 0, " - " & cli.AyN, ""), 0, total)
    End Sub

    Private Sub Armar(titulo As String, producto_id As Integer, base As Decimal)
        Text = titulo
        StartPosition = FormStartPosition.CenterScreen
        MinimizeBox = False
        ClientSize = New Size(520, 300)

        With dgvPromociones
            .Location = New Point(12, 12)
            .Size = New Size(496, 244)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .RowHeadersVisible = False
            .Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Promoción", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            .Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Tipo", .Width = 90})
            .Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Descuento", .Width = 80})
            .Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Importe", .Width = 90})
        End With
        With btnAceptar
            .Text = "Aceptar"
            .Location = New Point(352, 264)
            .Size = New Size(75, 26)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        End With
        With btnCancelar
            .Text = "Cancelar"
            .DialogResult = DialogResult.Cancel
            .Location = New Point(433, 264)
            .Size = New Size(75, 26)
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        End With
        AddHandler btnAceptar.Click, Sub() Aceptar()
        ' A double-click on a header cell comes with RowIndex -1 and is ignored, so only data rows
        ' accept.
        AddHandler dgvPromociones.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Aceptar()
        Controls.AddRange(New Control() {dgvPromociones, btnAceptar, btnCancelar})
        ' Esc and Cancelar close with Cancel and leave Tag unset. The OK button has no
        ' DialogResult because Aceptar sets it only after a row is found.
        CancelButton = btnCancelar

        Dim hoy = ClsMain.FechaHoy
        ' Only promotions valid today are kept. A NULL fecha_desde or fecha_hasta leaves that side
        ' open, both bounds are inclusive, and ?p1 is the same FechaHoy on both sides.
        Dim promociones = dbTABLAS.Listar(Of promocion)("producto_id = ?p0 AND (fecha_desde IS NULL OR fecha_desde <= ?p1) AND (fecha_hasta IS NULL OR fecha_hasta >= ?p1)", producto_id, hoy)
        ' The lines of every matching promotion are fetched by promocion_id and listed by
        ' descripcion. When no promotion matches, the grid stays empty.
        For Each pl In dbTABLAS.ListarPorIds(Of promocion_linea)(promociones.Select(Function(p) p.id), "promocion_id").OrderBy(Function(x) x.descripcion)
            ' For a PORCENTAJE line, descuento is a percentage of base rounded to 2 decimals, so
            ' base 250 with descuento 10 shows 25.00. Any other tipo shows descuento itself as the
            ' amount.
            Dim importe As Decimal = If(pl.tipo = "PORCENTAJE", Math.Round(base * pl.descuento / 100, 2), pl.descuento)
            Dim i = dgvPromociones.Rows.Add(pl.descripcion, pl.tipo, pl.descuento, importe.ToString("N2"))
            dgvPromociones.Rows(i).Tag = pl
        Next
    End Sub

    Private Sub Aceptar()
        ' With an empty grid there is no current row, so the message shows and the dialog stays
        ' open.
        If dgvPromociones.CurrentRow Is Nothing Then
            MessageBox.Show("Seleccione una promoción.", "Promociones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Tag = CType(dgvPromociones.CurrentRow.Tag, promocion_linea)
        DialogResult = DialogResult.OK
    End Sub

End Class
