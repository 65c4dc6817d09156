' Saves a sales prefactura built from the invoice being edited, or marks it as invoiced and
' withdrawn. PersistirPrefactura either flags the stored prefactura and notes the invoice number
' on its communication line, or rewrites the whole prefactura. A rewrite deletes the stored child
' rows, saves the header, then copies the lines and payments from Factura and moves each stocked
' product into the reserved-stock deposit. For an existing prefactura, a copy loaded before the
' deletes is passed to LoguearPrefactura, which logs the differences. Every write goes through the
' same getConn and gettrn, and the other methods rebuild the payment list or build messages about
' products that could not be loaded.
Imports modEntities
Imports modEntities.ClsEnumerados
Imports MySql.Data.MySqlClient
Partial Public Class ClsFacturaVta


    ''' <summary>
    ''' With facturar True, only Factura.Prefactura is updated and the method returns early;
    ''' otherwise the Prefactura property is fully rewritten from Factura.
    ''' </summary>
    Public Overloads Sub PersistirPrefactura(facturar As Boolean)
        ' For a new prefactura this stays unloaded with id 0, which is what skips the change log
        ' at the end.
        Dim cPrefactura As New prefactura
        If facturar Then
            Dim prefact As prefactura = Factura.Prefactura
            prefact.baja = True
            prefact.Update(getConn, gettrn)
            ' The note is appended to the existing observaciones rather than replacing them, and
            ' the line's timestamp is refreshed before its own Update.
            prefact.Comunicacion_linea.observaciones &= vbNewLine & "Facturación de la Prefactura Nro.: " & prefact.nro_prefactura & " con la Factura Nro.: " & Factura.nro_factura
            prefact.Comunicacion_linea.fechahora = ClsMain.FechaHora
            prefact.Comunicacion_linea.Update(getConn, gettrn)
            Return
        End If
        ' An id above zero means the prefactura is already stored; it is reloaded first so
        ' cPrefactura keeps the original lines before the deletes below remove them.
        If Prefactura.id > 0 Then
            cPrefactura.FillByprefactura(Prefactura.id, getConn)

            For Each reg In Prefactura.lstMovimiento
                reg.Delete(getConn, gettrn)
            Next
            For Each reg In Prefactura.lst_PrefacturaLinea
                reg.Delete(getConn, gettrn)
            Next
            ' The deleted lines leave the list too; the lines written below take their place.
            Prefactura.lst_PrefacturaLinea.Clear()
            ' Each payment's card, cheque and current-account detail rows are deleted before the
            ' payment row they point to through pago_id.
            For Each reg In Prefactura.lst_PrefacturaPago
                reg.PrePagoTarjeta.Delete(getConn, gettrn)
                reg.PreCheque.Delete(getConn, gettrn)
                reg.PrepagoCtacte.Delete(getConn, gettrn)
                reg.Delete(getConn, gettrn)
            Next
            For Each reg In Prefactura.lst_PreFacturaImpuesto
                reg.Delete(getConn, gettrn)
            Next
        Else
            ' Only a new prefactura is stamped with the session user and time; an existing one
            ' keeps its original registration data.
            Prefactura.usuario_registra_id = ClsVariablesSesion.Instancia.Usuario.id
            Prefactura.Usuario_registra = ClsVariablesSesion.Instancia.Usuario
            Prefactura.vFechahoraAdic = ClsVariablesSesion.Instancia.FechaHora
        End If
        ' The header is saved before any child row, because every line, stock movement and payment
        ' below copies Prefactura.id.
        Prefactura.InsertUpdate(getConn, gettrn)

        ' Client branches with id 0 are not yet stored; they are inserted under the prefactura's
        ' entity and its locality.
        For Each clcSuc In Factura.Cliente.lst_Cliente_sucursal
            If clcSuc.id = 0 Then
                clcSuc.cliente_id = Prefactura.Entidad.id
                clcSuc.localidad_id = Prefactura.Entidad.localidad_id
                clcSuc.Insert(getConn, gettrn)
            End If
        Next
        ' The first branch id is kept as an additional value keyed by cliente_sucursal_id; with no
        ' branches nothing is set.
        If Prefactura.Cliente.lst_Cliente_sucursal.Count > 0 Then
            Prefactura.setAdicional(prefactura.K.cliente_sucursal_id, Prefactura.Cliente.lst_Cliente_sucursal.First.id)
        End If

        ' Each invoice line is copied into a new prefactura line and added to Prefactura's list,
        ' which is the list LoguearPrefactura compares with the stored copy.
        For Each linFac In Factura.lst_FacturaLinea
            Dim linPre As New prefactura_linea
            With linPre
                .cantidad = linFac.cantidad
                .descripcion = linFac.descripcion
                .bonificacion = linFac.bonificacion
                .iva = linFac.iva
                .suntuario = linFac.suntuario
                .precio = linFac.precio
                .cod_bar = linFac.cod_bar
                .prefactura_id = Prefactura.id
                .producto_stk_id = linFac.producto_stk_id
                .servicio_id = linFac.servicio_id
                .deposito_id = linFac.v_deposito_id
                .producto_id = linFac.producto_id
                ' orden_id is only set when a temporary journal entry exists; otherwise it keeps
                ' its default.
                If linFac.libro_diario_tmp IsNot Nothing Then
                    .orden_id = linFac.libro_diario_tmp.id
                End If
                .promocion_linea_id = linFac.promocion_linea_id
                ' When the line carries a stored journal entry, its comprobante replaces the
                ' barcode copied a few lines above.
                If linFac.v_LibroDiario.id > 0 Then
                    .cod_bar = linFac.v_LibroDiario.comprobante
                End If
                .Insert(getConn, gettrn)
                Prefactura.lst_PrefacturaLinea.Add(linPre)

                ' Only lines with a stock item move stock; services and lines with producto_stk_id
                ' 0 skip the reservation.
                If linFac.producto_stk_id > 0 Then
                    ' If the item is not in stock in the line's deposit, the exception abandons
                    ' the rest of the save, leaving the rows already written inside gettrn.
                    If linFac.Producto_stk.isStock(linFac.v_v_Deposito) Then
                        linFac.Producto_stk.lst_Movimiento = Nothing
                        ' hago el egreso del deposito figurado
                        Dim deposito_id As Integer = linFac.Producto_stk.vUltimoDeposito.id
                        ' A reservation is a pair of movements: an egress from the item's last
                        ' deposit and an ingress into the reserved deposit, both tagged with the
                        ' prefactura id.
                        Dim movSalida As New movimiento With {.fechahora = ClsMain.FechaHora,
                                                                .movimiento_estado_id = movimiento_estado.getIdEstado("PREFACTURA EGRESO", "EGRESO"),
                                                                .producto_stk_id = linFac.producto_stk_id,
                                                                .deposito_id = deposito_id,
                                                                .usuario_id = ClsVariablesSesion.Instancia.Usuario.id,
                                                                .prefactura_id = Prefactura.id
                                                               }
                        movSalida.Insert(getConn, gettrn)
                        ' The reserved deposit is read per session branch with default "0"; a
                        ' value of 0 means it was never configured, and the save is stopped.
                        Dim depReservados As String = parametro.GetValor("DEPOSITO RESERVADOS", "0", "Identificador del depósito donde se colocan los productos de stock reservados por una prefactura.", ClsVariablesSesion.Instancia.Sucursal.id, ClsEnumerados.Acceso.Administrador, "VENTA")
                        If CDbl(depReservados) = 0 Then Throw New Exception("No está configurado el parámetro 'DEPOSITO RESERVADOS' para esta sucursal.")
                        ' The ingress starts as a clone of the egress, sharing its product, user,
                        ' time and prefactura id; only its state and deposit are replaced.
                        Dim movEntrada = movSalida.Clone
                        movEntrada.movimiento_estado_id = movimiento_estado.getIdEstado("PREFACTURA INGRESO", "INGRESO")
                        movEntrada.deposito_id = CInt(depReservados)
                        movEntrada.Insert(getConn, gettrn)
                        movEntrada.IncrementarSegundos(getConn, gettrn)
                    Else
                        Throw New Exception("No se encuentra stock del producto " & linFac.Producto_stk.vCodDesc & " ID: " & linFac.producto_stk_id & ", es posible tambien que se haya movido del deposito el producto seleccionado.")
                    End If
                End If
            End With
        Next

        ' The detail row is chosen by a case-insensitive substring of Forma_pago.tipo, checked in
        ' order "tarjeta", "cheque", "cta cte"; for example "Tarjeta Crédito" gets a card row, and
        ' any other type gets only the prefactura_pago row.
        For Each pagoFac In Factura.lst_Pago
            Dim preFactPago As New prefactura_pago

            With preFactPago
                .importe = pagoFac.importe
                .anulado = pagoFac.anulado
                .prefactura_id = Prefactura.id
                .forma_pago_id = pagoFac.forma_pago_id
                ' The payment is inserted first because each detail row copies preFactPago.id as
                ' its pago_id.
                .Insert(getConn, gettrn)
                If pagoFac.Forma_pago.tipo.ToLower.Contains("tarjeta") Then
                    Dim prePagoTarjeta As New prepago_tarjeta
                    prePagoTarjeta.cupon = pagoFac.PagoTarjeta.cupon
                    prePagoTarjeta.lote = pagoFac.PagoTarjeta.lote
                    prePagoTarjeta.cuotas = pagoFac.PagoTarjeta.cuotas
                    prePagoTarjeta.conciliado = pagoFac.PagoTarjeta.conciliado
                    prePagoTarjeta.fecha = pagoFac.PagoTarjeta.fecha
                    prePagoTarjeta.vencimiento = pagoFac.PagoTarjeta.vencimiento
                    prePagoTarjeta.controlado = pagoFac.PagoTarjeta.controlado
                    prePagoTarjeta.porcentaje_comercio = pagoFac.PagoTarjeta.porcentaje_comercio
                    prePagoTarjeta.porcentaje_banco = pagoFac.PagoTarjeta.porcentaje_banco
                    prePagoTarjeta.porcentaje_tarjeta = pagoFac.PagoTarjeta.porcentaje_tarjeta
                    prePagoTarjeta.tope_cliente = pagoFac.PagoTarjeta.tope_cliente
                    prePagoTarjeta.pago_id = preFactPago.id
                    prePagoTarjeta.lote_id = pagoFac.PagoTarjeta.lote_id
                    prePagoTarjeta.tarjeta_cobro_id = pagoFac.PagoTarjeta.tarjeta_cobro_id
                    prePagoTarjeta.tarjeta_banco_id = pagoFac.PagoTarjeta.tarjeta_banco_id
                    prePagoTarjeta.tarjeta_promocion_id = pagoFac.PagoTarjeta.tarjeta_promocion_id
                    prePagoTarjeta.Insert(getConn, gettrn)
                ElseIf pagoFac.Forma_pago.tipo.ToLower.Contains("cheque") Then
                    Dim preCheque As New precheque
                    preCheque.banco = pagoFac.ChequeMovimiento.Cheque.banco
                    preCheque.fecha_emision = pagoFac.ChequeMovimiento.Cheque.fecha_emision
                    preCheque.importe = pagoFac.ChequeMovimiento.Cheque.importe
                    preCheque.nro_cheque = pagoFac.ChequeMovimiento.Cheque.nro_cheque
                    ' pago_prov_id comes from the cheque movement, while the other cheque fields
                    ' come from its Cheque.
                    preCheque.pago_prov_id = pagoFac.ChequeMovimiento.pago_prov_id
                    preCheque.pertenece = pagoFac.ChequeMovimiento.Cheque.pertenece
                    preCheque.vencimiento = pagoFac.ChequeMovimiento.Cheque.vencimiento
                    preCheque.pago_id = preFactPago.id
                    preCheque.Insert(getConn, gettrn)
                ElseIf pagoFac.Forma_pago.tipo.ToLower.Contains("cta cte") Then
                    Dim preCtaCte As New prepago_ctacte
                    preCtaCte.cuotas = pagoFac.PagoCtaCte.cuotas
                    preCtaCte.interes = pagoFac.PagoCtaCte.interes
                    preCtaCte.vencimiento = pagoFac.PagoCtaCte.vencimiento
                    preCtaCte.pago_id = preFactPago.id
                    preCtaCte.Insert(getConn, gettrn)
                End If
            End With
        Next

        ' Only a prefactura loaded at the start, that is one that already existed, gets a change
        ' log.
        If cPrefactura.id > 0 Then
            LoguearPrefactura(Prefactura, cPrefactura)
        End If

    End Sub

    ''' <summary>
    ''' Builds one log entry: a header with user, number and date, then one appended text per
    ''' changed field, the added, modified and deleted lines, and the payment detail; it is keyed by
    ''' the prefactura id and inserted in the shared transaction.
    ''' </summary>
    Public Sub LoguearPrefactura(Prefactura As prefactura, prefOrig As prefactura)
        Dim log As New log("MODIFICACION PREVENTA", "prefactura", String.Format("{0} modifica la Preventa Nro {1} del {2}.", ClsVariablesSesion.Instancia.Usuario.ApeyNom, Prefactura.v_PrefijoNro, Prefactura.fecha))
        log.setAdicional(modEntities.log.K.id, Prefactura.id)

        With Prefactura
            If .entidad_id <> prefOrig.entidad_id Then
                log.log += String.Format("Cliente: {0}->{1}.{2}", prefOrig.v_ClienteAyN, .v_ClienteAyN, vbNewLine)
            End If
            If .fecha <> prefOrig.fecha Then
                log.log += String.Format("Fecha: {0}->{1}.{2}", prefOrig.fecha.ToString("d"), .fecha.ToString("d"), vbNewLine)
            End If
            If .v_PrefijoNro <> prefOrig.v_PrefijoNro Then
                log.log += String.Format("Nro: {0}->{1}.{2}", prefOrig.v_PrefijoNro, .v_PrefijoNro, vbNewLine)
            End If
            If .tipo_factura <> prefOrig.tipo_factura Then
                log.log += String.Format("Tipo: {0}->{1}.{2}", prefOrig.tipo_factura, .tipo_factura, vbNewLine)
            End If
            ' Both sides are trimmed, so differences only in surrounding spaces are not logged.
            If .ticket_proforma.Trim <> prefOrig.ticket_proforma.Trim Then
                log.log += String.Format("Legajo: {0}->{1}.{2}", prefOrig.ticket_proforma, .ticket_proforma, vbNewLine)
            End If
            If .usuario_id <> prefOrig.usuario_id Then
                log.log += String.Format("Vendedor: {0}->{1}{2}.", prefOrig.v_Usuario, .v_Usuario, vbNewLine)
            End If
            If .observaciones.Trim <> prefOrig.observaciones.Trim Then
                log.log += String.Format("Observaciones: {0}->{1}.{2}", prefOrig.observaciones, .observaciones, vbNewLine)
            End If

            ' A line whose id the stored copy lacks (id 0, or written again) is treated as added,
            ' and one missing from the new list is treated as deleted.
            Dim lineasNew = .lst_PrefacturaLinea.FindAll(Function(x) Not prefOrig.lst_PrefacturaLinea.Exists(Function(y) y.id = x.id)).ToList
            If lineasNew.Count > 0 Then
                log.log += "Líneas Agregadas:"
                For Each linNvo In lineasNew
                    log.log += String.Format("{0} {1} Subtotal: {2}.{3}", linNvo.cantidad, linNvo.descripcion, String.Format("{0:c}", linNvo.v_Subtotal), vbNewLine)
                Next
            End If

            ' A line counts as modified when its id is in both lists and its quantity, description
            ' or subtotal differs; the stored line is found again for each field compared.
            Dim lineamod = .lst_PrefacturaLinea.FindAll(Function(x) prefOrig.lst_PrefacturaLinea.Exists(Function(y) y.id = x.id) AndAlso (x.cantidad <> (prefOrig.lst_PrefacturaLinea.Find(Function(y) y.id = x.id).cantidad) _
                                                                OrElse x.descripcion <> (prefOrig.lst_PrefacturaLinea.Find(Function(y) y.id = x.id).descripcion) _
                                                                OrElse x.v_Subtotal <> (prefOrig.lst_PrefacturaLinea.Find(Function(y) y.id = x.id).v_Subtotal))
                                                        ).ToList
            If lineamod.Count > 0 Then
                log.log += "Líneas Modificadas:"
                For Each linMod In lineamod
                    Dim linVie = prefOrig.lst_PrefacturaLinea.Find(Function(x) x.id = linMod.id)
                    ' Each entry shows the current line's values, an arrow, then the stored line's
                    ' values.
                    log.log += String.Format("{0} {1} Subtotal: {2}->{3} {4} Subtotal: {5}.{6}", linMod.cantidad, linMod.descripcion, String.Format("{0:c}", linMod.v_Subtotal), linVie.cantidad, linVie.descripcion, String.Format("{0:c}", linVie.v_Subtotal), vbNewLine)
                Next
            End If

            Dim lineaDel = prefOrig.lst_PrefacturaLinea.FindAll(Function(x) .lst_PrefacturaLinea.Find(Function(y) y.id = x.id) Is Nothing).ToList
            If lineaDel.Count > 0 Then
                log.log += "Líneas Eliminadas:"
                For Each linDel In lineaDel
                    log.log += String.Format("{0} {1} Subtotal: {2}.{3}", linDel.cantidad, linDel.descripcion, String.Format("{0:c}", linDel.v_Subtotal), vbNewLine)
                Next
            End If

            ' Payments are compared as whole detail strings, so any change in them logs both
            ' complete texts.
            If .vDetallePagos <> prefOrig.vDetallePagos Then
                log.log += String.Format("Cliente: {0}->{1}.{2}", prefOrig.vDetallePagos, .vDetallePagos, vbNewLine)
            End If

            ' The entry is inserted even when no field or line differed, leaving only the header
            ' text.
            log.Insert(getConn, gettrn)
        End With




    End Sub

    ''' <summary>
    ''' Keeps only payments whose current-account interest is above zero and adds one balancing
    ''' payment for the rest; for example, a total of 1000 with kept payments of 600 adds a payment
    ''' of 400 in 1 cuota at 0 interest, due today.
    ''' </summary>
    Public Sub ActualizarPagos()
        Dim lstPagos As List(Of pago) = Factura.lst_Pago.Where(Function(pa) pa.PagoCtaCte.interes > 0).ToList
        ' The first payment's form is read before the list is cleared; on an empty payment list
        ' First throws InvalidOperationException.
        Dim fp As Integer = Factura.lst_Pago.First.forma_pago_id
        Factura.lst_Pago.Clear()
        Factura.lst_Pago.AddRange(lstPagos)
        Dim suma As Decimal = lstPagos.Sum(Function(pag) pag.ImportePesos)
        ' When the kept payments already match the total, no balancing payment is added.
        If Factura.v_TotalFactura - suma <> 0 Then
            Dim pag As New pago
            pag.forma_pago_id = fp
            pag.importe = Factura.v_TotalFactura - suma
            With pag
                .PagoCtaCte.cuotas = 1
                .PagoCtaCte.interes = 0
                .PagoCtaCte.vencimiento = ClsMain.FechaHoy
            End With
            Factura.lst_Pago.Add(pag)
        End If
    End Sub

    ''' <summary>
    ''' Groups the products that were not loaded by id and writes one line per product as "(count)
    ''' code-description"; a product missing twice shows "(2)".
    ''' </summary>
    Public Function MensajeStockDeposito() As String
        Dim mens As String = "No hay stock en el deposito seleccionado de los siguientes productos:" & vbNewLine
        For Each IdCan In (From pr In lst_ProductosQueNoSeCargaron Group pr By pr.id Into Group
                      Select cantidad = Group.Count, First = Group.First).ToList
            mens &= "(" & IdCan.cantidad & ") " & IdCan.First.vCodDesc & vbNewLine

        Next
        Return mens & vbNewLine & "Pudo haber ocurrido un movimiento entre depositos o una venta mientras se realizaba el proceso actual."
    End Function

    ''' <summary>
    ''' Groups the stock items that were not loaded by product and lists their ids; two items 15 and
    ''' 16 of one product give "(2) description IDs: 15, 16".
    ''' </summary>
    Public Function MensajeProductosNoEnStock() As String
        Dim mens As String = "Los siguientes productos ya no se encuentran en stock: " & vbNewLine
        For Each prd In (From s In lst_ProductosStkQueNoSeCargaron Group s By s.producto_id Into Group
                     Select cantidad = Group.Count, First = Group.First, lstPS = Group.ToList).ToList
            mens &= "(" & prd.cantidad & ") " & prd.First.vCodDesc & " IDs: " & String.Join(", ", prd.lstPS.Select(Function(x) x.id)) & vbNewLine
        Next
        Return mens & vbNewLine & "Pudo haber ocurrido un movimiento entre depositos o una venta mientras se realizaba el proceso actual."
    End Function

End Class
