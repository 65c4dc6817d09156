Imports modEntities
''' <summary>Shows the components of a combo: product code, description and quantity.</summary>
Public Class AboutCombo
    Inherits Form

    Private ReadOnly lblCombo As New Label
    Private ReadOnly dgvComponentes As New DataGridView
    Private WithEvents btnCerrar As New Button

    ''' <summary>
    ''' Builds the form and fills it at once from the combo; nothing is read again after it opens.
    ''' </summary>
    Public Sub New(sesion As ClsVariablesSesion, c As combo)
        Text = "Componentes del combo"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(520, 320)
        MinimizeBox = False

        lblCombo.SetBounds(10, 8, 500, 20)
        With dgvComponentes
            .SetBounds(10, 32, 500, 240)
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .Columns.Add("codigo", "Código")
            .Columns.Add("descripcion", "Descripción")
            .Columns.Add("cantidad", "Cantidad")
            ' The description column gets 2.5 times the default fill weight of 100, so it takes
            ' most of the width.
            .Columns("descripcion").FillWeight = 250
        End With
        btnCerrar.SetBounds(435, 284, 75, 26)
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCerrar.Text = "Cerrar"
        Controls.AddRange({lblCombo, dgvComponentes, btnCerrar})
        ' Escape presses Cerrar, whose handler closes the form.
        CancelButton = btnCerrar

        ' Without a saved combo (Nothing or id 0) only this message shows and the grid stays
        ' empty.
        If c Is Nothing OrElse c.id = 0 Then
            lblCombo.Text = "El producto no tiene componentes cargados."
            Return
        End If
        Dim prod As New producto
        ' prod is filled only for a positive producto_id; otherwise the label uses a fresh
        ' producto.
        If c.producto_id > 0 Then prod.Llenar(c.producto_id)
        lblCombo.Text = "Combo: " & prod.vCodDesc
        For Each comp In c.lst_ComboProducto
            ' Quantities drop trailing zeros: 2.50 shows as "2.5", 3 as "3".
            dgvComponentes.Rows.Add(comp.Producto.cod_bar, comp.Producto.descripcion, comp.cantidad.ToString("0.##"))
        Next
        ' A saved combo with no components still shows its name, marked "(sin componentes)".
        If c.lst_ComboProducto.Count = 0 Then lblCombo.Text &= " (sin componentes)"
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Close()
    End Sub

End Class
