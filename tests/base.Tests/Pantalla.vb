Imports System.ComponentModel
Imports System.Reflection

''' <summary>Drives the invoice screen as a user would: shows it and raises its controls' own events, which
''' reach the form's handlers only through the wiring of FrmFacturaCliente.Designer.vb.</summary>
Public Module Pantalla

    ''' <summary>Shows the form and lets its Load and Shown run.</summary>
    Public Function Abrir(frm As FrmFacturaCliente) As FrmFacturaCliente
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>Raises the control's own event (its On&lt;evento&gt;), as the user's key, focus or mouse does.</summary>
    Public Sub Evento(control As Object, evento As String, e As EventArgs)
        control.GetType.GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = "On" & evento AndAlso m.GetParameters.Length = 1).Invoke(control, {e})
        Application.DoEvents()
    End Sub

    ''' <summary>A key typed in the control (its KeyPress).</summary>
    Public Sub Tecla(control As Control, tecla As Char)
        Evento(control, "KeyPress", New KeyPressEventArgs(tecla))
    End Sub

    ''' <summary>The context menu opens (its Opening decides what is enabled) and the item is clicked.</summary>
    Public Sub Menu(menu As ContextMenuStrip, item As ToolStripItem)
        Evento(menu, "Opening", New CancelEventArgs)
        item.PerformClick()
        Application.DoEvents()
    End Sub

End Module
