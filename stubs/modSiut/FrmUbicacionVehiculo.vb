' STAND-IN: replaces the SIUT vehicle-location service. A plain form that shows the depot number and lets the user
' type or confirm the location; OK puts it in Tag and closes (Tag stays Nothing otherwise).
Public Class FrmUbicacionVehiculo
    Inherits Form

    Private ReadOnly txtUbicacion As New TextBox With {.Location = New Point(12, 50), .Size = New Size(276, 20)}

    Public Sub New(nroDeposito As Integer, usuario As String, clave As String)
        Text = "Ubicación del vehículo"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(300, 115)
        Dim lblDeposito As New Label With {.Text = "Depósito Nro. " & nroDeposito & vbCrLf & "Ubicación:", .Location = New Point(12, 10), .Size = New Size(276, 34)}
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Location = New Point(132, 80)}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(213, 80)}
        AddHandler btnAceptar.Click, Sub()
                                         Tag = txtUbicacion.Text.Trim
                                         Close()
                                     End Sub
        AddHandler btnCancelar.Click, Sub() Close()
        Controls.AddRange(New Control() {lblDeposito, txtUbicacion, btnAceptar, btnCancelar})
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

End Class
