' Saves a sales invoice together with the documents it triggers. When lines refinance earlier
' vouchers, PersistirFacturaVenta first issues one credit note per refinanced voucher. It settles
' those notes against the client's open instalments in a single collection receipt. It then folds
' the refinancing lines into one line per voucher before FacturaConMovimiento stores the invoice.
' Afterwards it saves new client branches, accounting entries per payment currency and, on
' request, a delivery order that GenerarOrdenEntrega builds from the product lines.
Imports modEntities
Imports modEntidad
Imports modFunciones
Imports modTesoreria
Imports modVentas
Imports modStock
Imports modCompras

Partial Public Class ClsFacturaVta

    Public Overloads Sub PersistirFacturaVenta(Optional haceOrdenEntrega As Boolean = False, Optional facturaSinStock As Boolean = False)

        Dim lst_Moneda As List(Of modEntities.moneda)

        Try

            ' The whole refinancing branch runs only if at least one line's service is of type
            ' REFINANCIACION.
            If Factura.lst_FacturaLinea.Exists(Function(x) x.Servicio.tipo = "REFINANCIACION") Then

                Dim lst_FacturaNC_Rfn As New List(Of modEntities.factura)
                Dim lst_FacturaRfn As New List(Of modEntities.factura)

                ' Lines without libro_diario_tmp are left out. Grouping by the voucher of the
                ' ledger entry yields one credit note per refinanced voucher, priced at the sum of
                ' its lines; for example, prices 40 and 60 on the same voucher give
                ' totalRefinanciado 100.
                For Each g In (From fl In Factura.lst_FacturaLinea
                               Where fl.Servicio.tipo = "REFINANCIACION" AndAlso fl.libro_diario_tmp IsNot Nothing
                               Group By fl.libro_diario_tmp.comprobante
                               Into Group
                               Select NroFactura = comprobante, entidad_id = Group.First.libro_diario_tmp.entidad_id, servicio_id = Group.First.servicio_id, descripcion = Group.First.descripcion, totalRefinanciado = Group.Sum(Function(x) x.precio), libro_diario_tmp = Group.First.libro_diario_tmp)

                    Dim facVta As New ClsFacturaVta
                    Dim fac As modEntities.factura = Factura.Clone

                    fac.tipo_factura = "NOTA DE CREDITO"
                    fac.pto_vta_id = Factura.pto_vta_id
                    fac.Pto_vta = Factura.Pto_vta
                    ' The number is the point of sale padded to 4 digits, a dash, and the
                    ' ReturnLastNro result padded to 8 digits.
                    fac.nro_factura = FuncUtiles.CerosAIzq(fac.Pto_vta.nro, 4) & "-" & FuncUtiles.CerosAIzq(fac.ReturnLastNro(ClsVariablesSesion.Instancia.Sucursal.id, fac.tipo, fac.conciliado, fac.pto_vta_id), 8)

                    ' Looks up the refinanced invoice by its number and the ledger entity; First
                    ' throws if nothing matches, which aborts the whole save.
                    Dim oRef As modEntities.factura = modEntities.factura.FillListByParameters(ClsVariablesSesion.Instancia.getConn, g.NroFactura, Date.MinValue, Date.MinValue, g.entidad_id, False, "", 0, "AMBOS", True, 0, 0, Nothing, 0, 0, False, 0, 0, Nothing, 0, False, False, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToList.First

                    Dim fac_lin As New modEntities.factura_linea

                    fac_lin.servicio_id = g.servicio_id
                    fac_lin.descripcion = "Refinanciacion de comprobante " & g.NroFactura
                    ' Negated so the credit note line carries the refinanced total as a negative
                    ' price, e.g. 100 becomes -100.
                    fac_lin.precio = g.totalRefinanciado * -1
                    fac_lin.id = oRef.lst_FacturaLinea.First.id
                    fac_lin.cantidad = 1
                    fac_lin.moneda_id = ClsEnumerados.Instancia.lst_Moneda.First.id
                    fac_lin.libro_diario_tmp = g.libro_diario_tmp

                    fac.lst_FacturaLinea.Add(fac_lin)
                    lst_FacturaRfn.Add(oRef)

                    Dim pago_F As New modEntities.pago

                    ' The credit note is settled on account in one instalment due today, using the
                    ' refinanced invoice's first payment method and the credit note's own total.
                    pago_F.forma_pago_id = oRef.lst_Pago.First.forma_pago_id
                    pago_F.importe = fac.v_TotalFactura
                    pago_F.PagoCtaCte.cuotas = 1
                    pago_F.PagoCtaCte.vencimiento = FechaHoy
                    fac.lst_Pago.Add(pago_F)

                    facVta.Factura = fac
                    ' Each credit note is persisted before the receipt is built, because the
                    ' receipt below finds their ledger entries by credit note id.
                    facVta.PersistirNotaCredito(0)
                    lst_FacturaNC_Rfn.Add(fac)
                Next


                Dim cobranzas As New ClsCobranzas
                cobranzas.Cliente = Factura.Cliente


                ' Loads the client's open instalments into lst_LibroDiario, from which the receipt
                ' lines are chosen.
                cobranzas.CargarCuotas(True, Nothing, Factura.conciliado, False)

                    ' The sign is flipped to get a positive amount to apply against the client's
                    ' debt.
                    Dim totalRfn = lst_FacturaNC_Rfn.Sum(Function(x) x.v_TotalFactura) * -1

                    ' Applies that amount, in list order, to entries whose account classification
                    ' is 4; the entry where it runs out is added with its receipt line cut to the
                    ' remainder. For example, 150 over entries of 100 and 80 takes the first whole
                    ' and leaves 50. The second then goes in with importe 50, the remainder
                    ' becomes -30, and later entries are skipped.
                    For Each libroDiario In cobranzas.lst_LibroDiario.FindAll(Function(x) x.Cuenta IsNot Nothing AndAlso x.Cuenta.cuenta_clasificacion_id = 4)
                        If totalRfn > 0 Then
                            If totalRfn > libroDiario.v_Importe Then
                                cobranzas.AgregarCuotaARecibo(libroDiario)
                            Else
                                cobranzas.AgregarCuotaARecibo(libroDiario)
                                cobranzas.Recibo.lst_ReciboLinea.Last.importe = totalRfn
                            End If
                            totalRfn -= libroDiario.v_Importe
                        End If
                    Next

                For Each fRfNc In lst_FacturaNC_Rfn

                    ' Adds each credit note's own entry, matched by comprobante_item equal to the
                    ' credit note id, so the receipt offsets the debts with the credit notes.
                    cobranzas.AgregarCuotaARecibo(cobranzas.lst_LibroDiario.Find(Function(x) CInt(x.comprobante_item) = fRfNc.id))

                Next

                cobranzas.Recibo.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
                cobranzas.Recibo.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                cobranzas.Recibo.cliente_id = Factura.Cliente.id
                cobranzas.Recibo.fechahora = FechaHora
                cobranzas.Recibo.tipo = "X"
                cobranzas.Recibo.tipo_recibo = "COBRANZA"
                cobranzas.Recibo.conciliado = Factura.conciliado
                cobranzas.Recibo.observaciones = "Conciliación de Refinanciacion por NC"
                cobranzas.Recibo.pto_vta_id = Factura.pto_vta_id
                ' Uses the same 4-plus-8 numbering as the credit notes, with the invoice's point
                ' of sale.
                cobranzas.Recibo.nro_recibo = FuncUtiles.CerosAIzq(Factura.Pto_vta.nro, 4) & "-" & FuncUtiles.CerosAIzq(cobranzas.Recibo.ReturnLastNro, 8)

                cobranzas.PersistirCobranza(True)

                ' Replaces the invoice's lines for each refinanced invoice with a single line
                ' priced at their sum and described by the service and voucher number; First
                ' throws if no line has a matching comprobante_item.
                For Each cRfn In lst_FacturaRfn

                    Dim fl As New modEntities.factura_linea


                    fl.descripcion = Factura.lst_FacturaLinea.Where(Function(x) x.comprobante_item = cRfn.id).First.Servicio.descripcion & ". Comprobante " & cRfn.nro_factura
                    fl.servicio_id = Factura.lst_FacturaLinea.Where(Function(x) x.comprobante_item = cRfn.id).First.servicio_id
                    fl.cantidad = 1
                    fl.precio = Factura.lst_FacturaLinea.Where(Function(x) x.comprobante_item = cRfn.id).ToList.Sum(Function(x) x.precio)
                    Factura.lst_FacturaLinea.RemoveAll(Function(x) x.comprobante_item = cRfn.id)
                    Factura.lst_FacturaLinea.Add(fl)

                Next

            End If
            ' The credit notes that take back advances of the other conciliation, saved as the
            ' refinancing ones above.
            For Each nc In NotasCreditoDeAnticiposAGrabar()
                Dim facVtaNC As New ClsFacturaVta
                facVtaNC.Factura = nc
                facVtaNC.PersistirNotaCredito(0)
            Next
            ' Saves the invoice itself, after its refinancing lines have been collapsed.
            FacturaConMovimiento(haceOrdenEntrega)

            For Each cs As cliente_sucursal In Factura.Cliente.lst_Cliente_sucursal
                ' Only branches not yet stored (id 0) are inserted, linked to the client and given
                ' the client's locality.
                If cs.id = 0 Then
                    cs.cliente_id = Factura.Cliente.id
                    cs.localidad_id = Factura.Cliente.localidad_id
                    cs.Insert(Me.getConn, Me.gettrn)
                End If
            Next

            If Factura.Cliente.lst_Cliente_sucursal.Count > 0 Then
                ' The first branch's id is recorded on the invoice as an additional value.
                Factura.setAdicional("cliente_sucursal_id", Factura.Cliente.lst_Cliente_sucursal.First.id)
            End If

            lst_Moneda = New List(Of moneda)

            ' Currency 1 is always included, and each payment's currency is added. The grouping
            ' below keeps one per id, so VentaContable runs once per distinct currency; for
            ' example, payments in 1, 2 and 2 give runs for 1 and 2.
            lst_Moneda.Add(New moneda(1))
            lst_Moneda.AddRange(Factura.lst_Pago.Select(Function(p) p.Forma_pago.Moneda).ToList)

            For Each oMoneda As moneda In (From mo In lst_Moneda Group By mo.id Into Group Select Group.First).ToList
                ClsVentaContable.VentaContable(Factura, oMoneda, ClsVariablesSesion.Instancia, Nothing)
            Next

            If haceOrdenEntrega Then
                GenerarOrdenEntrega()
            End If

        Catch ex As Exception
            ' The caller gets a plain Exception carrying only the original message, without the
            ' original type or stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a delivery order for the current invoice: a header numbered with the branch number
    ''' padded to 4 and the last order number padded to 8. It then adds one line per invoice line
    ''' that carries a product or stock product, each inserted on the instance's connection and
    ''' transaction.
    ''' </summary>
    Public Sub GenerarOrdenEntrega()

        Dim orden As New modEntities.orden_entrega
        Dim fac As modEntities.factura = Me.Factura

        orden.EstadoFila = "N"
        orden.entidad_id = fac.entidad_id
        orden.Entidad = fac.Entidad
        orden.nro_factura = fac.nro_factura
        orden.usuario_id = fac.usuario_id
        orden.Usuario = fac.Usuario
        orden.nro_orden = FuncUtiles.CerosAIzq(ClsVariablesSesion.Instancia.Sucursal.nro, 4) & "-" & FuncUtiles.CerosAIzq(modEntities.orden_entrega.ReturnLastNro, 8)
        orden.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        orden.fechahora = FechaHora
        orden.fecha_entrega = FechaHora
        orden.tipo = "ENTREGA"
        orden.estado = "NUEVA"
        ' The header is inserted first because each line takes orden.id as its orden_entrega_id.
        orden.Insert(Me.getConn, Me.gettrn)

        ' Or evaluates both ids; lines with neither a product nor a stock product get no order
        ' line.
        For Each Linea In Me.Factura.lst_FacturaLinea.FindAll(Function(x) x.producto_stk_id > 0 Or x.producto_id > 0)

            Dim oLinea As New modEntities.orden_entrega_linea

            oLinea.cantidad = Linea.cantidad
            oLinea.cod_bar = Linea.cod_bar
            If Linea.Producto.id = 0 Then Linea.Producto = Nothing
            oLinea.descripcion = Linea.Producto.descripcion
            oLinea.producto_id = Linea.producto_id
            oLinea.Producto = Linea.Producto
            ' Overwrites the bar code taken from the invoice line with the product's own.
            oLinea.cod_bar = Linea.Producto.cod_bar
            oLinea.deposito_id = 0
            ' Lines with a stock product use the branch's DEPOSITO RESERVADOS parameter as their
            ' deposit; other lines keep deposit 0.
            If Linea.producto_stk_id > 0 Then
                oLinea.deposito_id = modEntities.parametro.GetValor("DEPOSITO RESERVADOS", "51", "Identificador del depósito donde se colocan los productos de stock reservados por una orden de entrega", ClsVariablesSesion.Instancia.Sucursal.id)
            End If
            oLinea.factura_linea_id = Linea.id
            oLinea.Factura_linea = Linea
            oLinea.EstadoFila = "N"
            oLinea.tipo_entrega = "RETIRA DE DEPOSITO"
            oLinea.fecha_entrega = FechaHora
            oLinea.orden_entrega_id = orden.id
            oLinea.Insert(Me.getConn, Me.gettrn)

            oLinea = Nothing

        Next

        fac = Nothing

    End Sub

End Class
