Imports modEntities

''' <summary>Edits the customer's main data (name, CUIT, IVA condition, address, phone) and saves them to its
''' entidad row. DialogResult.Yes when saved.</summary>
Public Class FrmAsociado
    Inherits Form

    ''' <summary>
    ''' Held for the form's life; Guardar writes the trimmed fields into it before copying them to
    ''' its Entidad, so the customer and its entidad row end up with the same values.
    ''' </summary>
    Private ReadOnly cli As cliente
    Private ReadOnly txtApeyNom As New TextBox
    Private ReadOnly txtCuil As New TextBox
    Private ReadOnly cbxIva As New ComboBox
    Private ReadOnly txtDomicilio As New TextBox
    Private ReadOnly txtTelefono As New TextBox

    Public Sub New(cli As cliente)
        Me.cli = cli
        Text = "Cliente"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(420, 200)
        ' The combo keeps the default DropDown style, so it is editable: a condition typed by
        ' hand, or one loaded from cli.iva that is not among these four, is still shown and saved
        ' as text.
        cbxIva.Items.AddRange({"RESPONSABLE INSCRIPTO", "MONOTRIBUTO", "EXENTO", "CONSUMIDOR FINAL"})
        ' Fields and titles pair by index, and each row sits 28 px lower; the fourth row (i = 3)
        ' puts its box at y = 12 + 84 = 96 and its label at 99, so the text lines up with the box.
        Dim campos As Control() = {txtApeyNom, txtCuil, cbxIva, txtDomicilio, txtTelefono}
        Dim titulos = {"Apellido y nombre", "CUIT", "Condición IVA", "Domicilio", "Teléfono"}
        For i = 0 To campos.Length - 1
            Controls.Add(New Label With {.Text = titulos(i), .Location = New Point(12, 15 + i * 28), .AutoSize = True})
            campos(i).Location = New Point(130, 12 + i * 28)
            campos(i).Size = New Size(278, 20)
            Controls.Add(campos(i))
        Next
        txtApeyNom.Text = cli.ApeyNom
        txtCuil.Text = cli.cuil
        ' Text rather than SelectedItem, so a stored condition outside the list is still shown.
        cbxIva.Text = cli.iva
        txtDomicilio.Text = cli.domicilio
        txtTelefono.Text = cli.telefono
        Dim btnGuardar As New Button With {.Text = "Guardar", .Location = New Point(252, 162)}
        ' Only Cancelar carries a DialogResult; Guardar has none, so a failed check leaves the
        ' dialog open.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(333, 162), .DialogResult = DialogResult.Cancel}
        AddHandler btnGuardar.Click, AddressOf btnGuardar_Click
        Controls.AddRange({btnGuardar, btnCancelar})
        CancelButton = btnCancelar
    End Sub

    Private Sub btnGuardar_Click(sender As Object, e As EventArgs)
        ' Only the name is required; an empty CUIT, address or phone is saved as an empty string.
        If txtApeyNom.Text.Trim = "" Then
            MessageBox.Show("Ingrese el apellido y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        cli.ApeyNom = txtApeyNom.Text.Trim
        cli.cuil = txtCuil.Text.Trim
        cli.iva = cbxIva.Text.Trim
        cli.domicilio = txtDomicilio.Text.Trim
        cli.telefono = txtTelefono.Text.Trim
        Dim ent = cli.Entidad
        ent.ApeyNom = cli.ApeyNom
        ent.cuil = cli.cuil
        ent.iva = cli.iva
        ent.domicilio = cli.domicilio
        ent.telefono = cli.telefono
        ' No connection or transaction is passed here, unlike the business classes, which use the
        ' session's getConn and gettrn.
        ent.Update(Nothing, Nothing)
        ' On a dialog shown with ShowDialog, setting DialogResult closes it; Yes tells the caller
        ' the data were saved.
        DialogResult = DialogResult.Yes
    End Sub

End Class
