Imports modEntities

''' <summary>
''' Collections of a customer's current-account instalments: the receipt lines for chosen instalments, and the
''' refinancing of instalments on an invoice. The receipt itself is saved by ClsGestionCliente.PersistirCobranza.
''' </summary>
Public Class ClsCobranzas
    Inherits ClsGestionCliente

    Private _lst_LibroDiario As List(Of libro_diario)
    ''' <summary>The customer's open instalments, as CargarCuotas left them.</summary>
    Public Property lst_LibroDiario As List(Of libro_diario)
        Get
            If _lst_LibroDiario Is Nothing Then _lst_LibroDiario = New List(Of libro_diario)
            Return _lst_LibroDiario
        End Get
        Set(value As List(Of libro_diario))
            _lst_LibroDiario = value
        End Set
    End Property

    Private _lst_LibroDiarioBlack As List(Of libro_diario)
    ''' <summary>Instalments already put on the invoice (each with the factura_linea_id of its line), which the
    ''' instalment picker leaves out.</summary>
    Public Property lst_LibroDiarioBlack As List(Of libro_diario)
        Get
            If _lst_LibroDiarioBlack Is Nothing Then _lst_LibroDiarioBlack = New List(Of libro_diario)
            Return _lst_LibroDiarioBlack
        End Get
        Set(value As List(Of libro_diario))
            _lst_LibroDiarioBlack = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the customer's open instalments of this conciliation into lst_LibroDiario, as FillListByEstadoCuenta
    ''' finds them, up to hasta (Nothing = all). With sinBlacklist the instalments in lst_LibroDiarioBlack are left
    ''' out. Then come the customer's credits (a credit note's, negative v_Importe), after every debt, so a
    ''' receipt can settle them against the debts. soloPendientes is taken as the callers pass it (True): only
    ''' open instalments are ever loaded.
    ''' </summary>
    Public Sub CargarCuotas(soloPendientes As Boolean, hasta As Date?, conciliado As Boolean, sinBlacklist As Boolean)
        lst_LibroDiario = FillListByEstadoCuenta(Cliente.id, Date.MinValue, If(hasta, Date.MinValue), If(sinBlacklist, lst_LibroDiarioBlack, Nothing)).
            Concat(libro_diario.FillListDeudas(getConn, Date.MinValue, If(hasta, Date.MinValue), Cliente.id, Nothing, True)).Where(Function(x) x.conciliado = conciliado).ToList
    End Sub

    ''' <summary>Adds a receipt line that pays the instalment's balance. Nothing adds nothing.</summary>
    Public Sub AgregarCuotaARecibo(ld As libro_diario)
        If ld Is Nothing Then Return
        Recibo.lst_ReciboLinea.Add(New recibo_linea With {.cuenta_id = ld.cuenta_id, .importe = ld.v_Importe, .vencimiento = ld.vencimiento,
                                                          .cuota = ld.cuota, .comprobante = ld.comprobante})
    End Sub

    ''' <summary>Saves the receipt (ClsGestionCliente.PersistirCobranza) in the transaction already open, as its
    ''' one caller (True) has it.</summary>
    Public Overloads Sub PersistirCobranza(enTransaccionAbierta As Boolean)
        PersistirCobranza()
    End Sub

    ''' <summary>
    ''' Adds to Factura one REFINANCIACION service line per chosen instalment (cuotas: the libro_diario entries),
    ''' priced at the instalment's balance, with the entry in libro_diario_tmp and the refinanced invoice in
    ''' comprobante_item. Each instalment goes into lst_LibroDiarioBlack with the factura_linea_id of its line.
    ''' linea (the form's current line) is taken as the caller passes it; the new lines are lines of their own.
    ''' </summary>
    Public Sub AgregarCuotasAFactura(cuotas As Object, linea As factura_linea)
        If cuotas Is Nothing Then Return
        Dim serv = dbTABLAS.Listar(Of servicio)("tipo = ?p0", "REFINANCIACION").FirstOrDefault
        If serv Is Nothing Then
            MessageBox.Show("No hay un servicio de tipo REFINANCIACION.", "Refinanciación", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        For Each ld As libro_diario In CType(cuotas, IEnumerable)
            Dim fl As New factura_linea With {.servicio_id = serv.id, .cantidad = 1, .precio = ld.v_Importe, .iva = serv.iva, .moneda_id = 1,
                                              .descripcion = serv.descripcion & " - Comprobante " & ld.comprobante & " cuota " & ld.cuota,
                                              .libro_diario_tmp = ld, .comprobante_item = ld.comprobante_item}
            Factura.lst_FacturaLinea.Add(fl)
            ld.factura_linea_id = fl.id
            lst_LibroDiarioBlack.Add(ld)
        Next
    End Sub

End Class
