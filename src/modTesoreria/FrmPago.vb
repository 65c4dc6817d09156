Imports modEntities
Imports System.Globalization

''' <summary>
''' Enters one payment: the payment form, the amount and what the form's tipo needs (card: card, batch, coupon
''' and instalments; third-party cheque / e-cheq: the cheque's data; foreign cash: the banknotes, which must add
''' up to the amount; withholding: type, number and net amount; current account: instalments and due date).
''' Three uses:
''' - New(sesion, esPrefactura, importe, pago, fecha, b, cuotas, cliente): a new payment, prefilled from pago
'''   (a template that is not changed). OK → Tag = the new pago.
''' - New(sesion, pago, esPrefactura, importe, pagos, b, b, fecha, b, cliente, b, x): edits pago in place (its
'''   payment form stays); pagos are the invoice's payments (a coupon may not repeat among them).
''' - New(sesion, importe, vuelto): the change handed back, in pesos cash. OK → Tag = pago with .vuelto set.
''' Before a pre-invoice's payment (esPrefactura) the card and cheque data may stay empty.
''' </summary>
Public Class FrmPago
    Inherits Form

    ''' <summary>
    ''' The template (new payment), the payment edited in place (edit), or a fresh pago (change);
    ''' CargarDatos and FormasPago read it, and Guardar writes into it only when editing.
    ''' </summary>
    Private ReadOnly _pago As pago
    ''' <summary>
    ''' True only in edit mode: the payment-form combo is locked and Guardar writes into _pago
    ''' instead of a new pago.
    ''' </summary>
    Private ReadOnly _editar As Boolean
    ''' <summary>
    ''' Change mode: only pesos cash is offered, a negative amount is rejected and the banknote
    ''' group stays hidden.
    ''' </summary>
    Private ReadOnly _vuelto As Boolean
    Private ReadOnly _esPrefactura As Boolean
    ''' <summary>
    ''' The amount first shown; in edit mode it comes from the payment itself, not from the importe
    ''' argument.
    ''' </summary>
    Private ReadOnly _importe As Decimal
    ''' <summary>
    ''' Date.MinValue when not given; FechaPago then falls back to ClsMain.FechaHoy.
    ''' </summary>
    Private ReadOnly _fecha As Date
    ''' <summary>
    ''' Default instalments for card and current-account payments that have none of their own; 0
    ''' ends up as 1.
    ''' </summary>
    Private ReadOnly _cuotas As Integer
    Private ReadOnly _cliente As cliente
    ''' <summary>
    ''' Set only in edit mode, for the coupon check in Validar; Nothing elsewhere, which skips that
    ''' check.
    ''' </summary>
    Private ReadOnly _pagos As List(Of pago)

    ''' <summary>The voucher the payment is for ("FACTURA", "NOTA DE CREDITO"...): only payment forms with
    ''' that "comprobante" adicional are offered. Empty: no filter.</summary>
    Public Property ComprobanteFormaPago As String = ""

    ''' <summary>True: no payment form whose operacion_conciliada is "NO"; False: none whose is "SI"; Nothing: all.</summary>
    Public Property Conciliado As Boolean?

#Region "Controles"
    ''' <summary>
    ''' Top-down without wrapping and auto-sized: hidden group boxes take no room, so the auto-sized
    ''' form shrinks to the groups MostrarDetalle leaves visible.
    ''' </summary>
    Private ReadOnly flpCuerpo As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Location = New Point(0, 0), .Padding = New Padding(6)}

    Private ReadOnly gbPago As New GroupBox With {.Text = "Pago"}
    ''' <summary>
    ''' ValueMember "id" makes SelectedValue the forma_pago id, which OnLoad sets from the payment.
    ''' </summary>
    Private WithEvents cbxFormaPago As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "nombre", .ValueMember = "id"}
    Private WithEvents txtImporte As New TextBox
    Private ReadOnly lblMoneda As New Label

    Private ReadOnly gbTarjeta As New GroupBox With {.Text = "Tarjeta"}
    Private ReadOnly cbxTarjeta As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "nombre", .ValueMember = "id"}
    Private ReadOnly txtLote As New TextBox
    Private ReadOnly txtCupon As New TextBox
    Private ReadOnly nudCuotasTarjeta As New NumericUpDown With {.Minimum = 1, .Maximum = 99, .Value = 1}

    Private ReadOnly gbCheque As New GroupBox With {.Text = "Cheque"}
    Private ReadOnly txtBanco As New TextBox
    Private ReadOnly txtNroCheque As New TextBox
    Private ReadOnly dtpEmision As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpVencimientoCheque As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtPertenece As New TextBox

    Private ReadOnly gbBilletes As New GroupBox With {.Text = "Billetes"}
    Private WithEvents dgvBilletes As New DataGridView
    Private ReadOnly lblSumaBilletes As New Label

    Private ReadOnly gbRetencion As New GroupBox With {.Text = "Retención"}
    Private ReadOnly cbxRetencion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "nombre", .ValueMember = "id"}
    Private ReadOnly txtNroRetencion As New TextBox
    Private ReadOnly txtImporteNeto As New TextBox

    Private ReadOnly gbCtaCte As New GroupBox With {.Text = "Cuenta corriente"}
    Private ReadOnly nudCuotasCtaCte As New NumericUpDown With {.Minimum = 1, .Maximum = 120, .Value = 1}
    Private ReadOnly dtpVencimientoCtaCte As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    Private ReadOnly pnlBotones As New Panel With {.Size = New Size(390, 34)}
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Size = New Size(80, 26)}
    Private WithEvents btnCancelar As New Button With {.Text = "Cancelar", .Size = New Size(80, 26)}
#End Region

#Region "Constructores"
    ''' <summary>A new payment, prefilled from the template pago (forma_pago_id, importe, cuotas).</summary>
    Public Sub New(sesion As ClsVariablesSesion, esPrefactura As Boolean, importe As Decimal, pago As pago, fecha As Date,
                   b6 As Boolean, cuotas As Integer, cliente As Object)
        ' A Nothing template becomes an empty pago so later reads need no null checks; the
        ' template itself is never written, because btnAceptar_Click builds a new pago when not
        ' editing.
        _pago = If(pago, New pago)
        _esPrefactura = esPrefactura
        _importe = importe
        _fecha = fecha
        _cuotas = cuotas
        ' Anything that is not a cliente becomes Nothing; the cheque holder then stays as stored.
        _cliente = TryCast(cliente, cliente)
        Armar("Nuevo pago")
    End Sub

    ''' <summary>Edits the payment in place (not its payment form).</summary>
    Public Sub New(sesion As ClsVariablesSesion, pago As pago, esPrefactura As Boolean, importe As Decimal, pagos As List(Of pago),
                   b6 As Boolean, b7 As Boolean, fecha As Date, b9 As Boolean, cliente As Object, b11 As Boolean, o12 As Object)
        _pago = If(pago, New pago)
        _editar = True
        _esPrefactura = esPrefactura
        _importe = _pago.importe
        _fecha = fecha
        _cliente = TryCast(cliente, cliente)
        _pagos = pagos
        Armar("Modificar pago")
    End Sub

    ''' <summary>The change (vuelto) handed back in pesos cash.</summary>
    Public Sub New(sesion As ClsVariablesSesion, importe As Decimal, vuelto As Boolean)
        ' No date or instalments are set here, so FechaPago is today and the instalment fields
        ' start at 1.
        _pago = New pago
        _vuelto = vuelto
        _importe = importe
        Armar(If(vuelto, "Vuelto", "Nuevo pago"))
    End Sub
#End Region

#Region "Armado"
    ''' <summary>
    ''' Row n sits on a 28-pixel pitch and grows the group to fit: for n = 4 the label is at y 135,
    ''' the control at y 132 and the group at least 168 high.
    ''' </summary>
    Private Shared Function Fila(gb As GroupBox, texto As String, ctl As Control, n As Integer, Optional ancho As Integer = 230) As Control
        Dim lbl As New Label With {.Text = texto, .Location = New Point(10, 23 + n * 28), .Size = New Size(120, 20)}
        ctl.Location = New Point(135, 20 + n * 28)
        ctl.Width = ancho
        gb.Controls.Add(lbl)
        gb.Controls.Add(ctl)
        gb.Size = New Size(380, Math.Max(gb.Height, 56 + n * 28))
        Return ctl
    End Function

    Private Sub Armar(titulo As String)
        Text = titulo
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Heights start at 0 so Fila's Math.Max sizes each group only by the rows it actually
        ' gets.
        For Each gb In {gbPago, gbTarjeta, gbCheque, gbBilletes, gbRetencion, gbCtaCte}
            gb.Size = New Size(380, 0)
        Next
        Fila(gbPago, "Forma de pago:", cbxFormaPago, 0)
        Fila(gbPago, "Importe:", txtImporte, 1, 150)
        ' To the right of the 150-wide amount box (135 + 150 = 285) and on row 1's label line (23
        ' + 28 = 51).
        lblMoneda.SetBounds(292, 51, 70, 20)
        gbPago.Controls.Add(lblMoneda)

        Fila(gbTarjeta, "Tarjeta:", cbxTarjeta, 0)
        Fila(gbTarjeta, "Lote:", txtLote, 1, 100)
        Fila(gbTarjeta, "Cupón:", txtCupon, 2, 100)
        Fila(gbTarjeta, "Cuotas:", nudCuotasTarjeta, 3, 60)

        Fila(gbCheque, "Banco:", txtBanco, 0)
        Fila(gbCheque, "Número:", txtNroCheque, 1, 150)
        Fila(gbCheque, "Fecha emisión:", dtpEmision, 2, 110)
        Fila(gbCheque, "Vencimiento:", dtpVencimientoCheque, 3, 110)
        Fila(gbCheque, "Pertenece a:", txtPertenece, 4)

        With dgvBilletes
            .SetBounds(10, 20, 360, 130)
            .AllowUserToAddRows = True
            .RowHeadersVisible = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .Columns.Add("denominacion", "Denominación")
            .Columns.Add("cantidad", "Cantidad")
        End With
        lblSumaBilletes.SetBounds(10, 154, 360, 20)
        gbBilletes.Controls.AddRange({dgvBilletes, lblSumaBilletes})
        ' The banknote group is laid out by hand, not by Fila, so its size is set here.
        gbBilletes.Size = New Size(380, 180)

        Fila(gbRetencion, "Retención:", cbxRetencion, 0)
        Fila(gbRetencion, "Número:", txtNroRetencion, 1, 150)
        Fila(gbRetencion, "Importe neto:", txtImporteNeto, 2, 150)

        Fila(gbCtaCte, "Cuotas:", nudCuotasCtaCte, 0, 60)
        Fila(gbCtaCte, "Vencimiento:", dtpVencimientoCtaCte, 1, 110)

        btnAceptar.Location = New Point(210, 4)
        btnCancelar.Location = New Point(298, 4)
        pnlBotones.Controls.AddRange({btnAceptar, btnCancelar})

        ' The order added is the top-to-bottom order shown.
        flpCuerpo.Controls.AddRange({gbPago, gbTarjeta, gbCheque, gbBilletes, gbRetencion, gbCtaCte, pnlBotones})
        Controls.Add(flpCuerpo)
        AcceptButton = btnAceptar
        CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Data is loaded here, not in the constructors, so ComprobanteFormaPago and Conciliado set by
    ''' the caller after construction still shape FormasPago.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        cbxFormaPago.DataSource = FormasPago()
        cbxFormaPago.Enabled = Not _editar
        If _pago.forma_pago_id > 0 Then cbxFormaPago.SelectedValue = _pago.forma_pago_id

        ' Both lists are filled before CargarDatos, which selects by SelectedValue and needs the
        ' items present; MostrarDetalle then runs for the final selection and grid contents.
        cbxTarjeta.DataSource = dbTABLAS.Listar(Of tarjeta_cobro)("1=1 ORDER BY nombre")
        cbxRetencion.DataSource = dbTABLAS.Listar(Of retencion)("1=1 ORDER BY nombre")
        CargarDatos()
        MostrarDetalle()
        txtImporte.Select()
        txtImporte.SelectAll()
    End Sub

    ''' <summary>The payment forms offered: for a customer, of the session's branch, allowed for the voucher and
    ''' the conciliation; for the change, pesos cash. The template's own form is always there.</summary>
    Private Function FormasPago() As List(Of forma_pago)
        ' Editing offers only the payment's own form, so the (disabled) combo cannot change it.
        If _editar Then Return New List(Of forma_pago) From {_pago.Forma_pago}

        Dim sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        ' A form qualifies when its aplicable mentions "cliente" in any case, it matches the
        ' voucher (or no voucher is given), it is not barred by Conciliado (True drops "NO" forms,
        ' False drops "SI" forms) and it is enabled for the session's branch.
        Dim lista = ClsEnumerados.Instancia.Formas_Pago.Where(
            Function(f) f.aplicable.ToLower.Contains("cliente") AndAlso
                        (ComprobanteFormaPago Is Nothing OrElse ComprobanteFormaPago.Trim = "" OrElse f.hasAdicional("comprobante", ComprobanteFormaPago)) AndAlso
                        (Not Conciliado.HasValue OrElse f.operacion_conciliada.ToUpper <> If(Conciliado.Value, "NO", "SI")) AndAlso
                        f.lst_forma_pago_sucursal.Exists(Function(x) x.sucursal_id = sucursal_id)).ToList
        If _vuelto Then
            ' Change is paid in pesos cash (moneda_id 1); when the filters leave none, every pesos
            ' cash form qualifies regardless of branch or voucher.
            Dim efectivo = lista.FindAll(Function(f) f.tipo.ToLower.Contains("efectivo") AndAlso f.moneda_id = 1)
            If efectivo.Count = 0 Then efectivo = ClsEnumerados.Instancia.Formas_Pago.FindAll(Function(f) f.tipo.ToLower.Contains("efectivo") AndAlso f.moneda_id = 1)
            lista = efectivo
        End If
        ' The template's form is added back if the filters removed it, so OnLoad can still select
        ' it; the sort by orden then decides its place.
        If _pago.forma_pago_id > 0 AndAlso Not lista.Exists(Function(f) f.id = _pago.forma_pago_id) Then lista.Insert(0, _pago.Forma_pago)
        Return lista.OrderBy(Function(f) f.orden).ToList
    End Function

    ''' <summary>Fills the controls from the payment (the template, or the payment edited).</summary>
    Private Sub CargarDatos()
        ' Written in the current culture, which LeerDecimal tries first when reading it back.
        txtImporte.Text = _importe.ToString("0.00")

        With _pago.PagoTarjeta
            ' With no card stored nothing is selected, which Validar rejects unless this is a
            ' pre-invoice.
            If .tarjeta_cobro_id > 0 Then cbxTarjeta.SelectedValue = .tarjeta_cobro_id Else cbxTarjeta.SelectedIndex = -1
            txtLote.Text = If(.lote > 0, .lote.ToString, "")
            txtCupon.Text = If(.cupon > 0, .cupon.ToString, "")
            ' The payment's own instalments, else the constructor's, clamped to 1..99: 0 and 0
            ' give 1, 150 gives 99.
            nudCuotasTarjeta.Value = Math.Min(nudCuotasTarjeta.Maximum, Math.Max(1, If(.cuotas > 0, .cuotas, _cuotas)))
        End With

        With _pago.ChequeMovimiento.Cheque
            txtBanco.Text = .banco
            txtNroCheque.Text = .nro_cheque
            dtpEmision.Value = Fecha(.fecha_emision, FechaPago)
            dtpVencimientoCheque.Value = Fecha(.vencimiento, FechaPago)
            ' The cheque's stored holder, else the customer's name; empty when neither exists.
            txtPertenece.Text = If(.pertenece <> "" OrElse _cliente Is Nothing, .pertenece, _cliente.ApeyNom)
        End With

        ' One row per denomination with its count, highest first: three 100 notes and one 50 give
        ' rows 100 × 3 and 50 × 1; LeerBilletes expands them back into single notes.
        For Each grupo In _pago.v_lst_Billete.GroupBy(Function(b) b.denominacion).OrderByDescending(Function(x) x.Key)
            dgvBilletes.Rows.Add(grupo.Key.ToString("0.##"), grupo.Count)
        Next
        SumarBilletes()

        With _pago.PagoRetencion
            If .retencion_id > 0 Then cbxRetencion.SelectedValue = .retencion_id Else cbxRetencion.SelectedIndex = -1
            txtNroRetencion.Text = .nro_retencion
            ' A net amount of 0 shows empty, which Validar rejects for a withholding.
            txtImporteNeto.Text = If(.importe_neto <> 0, .importe_neto.ToString("0.00"), "")
        End With

        With _pago.PagoCtaCte
            nudCuotasCtaCte.Value = Math.Min(nudCuotasCtaCte.Maximum, Math.Max(1, If(.cuotas > 0, .cuotas, _cuotas)))
            ' Without a stored due date, one month after the payment date.
            dtpVencimientoCtaCte.Value = Fecha(.vencimiento, FechaPago.AddMonths(1))
        End With
    End Sub

    Private ReadOnly Property FechaPago As Date
        Get
            Return If(_fecha = Date.MinValue, ClsMain.FechaHoy, _fecha.Date)
        End Get
    End Property

    Private Shared Function Fecha(valor As Date, defecto As Date) As Date
        Return If(valor = Date.MinValue, defecto, valor)
    End Function
#End Region

#Region "Tipo de la forma de pago"
    ''' <summary>
    ''' Nothing while no item is selected; every Es* predicate returns False for Nothing.
    ''' </summary>
    Private ReadOnly Property FormaPago As forma_pago
        Get
            Return TryCast(cbxFormaPago.SelectedItem, forma_pago)
        End Get
    End Property

    Private Shared Function EsTarjeta(f As forma_pago) As Boolean
        ' A card is recognized by its tipo or by its name.
        Return f IsNot Nothing AndAlso (f.tipo.ToUpper.Contains("TARJETA") OrElse f.nombre.ToUpper.Contains("TARJETA"))
    End Function

    Private Shared Function EsCheque(f As forma_pago) As Boolean
        ' Only these two exact tipos (in any case) count as a third-party cheque.
        Return f IsNot Nothing AndAlso (f.tipo.ToUpper = "CHEQUE TERCERO" OrElse f.tipo.ToUpper = "E-CHEQ CHEQUE TERCERO")
    End Function

    Private Function EsBilletes(f As forma_pago) As Boolean
        ' Cash in a currency other than pesos (moneda_id 1); pesos cash and the change never show
        ' the banknote grid.
        Return f IsNot Nothing AndAlso Not _vuelto AndAlso f.tipo.ToLower.Contains("efectivo") AndAlso f.moneda_id <> 1
    End Function

    Private Shared Function EsRetencion(f As forma_pago) As Boolean
        Return f IsNot Nothing AndAlso f.tipo.ToLower = "retencion"
    End Function

    Private Shared Function EsCtaCte(f As forma_pago) As Boolean
        Return f IsNot Nothing AndAlso f.tipo.ToUpper = "CTA CTE"
    End Function

    ''' <summary>
    ''' Each group shows only while its predicate holds, so a plain form such as pesos cash shows
    ''' the amount alone; the label shows the form's currency symbol.
    ''' </summary>
    Private Sub MostrarDetalle()
        Dim f = FormaPago
        gbTarjeta.Visible = EsTarjeta(f)
        gbCheque.Visible = EsCheque(f)
        gbBilletes.Visible = EsBilletes(f)
        gbRetencion.Visible = EsRetencion(f)
        gbCtaCte.Visible = EsCtaCte(f)
        lblMoneda.Text = If(f Is Nothing, "", f.Moneda.simbolo)
        SumarBilletes()
    End Sub

    Private Sub cbxFormaPago_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbxFormaPago.SelectedIndexChanged
        MostrarDetalle()
    End Sub
#End Region

#Region "Billetes"
    ''' <summary>The banknotes of the grid (one per unit of each row); Nothing when a row is not valid.</summary>
    Private Function LeerBilletes() As List(Of billete)
        Dim lista As New List(Of billete)
        For Each fila As DataGridViewRow In dgvBilletes.Rows
            ' The grid's empty new row and rows with both cells blank are skipped, not errors.
            If fila.IsNewRow Then Continue For
            Dim txtDen = CStr(If(fila.Cells(0).Value, "")).Trim
            Dim txtCant = CStr(If(fila.Cells(1).Value, "")).Trim
            If txtDen = "" AndAlso txtCant = "" Then Continue For
            Dim den As Decimal, cant As Integer
            ' One bad row voids the whole list, which SumarBilletes and Validar both treat as
            ' invalid.
            If Not LeerDecimal(txtDen, den) OrElse den <= 0 Then Return Nothing
            ' A blank quantity means one note: "1000" with blank quantity adds one note of 1000,
            ' "1000" and "3" adds three.
            If txtCant = "" Then
                cant = 1
            ElseIf Not Integer.TryParse(txtCant, cant) OrElse cant <= 0 Then
                Return Nothing
            End If
            For i = 1 To cant
                lista.Add(New billete With {.denominacion = den})
            Next
        Next
        Return lista
    End Function

    Private Sub SumarBilletes()
        Dim lista = LeerBilletes()
        ' Sums single notes, so rows 100 × 2 and 50 × 1 show a total of 250.00.
        lblSumaBilletes.Text = If(lista Is Nothing, "Hay filas con datos no válidos.", "Total en billetes: " & lista.Sum(Function(b) b.denominacion).ToString("N2"))
    End Sub

    Private Sub dgvBilletes_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvBilletes.CellValueChanged
        ' CellValueChanged fires once an edit is committed; RowsRemoved below covers deleted rows.
        SumarBilletes()
    End Sub

    Private Sub dgvBilletes_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles dgvBilletes.RowsRemoved
        SumarBilletes()
    End Sub
#End Region

#Region "Aceptar"
    Private Shared Function LeerDecimal(texto As String, ByRef valor As Decimal) As Boolean
        texto = If(texto, "").Trim
        ' Text the current culture rejects is retried with the invariant culture.
        Return Decimal.TryParse(texto, NumberStyles.Number, CultureInfo.CurrentCulture, valor) OrElse
               Decimal.TryParse(texto, NumberStyles.Number, CultureInfo.InvariantCulture, valor)
    End Function

    Private Function Avisar(mensaje As String, ctl As Control) As Boolean
        MessageBox.Show(mensaje, "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
        If ctl IsNot Nothing AndAlso ctl.CanFocus Then ctl.Focus()
        ' Always False, so Validar can return it directly after naming and focusing the wrong
        ' field.
        Return False
    End Function

    ''' <summary>True when what was entered is complete and valid for the payment form.</summary>
    Private Function Validar(ByRef importe As Decimal, ByRef billetes As List(Of billete)) As Boolean
        Dim f = FormaPago
        ' A form with id 0 counts as none selected.
        If f Is Nothing OrElse f.id = 0 Then Return Avisar("Seleccione la forma de pago.", cbxFormaPago)
        ' Zero is rejected; a negative amount passes except for the change.
        If Not LeerDecimal(txtImporte.Text, importe) OrElse importe = 0 OrElse (_vuelto AndAlso importe < 0) Then Return Avisar("Ingrese un importe válido.", txtImporte)
        ' Decimal rounding to even: 10.005 becomes 10.00, 10.015 becomes 10.02.
        importe = Math.Round(importe, 2)

        If EsTarjeta(f) Then
            Dim lote, cupon As Integer
            Dim loteOk = Integer.TryParse(txtLote.Text.Trim, lote) AndAlso lote > 0
            Dim cuponOk = Integer.TryParse(txtCupon.Text.Trim, cupon) AndAlso cupon > 0
            ' A lot or coupon that is typed must be a positive number even for a pre-invoice; left
            ' blank, it is allowed only there.
            If txtLote.Text.Trim <> "" AndAlso Not loteOk Then Return Avisar("El lote debe ser un número mayor que 0.", txtLote)
            If txtCupon.Text.Trim <> "" AndAlso Not cuponOk Then Return Avisar("El cupón debe ser un número mayor que 0.", txtCupon)
            If Not _esPrefactura Then
                ' A card is demanded only when the card list has items.
                If cbxTarjeta.Items.Count > 0 AndAlso cbxTarjeta.SelectedItem Is Nothing Then Return Avisar("Seleccione la tarjeta.", cbxTarjeta)
                If Not loteOk Then Return Avisar("Ingrese el número de lote.", txtLote)
                If Not cuponOk Then Return Avisar("Ingrese el número de cupón.", txtCupon)
            End If
            ' The coupon may not repeat on another card payment of the invoice; the payment being
            ' edited is excluded by reference.
            If cuponOk AndAlso _pagos IsNot Nothing AndAlso
               _pagos.Exists(Function(p) p IsNot _pago AndAlso EsTarjeta(p.Forma_pago) AndAlso p.PagoTarjeta.cupon = cupon) Then
                Return Avisar("El cupón " & cupon & " ya está cargado en otro pago.", txtCupon)
            End If
        End If

        ' A pre-invoice skips every cheque check.
        If EsCheque(f) AndAlso Not _esPrefactura Then
            If txtBanco.Text.Trim = "" Then Return Avisar("Ingrese el banco del cheque.", txtBanco)
            If txtNroCheque.Text.Trim = "" Then Return Avisar("Ingrese el número del cheque.", txtNroCheque)
            If dtpVencimientoCheque.Value.Date < dtpEmision.Value.Date Then Return Avisar("El vencimiento no puede ser anterior a la emisión.", dtpVencimientoCheque)
        End If

        ' Nothing for forms without banknotes, so Guardar leaves the payment's banknotes
        ' untouched.
        billetes = Nothing
        If EsBilletes(f) Then
            billetes = LeerBilletes()
            If billetes Is Nothing Then Return Avisar("Revise los billetes: denominación y cantidad deben ser números mayores que 0.", dgvBilletes)
            ' The notes must add up exactly to the rounded amount; a pre-invoice skips the sum but
            ' still needs valid rows.
            If Not _esPrefactura AndAlso billetes.Sum(Function(b) b.denominacion) <> importe Then
                Return Avisar("La suma de los billetes (" & billetes.Sum(Function(b) b.denominacion).ToString("N2") & ") debe ser igual al importe (" & importe.ToString("N2") & ").", dgvBilletes)
            End If
        End If

        If EsRetencion(f) Then
            Dim neto As Decimal
            If cbxRetencion.SelectedItem Is Nothing Then Return Avisar("Seleccione el tipo de retención.", cbxRetencion)
            If txtNroRetencion.Text.Trim = "" Then Return Avisar("Ingrese el número de retención.", txtNroRetencion)
            ' Any non-zero net amount passes, negative included.
            If Not LeerDecimal(txtImporteNeto.Text, neto) OrElse neto = 0 Then Return Avisar("Ingrese el importe neto de la retención.", txtImporteNeto)
        End If
        Return True
    End Function

    ''' <summary>Puts what was entered into the payment p.</summary>
    Private Sub Guardar(p As pago, importe As Decimal, billetes As List(Of billete))
        ' Runs only after Validar passed, so the TryParse results below are either valid or 0 from
        ' a blank field.
        Dim f = FormaPago
        p.Forma_pago = f
        p.importe = importe
        ' The change flag is set only on new payments; an edited payment keeps its own.
        If Not _editar Then p.vuelto = _vuelto

        If EsTarjeta(f) Then
            With p.PagoTarjeta
                Dim lote, cupon As Integer
                Integer.TryParse(txtLote.Text.Trim, lote)
                Integer.TryParse(txtCupon.Text.Trim, cupon)
                Dim tc = TryCast(cbxTarjeta.SelectedItem, tarjeta_cobro)
                If tc IsNot Nothing Then .Tarjeta_Cobro = tc
                .cupon = cupon
                .cuotas = Convert.ToInt32(nudCuotasTarjeta.Value)
                ' An edited payment keeps its card date; only an unset one takes the payment date.
                If .fecha = Date.MinValue Then .fecha = FechaPago
                ' A new batch number gets a new (unsaved) batch; saving the invoice stores it.
                If lote > 0 AndAlso (.Lote_ Is Nothing OrElse .Lote_.nro_lote <> lote) Then
                    ' The same number as before keeps the existing batch object.
                    .Lote_ = New lote With {.nro_lote = lote}
                    .lote_id = 0
                End If
                ' Stored even as 0 when a pre-invoice leaves the lot blank.
                .lote = lote
            End With
        End If

        If EsCheque(f) Then
            With p.ChequeMovimiento.Cheque
                ' The cheque's amount follows the payment's amount.
                .importe = importe
                .banco = txtBanco.Text.Trim
                .nro_cheque = txtNroCheque.Text.Trim
                .fecha_emision = dtpEmision.Value.Date
                .vencimiento = dtpVencimientoCheque.Value.Date
                .pertenece = txtPertenece.Text.Trim
            End With
        End If

        If billetes IsNot Nothing Then p.v_lst_Billete = billetes

        If EsRetencion(f) Then
            With p.PagoRetencion
                Dim neto As Decimal
                LeerDecimal(txtImporteNeto.Text, neto)
                .Retencion = TryCast(cbxRetencion.SelectedItem, retencion)
                .nro_retencion = txtNroRetencion.Text.Trim
                .importe_neto = Math.Round(neto, 2)
            End With
        End If

        If EsCtaCte(f) Then
            With p.PagoCtaCte
                .cuotas = Convert.ToInt32(nudCuotasCtaCte.Value)
                .vencimiento = dtpVencimientoCtaCte.Value.Date
                ' New payments copy the template's interest; an edited payment is _pago itself and
                ' keeps its own.
                If Not _editar Then .interes = _pago.PagoCtaCte.interes
            End With
        End If
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        ' Commits a banknote cell still being typed, so Validar reads its value.
        dgvBilletes.EndEdit()
        Dim importe As Decimal, billetes As List(Of billete) = Nothing
        If Not Validar(importe, billetes) Then Return

        ' In edit mode the caller's payment changes only after validation passed; a new payment is
        ' marked with EstadoFila "N".
        Dim p = If(_editar, _pago, New pago With {.EstadoFila = "N"c})
        Guardar(p, importe, billetes)
        ' The caller reads the payment from Tag once the dialog returns OK.
        Tag = p
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
    End Sub
#End Region

End Class
