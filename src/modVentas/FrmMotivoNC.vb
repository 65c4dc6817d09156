''' <summary>Asks the reason a product is returned in a credit note. OK leaves the reason (String) in Tag.</summary>
Public Class FrmMotivoNC
    Inherits Form

    ''' <summary>
    ''' The reason is capped at 200 characters; Multiline lets a long reason wrap inside the
    ''' 56-pixel-high box.
    ''' </summary>
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly btnAceptar As New Button
    Private ReadOnly btnCancelar As New Button

    Public Sub New(descripcion As String)
        Text = "Motivo de devolución"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 170)

        ' The label has a fixed size two lines high, so a long description wraps instead of
        ' widening the dialog.
        Dim lblProducto As New Label With {.Text = "Producto: " & descripcion, .AutoSize = False, .Location = New Point(12, 10), .Size = New Size(396, 34)}
        Dim lblMotivo As New Label With {.Text = "Motivo de la devolución:", .AutoSize = True, .Location = New Point(12, 48)}
        With txtMotivo
            .Location = New Point(12, 68)
            .Size = New Size(396, 56)
            .Multiline = True
            .MaxLength = 200
        End With
        With btnAceptar
            .Text = "Aceptar"
            .Location = New Point(252, 134)
            .Size = New Size(75, 26)
        End With
        With btnCancelar
            .Text = "Cancelar"
            .DialogResult = DialogResult.Cancel
            .Location = New Point(333, 134)
            .Size = New Size(75, 26)
        End With
        AddHandler btnAceptar.Click, AddressOf btnAceptar_Click
        Controls.AddRange(New Control() {lblProducto, lblMotivo, txtMotivo, btnAceptar, btnCancelar})
        ' Esc and Cancelar close with Cancel and leave Tag as Nothing.
        CancelButton = btnCancelar
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs)
        ' The reason is trimmed, and an empty reason is also accepted: Tag then holds an empty
        ' string.
        Tag = txtMotivo.Text.Trim
        DialogResult = DialogResult.OK
    End Sub

End Class
