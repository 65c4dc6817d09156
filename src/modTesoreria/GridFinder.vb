''' <summary>
''' A find box over a DataGridView (Grilla). It starts hidden; Enter or "Buscar" selects the next row
''' (after the current one, wrapping around) with a cell whose text contains what was typed. Escape or
''' "X" hides it again.
''' </summary>
Public Class GridFinder
    Inherits UserControl

    Private WithEvents txtBuscar As New TextBox
    Private WithEvents btnBuscar As New Button
    Private WithEvents btnCerrar As New Button
    Private lblResultado As New Label

    Public Property Grilla As DataGridView

    Public Sub New()
        Me.Size = New Size(330, 30)
        Me.BorderStyle = BorderStyle.FixedSingle
        ' It starts hidden, so the first thing a user sees is OnVisibleChanged running when the
        ' host shows it.
        Me.Visible = False

        txtBuscar.SetBounds(4, 3, 170, 22)
        btnBuscar.SetBounds(178, 2, 60, 24)
        btnBuscar.Text = "Buscar"
        btnCerrar.SetBounds(300, 2, 24, 24)
        btnCerrar.Text = "X"
        lblResultado.SetBounds(242, 7, 56, 18)
        Controls.AddRange({txtBuscar, btnBuscar, lblResultado, btnCerrar})
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            ' BringToFront keeps the box above the grid it sits over. The old "No hay" is cleared,
            ' and the previous query is selected so that typing replaces it.
            BringToFront()
            lblResultado.Text = ""
            txtBuscar.SelectAll()
            txtBuscar.Focus()
        End If
    End Sub

    ''' <summary>Selects the next row that holds the text; False when no row does.</summary>
    Public Function BuscarSiguiente() As Boolean
        lblResultado.Text = ""
        ' Both the query and each cell's text are lower-cased, so the match ignores case. Spaces
        ' around the query are ignored.
        Dim texto = txtBuscar.Text.Trim.ToLower
        If Grilla Is Nothing OrElse texto = "" OrElse Grilla.Rows.Count = 0 Then Return False

        Dim total = Grilla.Rows.Count
        ' Starting one row past the current row makes each Enter move on to the next match. With
        ' no current row, the scan starts at row 0.
        Dim desde = If(Grilla.CurrentRow Is Nothing, 0, Grilla.CurrentRow.Index + 1)
        For k = 0 To total - 1
            ' Mod wraps the scan around the grid. For example, with total 5 and current row 3,
            ' desde is 4 and k = 0..4 visits rows 4, 0, 1, 2, 3, so the current row is checked
            ' last.
            Dim fila = Grilla.Rows((desde + k) Mod total)
            ' The new-row placeholder and hidden rows are never matched.
            If fila.IsNewRow OrElse Not fila.Visible Then Continue For
            For Each celda As DataGridViewCell In fila.Cells
                If Not celda.Visible Then Continue For
                ' FormattedValue is the text as the grid displays it, not the raw cell value.
                Dim valor = celda.FormattedValue
                If valor IsNot Nothing AndAlso valor.ToString.ToLower.Contains(texto) Then
                    ' ClearSelection first, so only the found row ends up selected.
                    Grilla.ClearSelection()
                    Grilla.CurrentCell = celda
                    fila.Selected = True
                    Return True
                End If
            Next
        Next
        lblResultado.Text = "No hay"
        Return False
    End Function

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        BuscarSiguiente()
        ' Focus goes back to the text box so the next Enter searches again.
        txtBuscar.Focus()
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        Visible = False
        If Grilla IsNot Nothing Then Grilla.Focus()
    End Sub

    Private Sub txtBuscar_KeyDown(sender As Object, e As KeyEventArgs) Handles txtBuscar.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps Enter and Escape from reaching the TextBox itself.
            e.SuppressKeyPress = True
            BuscarSiguiente()
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            btnCerrar_Click(sender, e)
        End If
    End Sub

End Class
