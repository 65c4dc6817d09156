Imports System.Reflection

''' <summary>Drives the invoice screen as a user would: shows it and runs its handlers.</summary>
Public Module Pantalla

    ''' <summary>Shows the form and lets its Load and Shown run.</summary>
    Public Function Abrir(frm As FrmFacturaCliente) As FrmFacturaCliente
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Runs a handler or method of the form by name (they are Private, as the designer wires them).</summary>
    Public Function Invocar(frm As Object, metodo As String, ParamArray args() As Object) As Object
        Dim m = frm.GetType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(x) x.Name = metodo AndAlso x.GetParameters.Length = args.Length)
        Dim r = m.Invoke(frm, args)
        Application.DoEvents()
        Return r
    End Function

    ''' <summary>Enter typed in a control: its KeyPress handler with Enter.</summary>
    Public Sub Enter(frm As FrmFacturaCliente, control As Control, handler As String)
        Invocar(frm, handler, control, New KeyPressEventArgs(ChrW(13)))
    End Sub

End Module
