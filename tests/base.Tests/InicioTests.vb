Imports System.IO
Imports Xunit

''' <summary>The start, as the README runs it: mono base.exe with the way to open the screen.</summary>
Public Class InicioTests

    Private Shared Function Iniciar(args As String) As Process
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src", "bin", "Debug", "net48", "base.exe"))
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardError = True}
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub AbreLaPantallaDelClienteYRechazaArgumentosErroneos()
        Using p = Iniciar("cliente 2")
            ' The screen stays open (Application.Run) until it is closed.
            Dim abierta = Not p.WaitForExit(8000)
            If abierta Then p.Kill()
            Assert.True(abierta, p.StandardError.ReadToEnd)
        End Using
        For Each args In {"", "cliente", "cliente x", "nc 1 conciliado", "otro 1", "cliente 999999"}
            Using p = Iniciar(args)
                Assert.True(p.WaitForExit(30000))
                Assert.Contains("Uso: base.exe", p.StandardError.ReadToEnd)
                Assert.Equal(1, p.ExitCode)
            End Using
        Next
    End Sub

End Class
