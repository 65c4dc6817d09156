' Saves a sales invoice with its process record, communication line, stock movements and payments,
' and annuls the delivery-order lines the invoice covers. It also creates follow-up tasks for
' invoices and pre-invoices, and filters invoices for printing. FacturaConMovimiento is the
' central save: it records a proceso, inserts the invoice, re-inserts clones of its lines, moves
' sold stock and ends with PersistirPagos. The inserts, updates and deletes here pass getConn and
' gettrn, so they belong to one open transaction, and a thrown exception stops the save midway.
' Communication lines pass through the shared ClsCom object, and both task methods read its
' current Comunicacion_linea id, so they must run after that line is persisted.
Imports modEntities
Imports MySql.Data.MySqlClient
Imports modFunciones
Partial Public Class ClsFacturaVta

    ''' <summary>
    ''' Annuls each live delivery-order line linked to a non-deleted invoice line, first splitting
    ''' off any quantity the invoice does not cover, then closes the orders left with nothing to
    ''' deliver. Example: an order line for 5 units on an invoice line for 3 gives a new 2-unit line
    ''' that takes over the pickup records, while the original drops to 3 and is annulled.
    ''' </summary>
    Sub AnularOrdenesEntregaLineas()
        ' Read once so every line and order annulled in this call carries the same timestamp.
        Dim fecha_anulacion = FechaHora
        Dim lst_OEA As New List(Of orden_entrega)

        ' Lines marked "D" are being removed from the invoice and annul nothing.
        For Each flin In Factura.lst_FacturaLinea.FindAll(Function(x) x.EstadoFila <> "D")
            ' ToList fixes the set of lines walked, while lines are inserted and updated inside
            ' the loop.
            For Each oel In flin.lst_OrdenEntregaLinea.Where(Function(x) Not x.Orden_entrega.vEstaAnulada AndAlso Not x.vEstaAnulada).ToList

                ' The split applies to non-stock products and to generic-product lines billed
                ' without a specific stock unit; a line for a specific stock unit is annulled
                ' whole.
                If (Not oel.Producto.es_producto_stk OrElse ((oel.producto_id > 0) AndAlso (flin.producto_stk_id = 0))) Then
                    Dim ol_remanente As orden_entrega_linea = oel.Clone()
                    ' Zero or negative means the invoice covers the whole line, so no remnant row
                    ' is written.
                    ol_remanente.cantidad = oel.cantidad - flin.cantidad
                    If ol_remanente.cantidad > 0 Then
                        ol_remanente.Insert(getConn, gettrn)
                        ' Pickup records point at the original line id; each is re-created against
                        ' the remnant and the old row deleted, so they follow the part of the
                        ' order that stays active.
                        Dim LstOerl As List(Of orden_entrega_retiro_linea) _
                                             = orden_entrega_retiro_linea.FillListByOrden_entrega_linea(oel.id, getConn)
                        For Each oerl In LstOerl
                            Dim oerl_remanente As orden_entrega_retiro_linea = oerl.Clone
                            oerl.Delete(getConn, gettrn)
                            oerl_remanente.orden_entrega_linea_id = ol_remanente.id
                            oerl_remanente.Insert(getConn, gettrn)
                        Next
                    End If
                    ' The annulled line keeps exactly the invoiced quantity; together with the
                    ' remnant this adds back up to the original quantity.
                    oel.cantidad = flin.cantidad
                End If

                oel.anulada = fecha_anulacion
                oel.Update(getConn, gettrn)

                ' Orders are compared by reference, so an order with several matching lines is
                ' listed once.
                If Not lst_OEA.Exists(Function(x) x Is oel.Orden_entrega) Then
                    lst_OEA.Add(oel.Orden_entrega)
                End If

            Next

        Next

        For Each oe In lst_OEA
            ' The cached line list is dropped right before it is read, so the checks below work
            ' from the order's lines after the updates and remnant inserts above.
            oe.lstOrdenEntregaLinea = Nothing
            ' An order with no live line left is annulled and closed; otherwise it is only closed
            ' when none of its lines has quantity pending delivery.
            If Not oe.lstOrdenEntregaLinea.Exists(Function(x) Not x.vEstaAnulada) Then
                oe.anulada = fecha_anulacion
                oe.cerrada = True
                oe.estado = "CERRADA"
                oe.Update(getConn, gettrn)
            Else
                If Not oe.lstOrdenEntregaLinea.Exists(Function(x) x.v_CantidadPendienteEntrega > 0) Then
                    oe.cerrada = True
                    oe.estado = "CERRADA"
                    oe.Update(getConn, gettrn)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the process name depends on conciliado; the caller fills in time, branch, user and the
    ''' rest before inserting. No return type is declared, so the result comes back as Object.
    ''' </summary>
    Function ObtenerProcesoFactura(ByVal conciliado As Boolean)

        Dim prc As proceso
        If conciliado Then
            prc = New proceso("FACTURACION VENTA", "", Nothing, "")
        Else
            prc = New proceso("FACTURACION VENTA PRUEBA", "", Nothing, "")
        End If
        Return prc
    End Function


    ''' <summary>
    ''' Steps run in this order: drop stale pre-invoice movements, snapshot the lines, insert the
    ''' process, settle the number, save the communication line and invoice, insert lines with their
    ''' stock effects, persist payments. haceOrdenEntrega also moves each sold stock unit into the
    ''' reserved-goods deposit.
    ''' </summary>
    Private Sub FacturaConMovimiento(Optional haceOrdenEntrega As Boolean = False)

        Dim fac As factura = Factura
        Dim lst_flineas As List(Of factura_linea)
        'Para ver si la factura proviene de una prefactura
        If fac.prefactura_id > 0 Then
            ' Pre-invoice movements whose line no longer maps to any line of this invoice (by
            ' reference) are deleted, so only lines still invoiced keep them.
            For Each mov In fac.Prefactura.lstMovimiento
                If Not fac.lst_FacturaLinea.Exists(Function(x) x Is mov.Prefactura_linea.Factura_Linea) Then
                    mov.Delete(getConn, gettrn)
                End If
            Next
        End If

        lst_flineas = New List(Of factura_linea)
        'Obtengo las facturas relacionadas
        For Each flinea In fac.lst_FacturaLinea
            Dim flineaClon As factura_linea


            ' These three values are set on the clone explicitly; the insert loop below reads
            ' Producto_stk and v_LibroDiario from these clones.
            flineaClon = flinea.Clone
            flineaClon.v_LibroDiario = flinea.v_LibroDiario
            flineaClon.Producto_stk = flinea.Producto_stk
            flineaClon.vNPPrefacturaLinea = flinea.vNPPrefacturaLinea

            lst_flineas.Add(flineaClon)
        Next

        ' The list is refilled only with lines actually inserted; before either exception below it
        ' is set back to the snapshot so the invoice still shows all its lines.
        fac.lst_FacturaLinea.Clear()

        'Registro el proceso
        Dim prc As proceso = ObtenerProcesoFactura(Factura.conciliado)
        prc.fechahora = FechaHora
        prc.fecha_operacion = fac.fecha
        prc.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        prc.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        prc.observacion = fac.observacion
        ' For example, type "A" and number "0003-00000120" give "Fc A 0003-00000120".
        prc.comprobante = "Fc " & fac.tipo & " " & fac.nro_factura
        prc.Insert(getConn, gettrn)
        fac.proceso_id = prc.id


        ' When the number is already taken, the first four characters are kept and the rest is
        ' replaced by the ReturnLastNro value left-padded with zeros to eight digits, e.g. 121
        ' gives "0003-00000121".
        If Factura.get_nroRepetido(0) Then
            Factura.nro_factura = Factura.nro_factura.Substring(0, 4) & "-" & _
                CerosAIzq(Factura.ReturnLastNro(ClsVariablesSesion.Instancia.Sucursal.id, Factura.tipo, Factura.conciliado, Factura.pto_vta_id), 8, "0", True)
        End If
        ' Stored after the number is settled, so it carries the final number.
        fac.setAdicional("nro_factura_remito", fac.nro_factura)
        ' The communication line (an order's, else a new one) goes in with the invoice; one already
        ' stored (the pre-invoice's) stays as it is. A retry after a rolled-back save writes again the
        ' line that save wrote.
        Dim linea = If(_comunicacion_linea_grabada, fac.Comunicacion_linea)
        If linea.id = 0 OrElse linea Is _comunicacion_linea_grabada Then
            _comunicacion_linea_grabada = linea
            ' With id 0 the persist call writes the line as a new row, and the id it gets is then
            ' copied onto the invoice.
            linea.id = 0
            ClsCom.Comunicacion_linea = linea
            ClsCom.PersistirComunicacion(0)
            fac.Comunicacion_linea = linea
            fac.comunicacion_linea_id = linea.id
        End If
        fac.Insert(getConn, gettrn)

        ' Links the pre-invoice to the invoice it became, now that the invoice has an id.
        If fac.prefactura_id > 0 Then
            fac.Prefactura.factura_id = fac.id
            fac.Prefactura.Update(getConn, gettrn)
        End If

        'Hago un insert de la factura
        For Each flin In lst_flineas
            ' The stored row is a clone of the snapshot; the snapshot itself is what gets restored
            ' into the invoice if an exception is thrown.
            Dim factura_linea = flin.Clone

            factura_linea.factura_id = fac.id
            ' Every line is saved with currency id 1 whatever it held before.
            factura_linea.moneda_id = 1
            factura_linea.Insert(getConn, gettrn)

            factura_linea.v_LibroDiario = flin.v_LibroDiario

            ' One branch per line: a stock unit, else an order, else a promotion line, which
            ' writes nothing extra here.
            If flin.producto_stk_id > 0 Then
                lst_Producto_stk.Clear()
                ' Stock is checked in the unit's last deposit; a miss aborts the whole save.
                If Not flin.Producto_stk.get_isStock(flin.Producto_stk.vUltimoDeposito) Then
                    fac.lst_FacturaLinea = lst_flineas
                    Throw New Exception("No se encuentra stock del producto " & flin.Producto_stk.vCodDesc & " ID: " & flin.producto_stk_id & ", es posible tambien que se haya movido del deposito el producto seleccionado.")
                End If

                ' The unit is flagged sold, and a VENTA egress movement from its current deposit
                ' is tied to the invoice.
                flin.Producto_stk.vendido = True
                flin.Producto_stk.Update(getConn, gettrn)
                Dim mov As New movimiento
                With mov
                    .fechahora = FechaHora
                    .movimiento_estado_id = movimiento_estado.getIdEstado("VENTA", "EGRESO")
                    .producto_stk_id = flin.producto_stk_id
                    .deposito_id = flin.Producto_stk.v_deposito_id
                    .usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                    .factura_id = fac.id
                    .Insert(getConn, gettrn)
                End With

                If haceOrdenEntrega Then

                    Dim movimientoEntrada As New movimiento
                    With movimientoEntrada
                        .fechahora = FechaHora
                        .movimiento_estado_id = movimiento_estado.getIdEstado("RESERVADO", "INGRESO")
                        .producto_stk_id = flin.Producto_stk.id
                        ' The deposit id comes from the branch parameter "DEPOSITO RESERVADOS",
                        ' with "51" as the default passed to GetValor.
                        .deposito_id = parametro.GetValor("DEPOSITO RESERVADOS", "51", "Identificador del depósito donde se colocan los productos de stock reservados por una orden de entrega", ClsVariablesSesion.Instancia.Sucursal.id)
                        ' The deposit must be one of the branch's deposits (compared by
                        ' reference); otherwise the save is aborted, since later deliveries depend
                        ' on it.
                        If Not ClsEnumerados.Instancia.lst_DepositoSucursal.Exists(Function(x) x Is movimientoEntrada.Deposito) Then
                            fac.lst_FacturaLinea = lst_flineas
                            Throw New Exception("No es correcto el parámetro DEPOSITO RESERVADOS de la Sucursal." & vbCrLf & _
                                                "Debe estar correcto este parámetro para poder hacer las entregas de productos posteriores.")
                        End If
                        .usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                        .factura_id = fac.id
                        .propio = True
                        .Insert(getConn, gettrn)
                        movimientoEntrada.IncrementarSegundos(getConn, gettrn)
                    End With

                End If

            ElseIf flin.orden_id > 0 Then

                ' An order already flagged billed is not updated again, so several lines of one
                ' order cause at most one update.
                If Not flin.Orden.facturada Then
                    flin.Orden.facturada = True
                    flin.Orden.Update(getConn, gettrn)
                End If

            ElseIf flin.promocion_linea_id > 0 Then

            End If
            fac.lst_FacturaLinea.Add(factura_linea)
        Next

        ' Payments are persisted last, once the invoice has its id.
        PersistirPagos()
        fac = Nothing
    End Sub

    ''' <summary>
    ''' Closes the first task of the pre-invoice's communication line as FINALIZADA and appends the
    ''' invoice number to its text; it does nothing without a pre-invoice id, a communication line
    ''' or tasks. And evaluates both sides, so Factura.Prefactura must not be Nothing.
    ''' </summary>
    Public Sub ActualizarTareaDePrefactura()

        Dim pref As prefactura = Factura.Prefactura

        If pref.id > 0 And pref.comunicacion_linea_id > 0 Then
            If pref.Comunicacion_linea.lst_Tarea.Count <> 0 Then
                pref.Comunicacion_linea.lst_Tarea.First.estado = "FINALIZADA"
                pref.Comunicacion_linea.lst_Tarea.First.descripcion &= vbCrLf & "Se concretó la venta con la factura Nro.: " & Factura.nro_factura
                pref.Comunicacion_linea.lst_Tarea.First.Update(getConn, gettrn)
            End If
        End If
        pref = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the card payment by lot and coupon and returns the pago it belongs to; what comes
    ''' back when none matches depends on FillByCupon and Pago.
    ''' </summary>
    Public Function CuponRepetido(ByVal loteId As Integer, ByVal cupon As Integer) As pago
        Dim pgTarjeta As New pago_tarjeta
        pgTarjeta.FillByCupon(loteId, cupon, getConn)

        Return pgTarjeta.Pago
    End Function

    ''' <summary>
    ''' Creates a two-day follow-up task of category "REVERIFICAR PREFACTURA" for the invoice's
    ''' client, attached to the current ClsCom communication line, which must already be saved.
    ''' </summary>
    Sub crearTareaFactura()
        Dim UnaTarea As New tarea
        With UnaTarea
            ' Entidad is first the invoice's entity only so its phones can be read; it is then
            ' replaced by the client, who owns the task.
            .Entidad = Factura.Entidad
            .fecha_hora = FechaHora
            .fecha_hora_fin = FechaHora.AddDays(2)
            .fecha_hora_tarea = FechaHora
            .telefono_contacto = Factura.Entidad.v_telefonos

            .Entidad = Factura.Cliente
            .entidad_id = Factura.Cliente.id


            'CONCATENAR LOS CBU
            Dim cbu As String = ""
            ' Each client account CBU goes into the description on its own line; with no accounts
            ' the CBU entry stays empty.
            For Each eApi As entidad_cuenta In Factura.Cliente.lstEntidadCuenta
                cbu &= eApi.cbu & vbCrLf
            Next

            .descripcion = "Llamar al cliente " & Factura.Cliente.AyN & " para constatar datos vinculados a la factura nro " _
                            & Factura.nro_factura & _
                            vbCrLf & "Legajo: " & Factura.Cliente.legajo & _
                            vbCrLf & "Domiocilio: " & Factura.Cliente.domicilio & "  " & Factura.Cliente.v_Ciudad & _
                            vbCrLf & "DNI: " & Factura.Cliente.nro_documento & _
                            vbCrLf & "CBU: " & cbu

            .comunicacion_linea_id = ClsCom.Comunicacion_linea.id
            .usuario_id_registro = ClsVariablesSesion.Instancia.Usuario.id
            .usuario_id_responsable = ClsVariablesSesion.Instancia.Usuario.id
            .estado = "INICIADA"
            .tarea_categoria_id = tarea_categoria.getTareaCategoriaId("REVERIFICAR PREFACTURA", "")
        End With
        UnaTarea.Insert(getConn, gettrn)
    End Sub

    ''' <summary>
    ''' Runs only for a pre-invoice without a communication line: builds a VENTA/CLIENTE
    ''' communication and line in state INICIADA, saves it through ClsCom, stores the line id on the
    ''' pre-invoice, and may add a verification task.
    ''' </summary>
    Sub crearComunicionPreFactura()

        Dim esCurso As Boolean
        If Prefactura.comunicacion_linea_id = 0 Then

            ' The property is read right after being set to Nothing, so it is expected to supply a
            ' new communication here.
            ClsCom.Comunicacion = Nothing
            ClsCom.Comunicacion.comunicacion_cat_id = comunicacion_cat.getComunicacionCatId("VENTA", "CLIENTE")
            With ClsCom.Comunicacion_linea
                .Comunicacion = ClsCom.Comunicacion
                .Comunicacion.comunicacion_estado_id =
                ClsEnumerados.Instancia.lst_ComunicacionEstado.Find(Function(x) x.nombre.ToUpper = "INICIADA").id
                .Comunicacion.EstadoFila = "N"
                .Comunicacion.entidad_id = Prefactura.Entidad.id
                .Comunicacion.comunicacion_cat_id = ClsCom.Comunicacion.comunicacion_cat_id

                ' The line takes the communication's entity only when it has none of its own.
                If .entidad_id = 0 Then
                    .Entidad = .Comunicacion.Entidad
                    .entidad_id = .Comunicacion.entidad_id
                End If

                .Usuario = ClsVariablesSesion.Instancia.Usuario
                .usuario_id = ClsVariablesSesion.Instancia.Usuario.id

                .observaciones = " Alta Comprobante de Pre Venta Nro:  " & Prefactura.nro_prefactura & " a nombre de  " & Prefactura.Cliente.AyN & "." & vbCrLf _
                                 & "Vendedor: " & Prefactura.v_VendedorAyN


                .motivo_id = motivo.getMotivoId("PREFACTURA", 0, "")

                .valoracion = "Buena"

            End With
            ClsCom.PersistirComunicacion(0)

            Prefactura.comunicacion_linea_id = ClsCom.Comunicacion_linea.id
            Prefactura.Update(getConn, gettrn)

            ' Parameters come back as strings, with defaults "8" and "39"; the category one is
            ' only used when numeric.
            Dim param As String = parametro.GetValor("ID CATEGORIA MAYORISTA", "8", "Id de la categoria que corresponde a los mayoristas")
            Dim idRubroCursoPadre As String = parametro.GetValor("ID RUBRO CURSO PADRE", "39", "Id del rubro padre para los cursos", ClsEnumerados.Acceso.Interno)

            esCurso = False
            ' esCurso turns true when any line's stock product has a rubro among the children of
            ' the course parent rubro; if that parent rubro is not listed it stays false. Each
            ' line needs a Producto_stk.
            If ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = idRubroCursoPadre) IsNot Nothing Then
                For Each plin In Prefactura.lst_PrefacturaLinea
                    If ClsEnumerados.Instancia.lst_Rubro.Find(Function(x) x.id = idRubroCursoPadre).v_lst_Hijos.Select(Function(x) x.id).Contains(plin.Producto_stk.rubro_id) Then
                        esCurso = True
                    End If
                Next
            End If

            'VERIFICO SI EL CLIENTE ES DE UNA LISTA DE PRECIOS MAYORISTA DEFINDIDA EN PARAMETROS PARA DAR DE ALTA UNA TAREA
            If IsNumeric(param) Then
                ' The task is created only when the invoice's client has no category equal to the
                ' parameter and no line is a course.
                If Factura.Cliente.lst_ClienteClienteCat.Find(Function(x) x.cliente_cat_id = param) Is Nothing AndAlso Not esCurso Then
                    crearTareaPreFactura()

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same shape as the invoice task, but the description lists client, pre-invoice number,
    ''' seller, address and document.
    ''' </summary>
    Private Sub crearTareaPreFactura()

            Dim UnaTarea As New tarea
            With UnaTarea
                .Entidad = Prefactura.Entidad
                .fecha_hora = FechaHora
                .fecha_hora_fin = FechaHora.AddDays(2)
                .fecha_hora_tarea = FechaHora
                .telefono_contacto = Prefactura.Entidad.v_telefonos

                .Entidad = Prefactura.Cliente
                .entidad_id = Prefactura.Cliente.id


                'CONCATENAR LOS CBU
                Dim cbu As String = ""
                For Each eApi As entidad_cuenta In Prefactura.Cliente.lstEntidadCuenta
                    cbu &= eApi.cbu & vbCrLf
                Next

                .descripcion = "Llamar: " & Prefactura.Cliente.AyN & vbCrLf _
                               & "Prefactura: " & Prefactura.nro_prefactura & vbCrLf _
                               & "Vendedor: " & Prefactura.v_VendedorAyN & vbCrLf _
                               & "Dom.: " & Prefactura.Cliente.domicilio & "  " & Prefactura.Cliente.v_Ciudad & vbCrLf _
                               & "DNI: " & Prefactura.Cliente.nro_documento


                .comunicacion_linea_id = ClsCom.Comunicacion_linea.id
                .usuario_id_registro = ClsVariablesSesion.Instancia.Usuario.id
                .usuario_id_responsable = ClsVariablesSesion.Instancia.Usuario.id
                .estado = "INICIADA"
                .tarea_categoria_id = tarea_categoria.getTareaCategoriaId("REVERIFICAR PREFACTURA", "")
            End With
            UnaTarea.Insert(getConn, gettrn)


    End Sub

    ''' <summary>
    ''' Collects the ids of the payment methods flagged selected, in list order; every item must be
    ''' a forma_pago or the loop's cast fails.
    ''' </summary>
    Public Function ArmarListaFormaPago(bgs As BindingSource) As List(Of Integer)
        Dim listaFP As New List(Of Integer)
        For Each fp As modEntities.forma_pago In bgs.List
            If fp.v_Seleccionada Then listaFP.Add(fp.id)
        Next
        Return listaFP
    End Function

    ''' <summary>
    ''' Fills lst_Factura with invoices of one point of sale, date range and type that have at least
    ''' one payment method in listaIdsFormaPago; credit notes are then filtered further. An empty id
    ''' list leaves it empty.
    ''' </summary>
    Public Sub CargarFacturasAImprimir(Desde As Date, Hasta As Date, listaIdsFormaPago As List(Of Integer), tipoFactura As String, sucrusal_id As Integer, PtoVtaOrigenID As Integer)

        lst_Factura = Nothing
        Dim ListaIDPtoVta As New List(Of Integer)

        ListaIDPtoVta.Add(PtoVtaOrigenID)

        If ListaIDPtoVta.Count = 0 Then Exit Sub

        Dim lst_Fact As List(Of factura)

        Dim listaFacturas As List(Of factura)
        listaFacturas = factura.FillListByPtoVenta(ListaIDPtoVta, Desde, Hasta, False, tipoFactura, 0)

        ' Relations are loaded because the filters below read each invoice's payment methods and
        ' lines.
        lst_Fact = factura.CargarRelaciones(listaFacturas, Nothing, False)

        ' Example: ids {3, 7} keep an invoice paid with methods 3 and 5 and drop one paid only
        ' with 5.
        lst_Factura = lst_Fact.Where(Function(f)
                                         Return (From formaPago In f.lst_FacturaFormaPago Where listaIdsFormaPago.Contains(formaPago.forma_pago_id)).Count > 0
                                     End Function).ToList

        If tipoFactura = "NOTA DE CREDITO" Then
            lst_Factura = FiltrarFacturasAsociadasConciliadas()
        End If

    End Sub

    ''' <summary>
    ''' Keeps credit notes whose first line's CredDeb line belongs to an invoice with a point of
    ''' sale outside the fixed set {1, 2, 20, 22, 24}. Each note needs at least one line and that
    ''' link, or First or the member access throws. No return type is declared, so the result is
    ''' Object.
    ''' </summary>
    Private Function FiltrarFacturasAsociadasConciliadas()
        Return lst_Factura.Where(Function(NC) _
                                             Not {1, 2, 20, 22, 24}.Contains(NC.lst_FacturaLinea.First.CredDeb.Factura_linea.Factura.pto_vta_id)
                                ).ToList
    End Function

End Class
