Imports System.Globalization

''' <summary>Asks for one value: typed (kind "I" integer, "N" whole number, "D" decimal, "S" text) or picked
''' from a list. OK leaves the value in Tag (Integer, Long, Decimal, String, or the chosen item).</summary>
Public Class FrmIngresar
    Inherits Form

    Private ReadOnly lblMensaje As New Label
    Private ReadOnly txtValor As New TextBox
    Private ReadOnly cbxLista As New ComboBox
    Private ReadOnly btnAceptar As New Button
    Private ReadOnly btnCancelar As New Button
    Private tipo As Char = "S"c
    Private esLista As Boolean

    ''' <summary>A typed value of kind tipo, starting at valorInicial. p5, b6 and b7 are taken as the callers pass
    ''' them and change nothing.</summary>
    Public Sub New(mensaje As String, titulo As String, valorInicial As Object, tipo As Char, p5 As Decimal, b6 As Boolean, b7 As Boolean)
        Armar(mensaje, titulo)
        Me.tipo = Char.ToUpper(tipo)
        txtValor.Text = If(valorInicial Is Nothing, "", CStr(valorInicial))
        txtValor.SelectAll()
        Controls.Add(txtValor)
    End Sub

    ''' <summary>A pick from lista, shown by displayMember; OK leaves the chosen item in Tag.</summary>
    Public Sub New(mensaje As String, titulo As String, lista As Object, valueMember As String, displayMember As String, x As String)
        Armar(mensaje, titulo)
        esLista = True
        With cbxLista
            .DropDownStyle = ComboBoxStyle.DropDownList
            .Location = txtValor.Location
            .Size = txtValor.Size
            .DisplayMember = displayMember
            .ValueMember = valueMember
            .DataSource = lista
        End With
        Controls.Add(cbxLista)
    End Sub

    Private Sub Armar(mensaje As String, titulo As String)
        Text = titulo
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(360, 120)
        lblMensaje.Text = mensaje
        lblMensaje.Location = New Point(12, 10)
        lblMensaje.Size = New Size(336, 34)
        txtValor.Location = New Point(12, 50)
        txtValor.Size = New Size(336, 20)
        btnAceptar.Text = "Aceptar"
        btnAceptar.Location = New Point(192, 84)
        btnCancelar.Text = "Cancelar"
        btnCancelar.DialogResult = DialogResult.Cancel
        btnCancelar.Location = New Point(273, 84)
        AddHandler btnAceptar.Click, AddressOf btnAceptar_Click
        Controls.AddRange(New Control() {lblMensaje, btnAceptar, btnCancelar})
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs)
        Dim valor = If(esLista, cbxLista.SelectedItem, Leer(txtValor.Text.Trim))
        If valor Is Nothing Then
            MessageBox.Show(If(esLista, "Seleccione un elemento de la lista.", "Ingrese un valor válido."), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Tag = valor
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>The text as a value of the dialog's kind, or Nothing when it is not one (or is empty).</summary>
    Private Function Leer(t As String) As Object
        Select Case tipo
            Case "I"c
                Dim i As Integer
                If Integer.TryParse(t, NumberStyles.Integer, CultureInfo.CurrentCulture, i) Then Return i
            Case "N"c
                Dim n As Long
                If Long.TryParse(t, NumberStyles.Integer, CultureInfo.CurrentCulture, n) Then Return n
            Case "D"c
                Dim d As Decimal
                If Decimal.TryParse(t, NumberStyles.Float, CultureInfo.CurrentCulture, d) OrElse
                   Decimal.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Case Else
                If t <> "" Then Return t
        End Select
        Return Nothing
    End Function

End Class
