Imports modEntities

''' <summary>
''' The start: opens the session from App.config and the invoice screen in the way the command line says.
''' </summary>
Module Program

    Private Const Uso As String = "Uso: base.exe cliente <id> [conciliado] | prefactura <id> [conciliado] | orden <id> [conciliado] | nc <factura_id> | pagos <factura_id>"

    <STAThread>
    Sub Main(args As String())
        Dim modo As String = If(args.Length > 0, args(0).ToLower, "")
        Dim id As Integer
        Dim conciliado As Boolean = args.Length = 3 AndAlso args(2).ToLower = "conciliado"
        ' cliente, prefactura and orden take an optional "conciliado"; nc and pagos only the invoice id.
        Dim valido As Boolean = args.Length >= 2 AndAlso Integer.TryParse(args(1), id) AndAlso id > 0 AndAlso
            ((args.Length = 2 OrElse conciliado) AndAlso {"cliente", "prefactura", "orden"}.Contains(modo) OrElse
             args.Length = 2 AndAlso {"nc", "pagos"}.Contains(modo))
        If Not valido Then Salir(Uso)

        Application.EnableVisualStyles()
        ' An error in an event shows its message and the screen stays open, as .NET does (Mono would end the program).
        AddHandler Application.ThreadException, Sub(s, e) MessageBox.Show(e.Exception.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ClsVariablesSesion.Instancia.Iniciar()

        Dim form As FrmFacturaCliente = Nothing
        Select Case modo
            Case "cliente"
                Dim cli As New cliente
                cli.Llenar(id)
                If cli.id > 0 Then form = New FrmFacturaCliente(cli, conciliado)
            Case "prefactura"
                Dim pre As New prefactura
                pre.Llenar(id)
                If pre.id > 0 Then form = New FrmFacturaCliente(pre, conciliado)
            Case "orden"
                Dim ord As New orden
                ord.Llenar(id)
                If ord.id > 0 Then form = New FrmFacturaCliente(ord, conciliado)
            Case Else
                Dim fac As New factura
                fac.Llenar(id)
                If fac.id > 0 Then
                    ' The credit note keeps the invoice's conciliado (Nothing); payments-only takes the invoice alone.
                    form = If(modo = "nc", New FrmFacturaCliente(fac, CType(Nothing, Boolean?)), New FrmFacturaCliente(fac))
                End If
        End Select
        If form Is Nothing Then Salir("No existe " & modo & " con id " & id & "." & vbNewLine & Uso)

        Application.Run(form)
    End Sub

    Private Sub Salir(mensaje As String)
        Console.Error.WriteLine(mensaje)
        Environment.Exit(1)
    End Sub

End Module
