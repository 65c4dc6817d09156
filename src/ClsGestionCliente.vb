Imports modEntities

Public Class ClsGestionCliente
    Inherits modEntities.ClsMain

    Private _Cliente As cliente
    ''' <summary>
    ''' Reading this property never yields Nothing, because an unset customer is replaced by a new
    ''' empty cliente. The queries below therefore run against a blank customer rather than failing
    ''' when none was assigned.
    ''' </summary>
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then _Cliente = New cliente
            Return _Cliente
        End Get
        Set(ByVal value As cliente)
            _Cliente = value
        End Set
    End Property

    Private _Recibo As recibo
    Public Property Recibo() As recibo
        Get
            If _Recibo Is Nothing Then _Recibo = New recibo
            Return _Recibo
        End Get
        Set(ByVal value As recibo)
            _Recibo = value
        End Set
    End Property

    Private _Pago As pago
    Public Property Pago() As pago
        Get
            If _Pago Is Nothing Then _Pago = New pago
            Return _Pago
        End Get
        Set(ByVal value As pago)
            _Pago = value
        End Set
    End Property

    Private _LibroDiario As libro_diario
    Public Property LibroDiario() As libro_diario
        Get
            If _LibroDiario Is Nothing Then _LibroDiario = New libro_diario
            Return _LibroDiario
        End Get
        Set(ByVal value As libro_diario)
            _LibroDiario = value
        End Set
    End Property

    Private blacklist As String

    Private _Factura As factura
    Public Property Factura() As factura
        Get
            If _Factura Is Nothing Then _Factura = New factura
            Return _Factura
        End Get
        Set(ByVal value As factura)
            _Factura = value
        End Set
    End Property

    ''' <summary>
    ''' Filters invoices by date range and Cliente.id, then passes the list through CargarRelaciones
    ''' before returning. This and CargarPrefacturas key on Cliente.id, while the remito,
    ''' presupuesto and recibo queries key on Cliente.entidad_id.
    ''' </summary>
    Public Function CargarComprasCliente(ByVal Desde As Date, ByVal Hasta As Date) As List(Of factura)

        Dim Comprobantes As List(Of factura) = factura.FillListByParameters(Me.getConn, "", Desde, Hasta, Me.Cliente.id,
                                                              True, "CLIENTE", 0, "AMBOS", True, 0, 0, , 0, 0, False, 0, 0)

        Return factura.CargarRelaciones(Comprobantes)


    End Function

    Public Function CargarPrefacturas(anuladas As Boolean) As List(Of prefactura)

        Return prefactura.FillList(Me.getConn, False, Me.Cliente.id, True, 0, 0, anuladas)

    End Function
    Public Function CargarRemitosCliente(ByVal Desde As Date, ByVal Hasta As Date) As List(Of remito)

        Return remito.FillListByParameters(False, 0, 0, 0, "ambos", Desde, Hasta, Nothing, , , Me.Cliente.entidad_id)

    End Function

    Public Function CargarPresupuestosCliente(ByVal Desde As Date, ByVal Hasta As Date) As List(Of presupuesto)

        ' Unlike the other range queries, the bounds are passed with .Date, so any time of day on
        ' Desde and Hasta is dropped.
        Return presupuesto.FillListByParameters(Desde.Date, Hasta.Date, 0, Me.Cliente.entidad_id)

    End Function

    Public Function CargarRecibosCliente(ByVal Desde As Date, ByVal Hasta As Date) As List(Of recibo)

        Return recibo.FillListByFilter(Me.getConn, Desde, Hasta, Me.Cliente.entidad_id)

    End Function

    ''' <summary>
    ''' Soft-deletes a pre-invoice inside the current transaction: it logs the detail, sets baja,
    ''' finalizes the linked communication and its tasks, and deletes the pre-invoice's movements.
    ''' Any exception returns False, but writes already made on gettrn stay in that transaction, so
    ''' the caller that owns it decides whether to commit.
    ''' </summary>
    Public Function EliminarPrefactura(ByVal Prefactura As prefactura) As Boolean

        Try
            With Prefactura
                Dim detallePrefacturaEliminada As String
                detallePrefacturaEliminada = "ELIMINACION PREFACTURA VENTA " & .nro_prefactura & " - Fecha: " & .fecha & " - Entidad: " & .v_ClienteAyN & " - Importe: $" & .v_Total

                Dim log As New log("ELIMINACION PREFACTURA VENTA", "prefactura", detallePrefacturaEliminada)
                log.setAdicional("id", CStr(.id))
                log.Insert(Me.getConn, Me.gettrn)
                .baja = True
                ' The state is matched case-insensitively through ToUpper. If no state is named
                ' FINALIZADA, Find returns Nothing, reading .id throws, and the method returns
                ' False.
                .Comunicacion_linea.Comunicacion.comunicacion_estado_id = ClsEnumerados.Instancia.lst_ComunicacionEstado.Find(Function(x) x.nombre.ToUpper = "FINALIZADA").id
                .Update(Me.getConn, Me.gettrn)
                .Comunicacion_linea.Comunicacion.Update(Me.getConn, Me.gettrn)

                ' Count is used as a Boolean, so any nonzero count enters the loop.
                If .Comunicacion_linea.lst_Tarea.Count Then
                    For Each tar In .Comunicacion_linea.lst_Tarea
                        tar.estado = "FINALIZADA"
                        tar.Update(Me.getConn, Me.gettrn)
                    Next
                End If

                ' Movements are deleted only after the pre-invoice and the communication have been
                ' updated.
                For Each mov As movimiento In .lstMovimiento
                    mov.Delete(Me.getConn, Me.gettrn)
                Next
            End With


            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    Public Sub ActualizarFactura()

        Me.Factura.Update(Me.getConn, Me.gettrn)

    End Sub

    ''' <summary>
    ''' Reloads the invoice's payments through the session connection and proceeds only when there
    ''' is exactly one. That payment is moved to the new payment method and a note is appended to
    ''' the invoice. The invoice's journal lines are then re-pointed, and the change is logged. On
    ''' failure, a new Exception with only the original message is thrown, so the original type and
    ''' stack are lost.
    ''' </summary>
    Public Sub ActualizarFacturaFormaPago(ByVal NuevaFormaPago As forma_pago)
        Try

            'Levanto los pagos de la factura 
            Me.Factura.FillByfactura(Me.Factura.id, ClsVariablesSesion.Instancia.getConn)

            ' For example, an invoice paid with two methods has Count 2 and ends in the "Verificar
            ' los pagos" exception with nothing changed.
            If Me.Factura.lst_Pago.Count = 1 Then

                Dim nombreFPOrigen As String = Me.Factura.lst_Pago.First.NombreFormaPago

                Me.Factura.lst_Pago.First.forma_pago_id = NuevaFormaPago.id

                Me.Factura.lst_Pago.First.Update(Me.getConn, Me.gettrn)
                ' The note is appended with no separator, so repeated changes run together in
                ' observacion.
                Me.Factura.observacion &= "Cambio de convenio: " & nombreFPOrigen & "->" & NuevaFormaPago.nombre
                Me.Factura.Update(Me.getConn, Me.gettrn)

                Dim lstLibroDiario As List(Of libro_diario) = libro_diario.FillListByCuotasCliente(ClsVariablesSesion.Instancia.getConn, Me.Factura.entidad_id, Nothing, False, Me.Factura.nro_factura,
                                                                                                     Nothing, Nothing, Nothing, Nothing, 0, False, True)
                ' Only lines with haber = 0 move to the new method's account, so the credit side
                ' of the entry keeps its account.
                For Each cl As libro_diario In lstLibroDiario.Where(Function(ld) ld.haber = 0).ToList
                    cl.cuenta_id = NuevaFormaPago.cuenta_id
                    cl.Update(getConn, gettrn)
                Next


                Dim log_update As New log("MODIFICACION CONVENIO FACTURA ", "factura", Me.Factura.id, "Factura Nro. " & Me.Factura.nro_factura & " modificación de convenio de " & nombreFPOrigen & " a " & NuevaFormaPago.nombre)
                log_update.Insert(ClsVariablesSesion.Instancia.getConn, ClsVariablesSesion.Instancia.getTrn)


            Else
                Throw New Exception("Verificar los pagos de la factura " & Me.Factura.nro_factura)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Sub

    Public Sub ModificarConveniosPorLote()

    End Sub

    Public Function ReturnLastNro() As Integer

        Return Recibo.ReturnLastNro()

    End Function

    ''' <summary>
    ''' Passes the journal loader the distinct ids of the excluded entries. For example, entries
    ''' with ids 5, 5 and 8 become [5, 8]. A Nothing argument yields an empty list.
    ''' </summary>
    Public Function FillListByEstadoCuenta(
                                          ByVal entidad_id As Integer,
                                          ByVal desde As Date,
                                          ByVal hasta As Date,
                                          Optional ByVal blacklist_libro_diario As List(Of libro_diario) = Nothing
                                          ) As List(Of libro_diario)

        Dim blacklistid As New List(Of Integer)

        If Not blacklist_libro_diario Is Nothing Then

            blacklistid = (From l In blacklist_libro_diario Select l.id Distinct).ToList

        End If

        Return libro_diario.FillListDeudas(ClsVariablesSesion.Instancia.getConn, desde, hasta, entidad_id, blacklistid)

    End Function

    ''' <summary>
    ''' The process row is inserted first so its id can be stamped on the receipt and the payments.
    ''' The receipt is inserted only when EstadoFila is "N"; otherwise its existing id is used for
    ''' the lines and payments.
    ''' </summary>
    Public Sub PersistirCobranza()

        Dim oProceso As New proceso("COBRANZA", Me.Recibo.nro_recibo, Nothing, "")
        oProceso.Insert(Me.getConn, Me.gettrn)

        'Recibo
        If Me.Recibo.EstadoFila = "N" Then
            Me.Recibo.proceso_id = oProceso.id
            Me.Recibo.Insert(Me.getConn, Me.gettrn)
        End If

        'Recibo_Linea
        For Each rL As recibo_linea In Me.Recibo.lst_ReciboLinea
            rL.recibo_id = Me.Recibo.id
            rL.Insert(Me.getConn, Me.gettrn)
        Next

        'Pagos
        For Each pg As pago In Me.Recibo.lst_Pago

            With pg
                .recibo_id = Me.Recibo.id
                .proceso_id = oProceso.id
                ' The payment is inserted before its card, cheque or account record, so .id is
                ' available as their pago_id.
                .Insert(Me.getConn, Me.gettrn)

                ' Type checks are case-insensitive substring tests tried in order. A type
                ' containing both "tarjeta" and "cheque" takes the card branch only.
                If .Forma_pago.tipo.ToLower.Contains("tarjeta") Then
                    .PagoTarjeta.fecha = Me.Recibo.fechahora.Date
                    .PagoTarjeta.pago_id = .id
                    .PagoTarjeta.vencimiento = .PagoTarjeta.FechadeCobro
                    .PagoTarjeta.Insert(Me.getConn, Me.gettrn)


                    Dim movComprobanteTC As New movimiento_comprobante

                    With movComprobanteTC
                        .pago_tarjeta_id = pg.PagoTarjeta.id
                        .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                        .usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                        .movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")
                        .proceso_id = pg.proceso_id
                        .Insert(Me.getConn, Me.gettrn)
                    End With

                ElseIf .Forma_pago.tipo.ToLower.Contains("cheque") Then
                    .Cheque.pago_id = .id
                    .Cheque.Insert(Me.getConn, Me.gettrn)

                ElseIf .Forma_pago.tipo.ToLower.Contains("cta cte") Then
                    .PagoCtaCte.pago_id = .id
                    .PagoCtaCte.Insert(Me.getConn, Me.gettrn)
                End If
            End With


        Next

        'Asiento
        Dim M As New moneda
        ' Loads the moneda with id 1, and PagoContable converts every payment amount with it.
        M.FillBymoneda(1, Me.getConn)
        PagoContable(M, oProceso.id)

    End Sub

    ''' <summary>
    ''' Builds the full journal entry before posting anything. There is one debit line per payment,
    ''' converted with CotizarDePeso and taking the card's account for card payments. Account
    ''' payments become one line per installment. There is one credit line per receipt line.
    ''' AsientoContable then posts the whole list at once. Finally, movements for third-party
    ''' cheques are inserted.
    ''' </summary>
    Private Sub PagoContable(ByVal M As moneda, ByVal procesoID As Integer)

        Dim lst_LibroDiario As New List(Of libro_diario)
        Dim lld As libro_diario

        'RECIBO PAGO
        Dim total_Recibo As Decimal

        For Each p As pago In Me.Recibo.lst_Pago
            lld = New libro_diario(p.Forma_pago.cuenta_id, M.CotizarDePeso(p.ImportePesos), 0, True,
                                   Me.Recibo.fechahora, procesoID, Me.Recibo.cliente_id, M.id,
                                   True, "")

            With lld
                total_Recibo += .debe
                'debe

                'haber
                .comprobante = Me.Recibo.nro_recibo

                If p.Forma_pago.tipo.ToLower.Contains("tarjeta") Then
                    .cuenta_id = p.PagoTarjeta.Tarjeta_Cobro.Tarjeta.cuenta_id
                    .vencimiento = p.PagoTarjeta.FechadeCobro
                    .cuotas = p.PagoTarjeta.cuotas
                End If

                If p.Forma_pago.tipo.ToLower.Contains("cheque") Then
                    .vencimiento = p.Cheque.vencimiento

                    Dim chequeMov As New cheque_movimiento
                    chequeMov.Cheque = p.Cheque
                    chequeMov.cheque_id = p.Cheque.id
                    chequeMov.movimiento_estado_id = movimiento_estado.getIdEstado("INGRESO", "INGRESO")
                    chequeMov.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                    chequeMov.pago_id = p.id
                    chequeMov.LibroDiario = lld
                    p.Cheque.lstChequeMovimiento.Add(chequeMov)
                End If

                If p.Forma_pago.tipo.ToLower.Contains("cta cte") Then

                    ' The same lld is mutated and cloned per installment. For example, with 3
                    ' installments, PrimerCuota 100, v_importe_cuota 80 and vencimiento in month
                    ' M, the lines are 100 due M, 80 due M+1 and 80 due M+2, each converted. With
                    ' 0 installments no line is added for that payment.
                    For i = 1 To p.PagoCtaCte.cuotas
                        .debe = M.CotizarDePeso(p.v_importe_cuota)
                        If i = 1 Then
                            .debe = M.CotizarDePeso(p.PrimerCuota)
                        End If
                        .cuota = i
                        .cuotas = p.PagoCtaCte.cuotas
                        .vencimiento = p.PagoCtaCte.vencimiento.AddMonths(i - 1)

                        lst_LibroDiario.Add(lld.Clone)
                    Next

                Else

                    lst_LibroDiario.Add(lld)

                End If

            End With

        Next

        For Each rL As recibo_linea In Me.Recibo.lst_ReciboLinea

            lld = New libro_diario(rL.cuenta_id, 0, rL.importe, True,
                                   rL.vencimiento, procesoID, Me.Recibo.cliente_id, M.id,
                                   True, "")

            With lld
                .cuota = rL.cuota
                'haber
                If rL.comprobante.Length > 0 Then
                    .comprobante = rL.comprobante
                Else
                    .comprobante = Me.Recibo.nro_recibo
                End If

                lst_LibroDiario.Add(lld)
            End With

        Next

        libro_diario.AsientoContable(lst_LibroDiario, Me.getConn, Me.gettrn)


        For Each pCheque As pago In Me.Recibo.lst_Pago.Where(Function(pg) pg.Forma_pago.tipo = "CHEQUE TERCERO" OrElse
                      pg.Forma_pago.tipo = "E-CHEQ CHEQUE TERCERO").ToList

            Dim ultimoMov As cheque_movimiento = pCheque.Cheque.lstChequeMovimiento.Last

            If Not ultimoMov Is Nothing Then

                ultimoMov.libro_diario_id = ultimoMov.LibroDiario.id
                ultimoMov.Insert(Me.getConn, Me.gettrn)
            End If

        Next

    End Sub


End Class
