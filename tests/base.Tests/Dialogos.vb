''' <summary>Answers the modal dialogs the code opens while a test drives it, as a user would: a
''' WinForms timer runs inside the dialog's message loop and acts on the newest open form.</summary>
Public Module Dialogos

    Public ReadOnly Mensajes As New List(Of String)

    ''' <summary>Each MessageBox shown is recorded (its text) and closed with this answer.</summary>
    Public Sub ResponderMensajes(respuesta As DialogResult)
        Al(Of Form)(Function(f) f.GetType.Name.Contains("MessageBox"),
                    Sub(f)
                        ' Mono draws the text itself: it is in the form's msgbox_text field.
                        Dim texto = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
                        Mensajes.Add(texto & " " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)) & " " & f.Text)
                        f.DialogResult = respuesta
                    End Sub, True)
    End Sub

    ''' <summary>Runs accion on each form of type T (matching cual) that opens, once per form.</summary>
    Public Sub Al(Of T As Form)(cual As Func(Of T, Boolean), accion As Action(Of T), Optional siempre As Boolean = False)
        Dim hechos As New HashSet(Of Form)
        Dim reloj As New Timer With {.Interval = 50}
        AddHandler reloj.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of T).ToList
                                       If f.Visible AndAlso f.Modal AndAlso cual(f) AndAlso hechos.Add(f) Then
                                           accion(f)
                                           If Not siempre Then reloj.Stop()
                                       End If
                                   Next
                               End Sub
        reloj.Start()
        Relojes.Add(reloj)
    End Sub

    ''' <summary>The dialog's button with this text is clicked.</summary>
    Public Sub Boton(f As Form, texto As String)
        f.Controls.OfType(Of Button).First(Function(b) b.Text = texto).PerformClick()
    End Sub

    ''' <summary>A dialog's own control, by its field name.</summary>
    Public Function Campo(f As Form, nombre As String) As Object
        Dim b = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Return If(f.GetType.GetField(nombre, b), f.GetType.GetField("_" & nombre, b)).GetValue(f)
    End Function

    ''' <summary>The next payment dialog (FrmPago): accion sees it, the amount (when given) is typed and accepted.</summary>
    Public Sub Pagar(importe As String, Optional accion As Action(Of Form) = Nothing)
        Al(Of modTesoreria.FrmPago)(Function(f) True, Sub(f)
                                                          accion?.Invoke(f)
                                                          If importe IsNot Nothing Then Campo(f, "txtImporte").Text = importe
                                                          Campo(f, "btnAceptar").PerformClick()
                                                      End Sub)
    End Sub

    Private ReadOnly Relojes As New List(Of Timer)

    ''' <summary>Stops every answer set up by the test.</summary>
    Public Sub Terminar()
        Relojes.ForEach(Sub(r) r.Dispose())
        Relojes.Clear()
        Mensajes.Clear()
    End Sub

End Module
