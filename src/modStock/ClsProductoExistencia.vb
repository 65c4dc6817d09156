Imports modEntities
''' <summary>Questions about the existence (quantity) of a product.</summary>
Public Class ClsProductoExistencia

    ''' <summary>
    ''' Asks how many units (from 1 up to maximo) something applies to. tipoNum "I" takes whole numbers,
    ''' any other value two decimals. Returns the amount, or 0 when the user cancels.
    ''' </summary>
    Public Shared Function SolicitarCantidades(p As npProductoExistencia, tipoNum As String, preguntar As Boolean, maximo As Decimal, mensaje As String) As Decimal
        ' A non-positive maximum asks nothing and returns 0, the same as a cancel.
        If maximo <= 0 Then Return 0D
        ' Whole numbers only for "I" (any case) with a maximum of at least 1; "I" with maximo 0.5
        ' keeps two decimals, since 1 would exceed it.
        Dim decimales = If(String.Equals(tipoNum, "I", StringComparison.OrdinalIgnoreCase) AndAlso maximo >= 1, 0, 2)
        ' Rounds the cap down to a whole unit: 7.8 becomes 7.
        If decimales = 0 Then maximo = Math.Floor(maximo)

        Dim titulo = "Cantidad"
        ' The title names the product only when its description is not empty.
        If p IsNot Nothing AndAlso p.producto_id > 0 Then
            Dim prod As New producto
            prod.Llenar(p.producto_id)
            If prod.descripcion <> "" Then titulo = "Cantidad - " & prod.descripcion
        End If

        ' The dialog and its controls are disposed on leaving this block, including through the
        ' Return inside it.
        Using f As New Form, lbl As New Label, nud As New NumericUpDown, btnOk As New Button, btnCancelar As New Button
            f.Text = titulo
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.StartPosition = FormStartPosition.CenterScreen
            f.MinimizeBox = False
            f.MaximizeBox = False
            f.ClientSize = New Size(340, 120)

            lbl.SetBounds(12, 10, 316, 34)
            lbl.Text = mensaje & " (máximo " & maximo.ToString("0.##") & ")"
            nud.SetBounds(12, 48, 140, 22)
            nud.DecimalPlaces = decimales
            ' At least one whole unit, or 0.01 when decimals are allowed.
            nud.Minimum = If(decimales = 0, 1D, 0.01D)
            nud.Maximum = maximo
            ' Starts at the maximum, so Enter accepts the full amount.
            nud.Value = maximo
            btnOk.SetBounds(172, 84, 75, 26)
            btnOk.Text = "Aceptar"
            btnOk.DialogResult = DialogResult.OK
            btnCancelar.SetBounds(253, 84, 75, 26)
            btnCancelar.Text = "Cancelar"
            btnCancelar.DialogResult = DialogResult.Cancel
            f.Controls.AddRange({lbl, nud, btnOk, btnCancelar})
            f.AcceptButton = btnOk
            f.CancelButton = btnCancelar

            ' Math.Min keeps the result within maximo.
            If f.ShowDialog() = DialogResult.OK Then Return Math.Min(nud.Value, maximo)
        End Using
        ' Cancel, Escape or closing the window all end here with 0.
        Return 0D
    End Function

End Class
