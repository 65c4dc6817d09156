Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>The start, as the README runs it: mono base.exe with the way to open the screen.</summary>
Public Class InicioTests

    Private Shared Function Iniciar(args As String) As Process
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "bin", "Debug", "net48", "base.exe"))
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardError = True}
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub AbreLaPantallaDelClienteYRechazaUnArgumentoErroneo()
        Using p = Iniciar("cliente 2")
            ' The screen stays open (Application.Run) until it is closed.
            Dim abierta = Not p.WaitForExit(8000)
            If abierta Then p.Kill()
            Assert.True(abierta, p.StandardError.ReadToEnd)
        End Using
        Using p = Iniciar("cliente x")
            Assert.True(p.WaitForExit(30000))
            Assert.Contains("Uso: base.exe", p.StandardError.ReadToEnd)
            Assert.Equal(1, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Right then Up on the date field (today is its MaxDate) throws inside the message loop: the start
    ''' shows the error and the screen stays open. The keys are posted to the field's message queue as the display
    ''' server delivers them (Mono's XplatUI.PostMessage, WM_KEYDOWN).</summary>
    <Fact>
    Public Sub ErrorDeUnaTeclaSeMuestraYLaPantallaSigue()
        Sesion.Abrir()
        Dialogos.ResponderMensajes(DialogResult.OK)
        Dim post = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethods(BindingFlags.NonPublic Or BindingFlags.Static).
            First(Function(m) m.Name = "PostMessage" AndAlso m.GetParameters.Length = 4)
        Dim abierta = False, paso = 0
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       Dim frm = Application.OpenForms.OfType(Of FrmFacturaCliente).Last
                                       paso += 1
                                       If paso = 1 Then
                                           For Each k In {Keys.Right, Keys.Up}
                                               post.Invoke(Nothing, {frm.dtpFecha.Handle, [Enum].ToObject(post.GetParameters(1).ParameterType, &H100), New IntPtr(k), IntPtr.Zero})
                                           Next
                                       ElseIf Dialogos.Mensajes.Count > 0 OrElse paso > 25 Then
                                           reloj.Stop()
                                           abierta = frm.Visible
                                           frm.Close()
                                       End If
                                   End Sub
            reloj.Start()
            GetType(FrmFacturaCliente).Assembly.EntryPoint.Invoke(Nothing, {New String() {"cliente", "2"}})
        End Using
        Assert.Contains("MaxDate", Dialogos.Mensajes.Single)
        Assert.True(abierta)
        Dialogos.Terminar()
    End Sub

End Class
