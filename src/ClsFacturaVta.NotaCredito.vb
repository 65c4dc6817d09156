' Records a sales credit note against the current invoice: it creates the note's process and
' header, copies each original line as a credit-note line, links each one to its original line
' through a cred_deb row, moves returned stock items back into stock, and then persists payments,
' taxes and accounting. PersistirNotaCredito drives the flow and picks between a per-line loop and
' GrabarLineasNCEnLote, which collects rows in memory and inserts them in multi-row statements.
' The Armar* functions build parameterized SQL fragments for those batches, with a per-row suffix
' so parameter names stay distinct within one command. All writes use the connection and
' transaction from getConn and gettrn. Both paths stamp egress and ingress movements with one
' shared time and push an ingress one second later when an egress was written for the same item.
Imports modEntities
Imports modFunciones
Imports modVentas

Partial Public Class ClsFacturaVta

    ''' <summary>
    ''' Batch form of the per-line loop in PersistirNotaCredito. It reads the current Factura's
    ''' lines and fills index-aligned lists of credit-note lines, cred_deb rows, movements and
    ''' producto_stk objects, then writes each list with InsertarMultiFila or EjecutarEnLote,
    ''' passing 100 as the batch argument. Every producto_stk_id on the lines must be a key of
    ''' dicPS, or the dictionary lookup throws. Returns the new lines and also appends them to
    ''' FacturaNC.lst_FacturaLinea.
    ''' </summary>
    Private Function GrabarLineasNCEnLote(FacturaNC As factura, DepositoID As Integer, dicPS As Dictionary(Of Integer, producto_stk),
                                          enStock As HashSet(Of Integer), fhMovimientos As Date) As List(Of factura_linea)
        Dim SesionUsuarioID As Integer = ClsVariablesSesion.Instancia.Usuario.id
        Dim lstFacturaLineaNC As New List(Of factura_linea)
        Dim lstCredDeb As New List(Of cred_deb)

        Dim lstMovimientos_Ps_EnStk As New List(Of movimiento) 'Movimiento de Egreso del stock
        Dim lstMovimientos_Ps As New List(Of movimiento) 'Movimiento de Ingreso a Stock

        'Para capturar el ID de cada Ps...
        Dim lstMovimientos_EnStk_IsPs As New List(Of Boolean)
        ' lstMovimientos_Ps, lstMovimientos_EnStk_IsPs and lstProductoStk each get exactly one
        ' entry per product line, so index i refers to the same line in all three. The id-matching
        ' loop after the inserts depends on this.
        Dim lstProductoStk As New List(Of producto_stk)

        Dim motivoMovimientoId_IngresoNC As Integer = 0 'Rather than calling movimiento_estado.getIdEstado() for every line.
        Dim motivoMovimientoId_EgresoNC As Integer = 0
        ' Iterates the source invoice (Factura), not FacturaNC, whose line list is filled only at
        ' the end.
        For Each fl In Factura.lst_FacturaLinea
            ' Returning a line of a credit note a second time is refused, and the exception is
            ' raised before this method writes any row.
            If Factura.tipo_factura = "NOTA DE CREDITO" AndAlso fl.vFueDevuelta Then
                Throw New Exception("Ya se ha devuelto un producto de esta Nota de Crédito")
            End If
            Dim credDeb = New cred_deb
            Dim lineaNC = fl.Clone
            lineaNC.factura_id = FacturaNC.id
            lineaNC.moneda_id = 1
            lineaNC.deposito_id = DepositoID

            If lineaNC.producto_stk_id > 0 Then
                ' Replaces the cloned product with the preloaded instance, so the later vendido
                ' update and sign flip act on the dicPS object.
                lineaNC.Producto_stk = dicPS(lineaNC.producto_stk_id)
            End If

            ' Points at the original line; cred_deb_linea_id is set only once the batch insert
            ' returns the new line ids.
            credDeb.factura_linea_id = fl.id

            If lineaNC.producto_stk_id > 0 Then
                ' With the setting on, a modal dialog opens for each product line inside this
                ' loop, before any database write. Cancelling stores an empty reason, which
                ' ArmarValoresCredDeb writes as NULL.
                If cfg_Configuracion.Param_INDICAR_MOTIVO_DEVOLUCION_NOTA_DE_CREDITO Then
                    'Solicitar motivo de la devolucion de la NC:
                    Dim frmMotivo As New FrmMotivoNC(fl.descripcion)
                    If frmMotivo.ShowDialog = DialogResult.OK Then
                        credDeb.observaciones = CType(frmMotivo.Tag, String)
                    Else
                        credDeb.observaciones = ""
                    End If
                Else
                    credDeb.observaciones = ""
                End If
            ElseIf fl.Servicio.tipo = "REFINANCIACION" Then
                credDeb.observaciones = fl.Servicio.descripcion
            Else
                credDeb.observaciones = ""
            End If

            If lineaNC.producto_stk_id > 0 Then
                'caracteristica_id=ps.caracteristica_id(or nothing) por ahora con el precio no me alcanza... me tengo que apoyar en las otras cracteristicas... todavia no esta bien modelado....
                If motivoMovimientoId_IngresoNC = 0 Then
                    motivoMovimientoId_IngresoNC = movimiento_estado.getIdEstado("NC-INGRESO", "INGRESO")
                End If

                Dim mIn As New movimiento
                mIn.fechahora = fhMovimientos
                mIn.movimiento_estado_id = motivoMovimientoId_IngresoNC
                mIn.producto_stk_id = lineaNC.Producto_stk.id
                ' The ingress deposit is DepositoID if given, then the line's v_deposito_id, then
                ' the deposit of the product's last movement. For example, DepositoID 0 with
                ' v_deposito_id 4 gives deposit 4.
                If DepositoID > 0 Then
                    mIn.deposito_id = DepositoID
                ElseIf lineaNC.v_deposito_id > 0 Then
                    mIn.deposito_id = lineaNC.v_deposito_id
                Else
                    mIn.deposito_id = lineaNC.Producto_stk.vUltimoMovimiento.deposito_id
                End If
                mIn.usuario_id = SesionUsuarioID
                mIn.factura_id = FacturaNC.id

                ' When the id is in the enStock set filled by PrecargarArticulosNC, an egress from
                ' the deposit of its last movement is queued before the item is re-entered.
                Dim estaEnStock As Boolean = enStock.Contains(lineaNC.producto_stk_id)

                If estaEnStock Then
                    If motivoMovimientoId_EgresoNC = 0 Then
                        motivoMovimientoId_EgresoNC = movimiento_estado.getIdEstado("EGRESO", "EGRESO")
                    End If
                    Dim m2 As New movimiento
                    m2.fechahora = fhMovimientos
                    m2.movimiento_estado_id = motivoMovimientoId_EgresoNC
                    m2.producto_stk_id = lineaNC.Producto_stk.id
                    m2.deposito_id = lineaNC.Producto_stk.vUltimoMovimiento.deposito_id
                    m2.usuario_id = SesionUsuarioID
                    m2.factura_id = FacturaNC.id
                    lstMovimientos_Ps_EnStk.Add(m2)
                End If
                ' Added for every product line, whether or not an egress was queued, which keeps
                ' the three lists aligned.
                lstMovimientos_Ps.Add(mIn)
                lstMovimientos_EnStk_IsPs.Add(estaEnStock)
                lstProductoStk.Add(lineaNC.Producto_stk)
            ElseIf lineaNC.servicio_id > 0 AndAlso lineaNC.servicio_id = parametro.GetValor("SERVICIO SENA", False) Then
                Dim lstLd = credDeb.Factura_linea.Factura.Proceso.lst_libro_diario.Where(Function(ld) ld.capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("POST APORTE MERCANTIL POR CUENTA DE TERCERO")) OrElse ld.capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("APORTE MERCANTIL POR CUENTA DE TERCERO")))
                If lstLd.Count > 0 Then
                    lineaNC.v_LibroDiario = lstLd.First
                End If
            End If

            lstFacturaLineaNC.Add(lineaNC)
            lstCredDeb.Add(credDeb)
        Next
        ' All batch writes share this connection and transaction with the process and header rows
        ' inserted by the caller.
        Dim conn = getConn()
        Dim trn = gettrn()
        'Insert facutra_Lineas en lote
        Dim lstFLids = dbTABLAS.InsertarMultiFila(Of factura_linea)(lstFacturaLineaNC, "factura_linea", dbTABLAS.EncabezadoInsert("factura_linea"),
                                                                    Function(x As factura_linea, suf As String, cmd1 As MySql.Data.MySqlClient.MySqlCommand) dbTABLAS.ArmarValoresInsert(x, "factura_linea", suf, cmd1), conn, trn, "factura_id=" & FacturaNC.id, 100)
        ' Ids are assigned by position, so the ids InsertarMultiFila returns must come in the
        ' order the lines were passed. Each cred_deb then receives its new line's id.
        For i = 0 To lstFacturaLineaNC.Count - 1
            lstFacturaLineaNC(i).id = lstFLids(i)
            lstCredDeb(i).cred_deb_linea_id = lstFacturaLineaNC(i).id
        Next
        'Insert cred_deb en lote
        dbTABLAS.InsertarMultiFila(Of cred_deb)(lstCredDeb, "cred_deb", EncabezadoInsertCredDeb, AddressOf ArmarValoresCredDeb, conn, trn, Nothing, 100)
        'Insert movimiento_out en lote
        dbTABLAS.InsertarMultiFila(Of movimiento)(lstMovimientos_Ps_EnStk, "movimiento", EncabezadoInsertMovimiento, AddressOf ArmarValoresMovimiento, conn, trn, Nothing, 100)
        'Insert movimiento_in en lote
        Dim lstMovimientosIds = dbTABLAS.InsertarMultiFila(Of movimiento)(lstMovimientos_Ps, "movimiento", EncabezadoInsertMovimiento, AddressOf ArmarValoresMovimiento, conn, trn, "factura_id=" & FacturaNC.id & " AND movimiento_estado_id=" & motivoMovimientoId_IngresoNC, 100)
        ' Gathers the ids of ingress movements whose item also received an egress, using the
        ' aligned flag list.
        Dim lstMovimientoIds_IngresoNCEnStk As New List(Of Long)
        For i = 0 To lstMovimientos_Ps.Count - 1
            lstMovimientos_Ps(i).id = lstMovimientosIds(i)
            If lstMovimientos_EnStk_IsPs(i) Then lstMovimientoIds_IngresoNCEnStk.Add(lstMovimientosIds(i))
        Next
        ' Those ingresses share fhMovimientos with their egress, so their time moves one second
        ' later to sort after it. Ids go in chunks of 500 per UPDATE: 1200 ids give chunks
        ' starting at 0, 500 and 1000, holding 500, 500 and 200 ids.
        For i = 0 To lstMovimientoIds_IngresoNCEnStk.Count - 1 Step 500
            Using c1 = New MySql.Data.MySqlClient.MySqlCommand
                c1.Connection = conn
                c1.Transaction = trn
                c1.CommandText = "UPDATE movimiento SET fechahora=DATE_ADD(fechahora,INTERVAL 1 second) WHERE id IN (" & String.Join(",", lstMovimientoIds_IngresoNCEnStk.GetRange(i, Math.Min(500, lstMovimientoIds_IngresoNCEnStk.Count - i))) & ")"
                c1.ExecuteNonQuery()
            End Using
        Next

        ' Returned items are marked not sold before the batch update writes them.
        For Each ps In lstProductoStk
            ps.vendido = False
        Next
        'Actualizar Ps en lote
        dbTABLAS.EjecutarEnLote(Of producto_stk)(lstProductoStk, AddressOf ArmarUpdateProductoStk, False, conn, trn, 100)
        ' Price and cost are negated only in memory, after the update. The database keeps the
        ' positive values while the objects carry negative amounts.
        For Each ps In lstProductoStk
            ps.precio *= -1
            ps.costo *= -1
        Next

        FacturaNC.lst_FacturaLinea.AddRange(lstFacturaLineaNC)
        Return lstFacturaLineaNC
    End Function

    ''' <summary>
    ''' Row builder for the cred_deb batch. It adds four parameters with the row suffix and returns
    ''' their placeholders in the order observaciones, cred_deb_linea_id, factura_linea_id,
    ''' caracteristica_id, which must match the columns in EncabezadoInsertCredDeb. An empty reason,
    ''' or a caracteristica_id equal to Nothing, is stored as NULL.
    ''' </summary>
    Private Shared Function ArmarValoresCredDeb(nc As cred_deb, suf As String, cmd As MySql.Data.MySqlClient.MySqlCommand) As String
        With cmd.Parameters
            .Add("?observaciones" & suf, MySql.Data.MySqlClient.MySqlDbType.VarChar, 200).Value = If(nc.observaciones <> "", CType(nc.observaciones, Object), DBNull.Value)
            .Add("?cred_deb_linea_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = nc.cred_deb_linea_id
            .Add("?factura_linea_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = nc.factura_linea_id
            .Add("?caracteristica_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = If(nc.caracteristica_id = Nothing, CType(DBNull.Value, Object), nc.caracteristica_id)
            Return "(?observaciones" & suf & ",?cred_deb_linea_id" & suf & ",?factura_linea_id" & suf & ",?caracteristica_id" & suf & ")"
        End With
    End Function

    ''' <summary>
    ''' Lists the same misColumnas columns that ArmarInsertMovimiento uses for its placeholders, so
    ''' the header and the value tuples line up.
    ''' </summary>
    Private Shared Function EncabezadoInsertMovimiento() As String
        Return "INSERT INTO movimiento (" & String.Join(",", dbTABLAS.misColumnas("movimiento", False, Nothing, False)) & ") VALUES "
    End Function

    ''' <summary>
    ''' Reuses the full INSERT from ArmarInsertMovimiento and keeps only the value tuple. The cut
    ''' starts at the index of ") VALUES (" plus the length of ") VALUES ", which lands on the
    ''' opening parenthesis: "INSERT INTO movimiento (a,b) VALUES (?a_1,?b_1)" yields "(?a_1,?b_1)".
    ''' </summary>
    Private Shared Function ArmarValoresMovimiento(m As movimiento, suf As String, cmd As MySql.Data.MySqlClient.MySqlCommand) As String
        Dim cmdText As String = ArmarInsertMovimiento(m, suf, cmd)
        Return cmdText.Substring(cmdText.IndexOf(") VALUES (") + ") VALUES ".Length)
    End Function

    ''' <summary>
    ''' Parameters are added only for columns that lstColumnas reports for the table, while the
    ''' placeholders come from misColumnas as "?" plus the column name plus the suffix. Every column
    ''' misColumnas returns therefore needs a parameter of the same name below.
    ''' </summary>
    Private Shared Function ArmarInsertMovimiento(m As movimiento, suf As String, cmd As MySql.Data.MySqlClient.MySqlCommand) As String
        Dim listaColumnas = dbTABLAS.misColumnas("movimiento", False, Nothing, False)
        Dim columnasTabla = dbTABLAS.lstColumnas("movimiento")
        Dim AddParam = Function(col As String) columnasTabla.Contains(col)
        Dim tipoId As MySql.Data.MySqlClient.MySqlDbType = MySql.Data.MySqlClient.MySqlDbType.UInt32

        With cmd.Parameters
            If AddParam("fechahora") Then .Add("?fechahora" & suf, MySql.Data.MySqlClient.MySqlDbType.DateTime).Value = m.fechahora
            If AddParam("estado") Then .Add("?estado" & suf, MySql.Data.MySqlClient.MySqlDbType.[Enum], 0).Value = If(m.estado <> "", CType(m.estado, Object), DBNull.Value)
            If AddParam("producto_stk_id") Then .Add("?producto_stk_id" & suf, tipoId, 10).Value = m.producto_stk_id
            If AddParam("deposito_id") Then .Add("?deposito_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt24, 5).Value = m.deposito_id
            If AddParam("usuario_id") Then .Add("?usuario_id" & suf, tipoId, 10).Value = m.usuario_id
            ' Foreign keys equal to Nothing, the default of their type, are stored as NULL instead
            ' of that value.
            If AddParam("factura_id") Then .Add("?factura_id" & suf, tipoId, 10).Value = If(m.factura_id = Nothing, CType(DBNull.Value, Object), m.factura_id)
            If AddParam("orden_linea_id") Then .Add("?orden_linea_id" & suf, tipoId, 10).Value = If(m.orden_linea_id = Nothing, CType(DBNull.Value, Object), m.orden_linea_id)
            If AddParam("remito_id") Then .Add("?remito_id" & suf, tipoId, 10).Value = If(m.remito_id = Nothing, CType(DBNull.Value, Object), m.remito_id)
            If AddParam("prefactura_id") Then .Add("?prefactura_id" & suf, tipoId, 10).Value = If(m.prefactura_id = Nothing, CType(DBNull.Value, Object), m.prefactura_id)
            If AddParam("movimiento_estado_id") Then .Add("?movimiento_estado_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt24, 6).Value = m.movimiento_estado_id
            If AddParam("propio") Then .Add("?propio" & suf, MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = m.propio
        End With

        Return "INSERT INTO movimiento (" & String.Join(",", listaColumnas) & ") VALUES (" & String.Join(",", listaColumnas.Select(Function(col) "?" & col & suf)) & ")"
    End Function

    ''' <summary>
    ''' Per-row UPDATE for EjecutarEnLote. It writes every listed column, not only vendido, so any
    ''' in-memory change to these fields is persisted as well. The suffix keeps parameter names
    ''' distinct when several statements share one command.
    ''' </summary>
    Private Shared Function ArmarUpdateProductoStk(ps As producto_stk, suf As String, cmd As MySql.Data.MySqlClient.MySqlCommand) As String
        With cmd.Parameters
            .Add("?id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = ps.id
            .Add("?costo" & suf, MySql.Data.MySqlClient.MySqlDbType.Decimal, 7).Value = ps.costo
            .Add("?precio" & suf, MySql.Data.MySqlClient.MySqlDbType.Decimal, 7).Value = ps.precio
            .Add("?utilidad" & suf, MySql.Data.MySqlClient.MySqlDbType.Decimal, 4).Value = ps.utilidad
            .Add("?vendido" & suf, MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = ps.vendido
            .Add("?propio" & suf, MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = ps.propio
            .Add("?conciliado" & suf, MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = ps.conciliado
            .Add("?suntuario" & suf, MySql.Data.MySqlClient.MySqlDbType.Bit, 1).Value = ps.suntuario
            .Add("?iva" & suf, MySql.Data.MySqlClient.MySqlDbType.Decimal, 7).Value = ps.iva
            .Add("?producto_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = ps.producto_id
            .Add("?factura_linea_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = If(ps.factura_linea_id = Nothing, CType(DBNull.Value, Object), ps.factura_linea_id)
            .Add("?proveedor_id" & suf, MySql.Data.MySqlClient.MySqlDbType.UInt32, 10).Value = If(ps.proveedor_id = Nothing, CType(DBNull.Value, Object), ps.proveedor_id)

            Return "UPDATE producto_stk SET costo=?costo" & suf & ",precio=?precio" & suf & ",utilidad=?utilidad" & suf & ",vendido=?vendido" & suf &
            ",propio=?propio" & suf & ",conciliado=?conciliado" & suf & ",suntuario=?suntuario" & suf & ",iva=?iva" & suf &
            ",producto_id=?producto_id" & suf & ",factura_linea_id=?factura_linea_id" & suf & ",proveedor_id=?proveedor_id" & suf &
            " WHERE id=?id" & suf
        End With
    End Function

    ''' <summary>
    ''' Writes the credit note for the current Factura in this order: preload, process, header,
    ''' lines (in batch or one by one), payments, taxes and accounting. Afterwards Factura refers to
    ''' the new credit note.
    ''' </summary>
    Public Sub PersistirNotaCredito(Optional DepositoID As Integer = 0)
        ' PrecargarArticulosNC fills both variables by reference: dicPS maps producto_stk ids to
        ' objects, and enStock holds the ids used for the stock test.
        Dim dicPS As Dictionary(Of Integer, producto_stk) = Nothing, enStock As HashSet(Of Integer) = Nothing
        PrecargarArticulosNC(dicPS, enStock)
        ' Records ids already handled in the per-line loop, so only the first line for a given
        ' producto_stk uses the preloaded object.
        Dim psProcesados As New HashSet(Of Integer)

        'proceso de Nota de Credito
        Dim n_proc = New proceso("NOTA DE CREDITO VENTA", Factura.nro_factura, Date.MinValue, "")
        n_proc.fecha_operacion = Factura.fecha
        n_proc.observacion = Factura.observacion
        n_proc.comprobante = "Nc " & Factura.tipo & " " & Factura.nro_factura
        ' Inserted first so that its id can be set on the credit-note header.
        n_proc.Insert(getConn, gettrn)

        'Devolucion de Producto
        Dim n_ncf = Factura.Clone
        n_ncf.proceso_id = n_proc.id
        ' Joins, with "-", the point-of-sale number padded to 4 and the ReturnLastNro value for
        ' this branch, type, conciliado flag and point of sale padded to 8.
        n_ncf.nro_factura = FuncUtiles.CerosAIzq(n_ncf.Pto_vta.nro, 4, "0", True) & "-" & FuncUtiles.CerosAIzq(n_ncf.ReturnLastNro(ClsVariablesSesion.Instancia.Sucursal.id, n_ncf.tipo, n_ncf.conciliado, n_ncf.pto_vta_id), 8, "0", True)
        n_ncf.Insert(getConn, gettrn)
        ' The clone carries the original lines. The list is emptied so that only credit-note lines
        ' are added to it.
        n_ncf.lst_FacturaLinea.Clear()
        ' One timestamp shared by every movement of this credit note.
        Dim fhMovimientos = ClsMain.FechaHora
        Dim usarGrabacionLote = PuedeGrabarLineasEnLote(dicPS)
        Dim lstNuevasFacturaLinea As List(Of factura_linea) = Nothing
        If usarGrabacionLote Then
            lstNuevasFacturaLinea = GrabarLineasNCEnLote(n_ncf, DepositoID, dicPS, enStock, fhMovimientos)
        End If
        ' After the batch path runs, this loop gets an empty list and does nothing. Otherwise it
        ' walks the original lines one by one.
        For Each fl In If(usarGrabacionLote, New List(Of factura_linea), Factura.lst_FacturaLinea)
            'Detecto si hay devolucion o no.
            If Factura.tipo_factura = "NOTA DE CREDITO" AndAlso fl.vFueDevuelta Then
                Throw New Exception("Ya se ha devuelto un producto de esta Nota de Crédito")
            End If
            'Facturando la devolucion
            Dim credDeb = New cred_deb
            Dim lineaNC = fl.Clone
            lineaNC.factura_id = n_ncf.id
            lineaNC.moneda_id = 1 'En la NC entra a stock si o si en PESOS...
            lineaNC.deposito_id = DepositoID

            Dim productoConStock As Boolean = False
            ' Add returns False for a repeated id. A second line with the same producto_stk
            ' therefore keeps its cloned product, leaves productoConStock False, and gets its
            ' stock test from isStock(0) instead of the preloaded set.
            If lineaNC.producto_stk_id > 0 AndAlso psProcesados.Add(lineaNC.producto_stk_id) Then
                'Necesario para el manejo de los casos repetidos de producto_stk en la NC
                Dim aux As producto_stk = Nothing
                If dicPS.TryGetValue(lineaNC.producto_stk_id, aux) Then
                    lineaNC.Producto_stk = aux
                    productoConStock = True
                End If
            End If

            ' Inserted before the cred_deb, which needs lineaNC.id.
            lineaNC.Insert(getConn, gettrn)
            credDeb.factura_linea_id = fl.id
            credDeb.cred_deb_linea_id = lineaNC.id

            If lineaNC.producto_stk_id > 0 Then
                If cfg_Configuracion.Param_INDICAR_MOTIVO_DEVOLUCION_NOTA_DE_CREDITO Then
                    'Solicitar motivo de la devolucion de la NC:
                    Dim frmMotivo As New FrmMotivoNC(fl.descripcion)
                    If frmMotivo.ShowDialog = DialogResult.OK Then
                        credDeb.observaciones = CType(frmMotivo.Tag, String)
                    Else
                        credDeb.observaciones = ""
                    End If
                Else
                    credDeb.observaciones = ""
                End If
            ElseIf fl.Servicio.tipo = "REFINANCIACION" Then
                credDeb.observaciones = fl.Servicio.descripcion
            Else
                credDeb.observaciones = ""
            End If

            credDeb.Insert(getConn, gettrn)

            If lineaNC.producto_stk_id > 0 Then
                'caracteristica_id=ps.caracteristica_id(or nothing) por ahora con el precio no me alcanza... me tengo que apoyar en las otras cracteristicas... todavia no esta bien modelado....
                Dim mIn As New movimiento
                mIn.fechahora = fhMovimientos
                mIn.movimiento_estado_id = movimiento_estado.getIdEstado("NC-INGRESO", "INGRESO")
                mIn.producto_stk_id = lineaNC.Producto_stk.id
                If DepositoID > 0 Then
                    mIn.deposito_id = DepositoID
                ElseIf lineaNC.v_deposito_id > 0 Then
                    mIn.deposito_id = lineaNC.v_deposito_id
                Else
                    mIn.deposito_id = lineaNC.Producto_stk.vUltimoMovimiento.deposito_id
                End If
                mIn.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                mIn.factura_id = n_ncf.id

                'Retirando y reingresando el PS del stock
                Dim enStockODuplicado As Boolean = False
                ' The first line of a producto_stk is tested against enStock, and repeated lines
                ' are tested with isStock(0). Either way a True result writes an egress before the
                ' ingress.
                If If(productoConStock, enStock.Contains(lineaNC.producto_stk_id), lineaNC.Producto_stk.isStock(0)) Then
                    Dim m2 As New movimiento
                    m2.fechahora = fhMovimientos
                    m2.movimiento_estado_id = movimiento_estado.getIdEstado("EGRESO", "EGRESO")
                    m2.producto_stk_id = lineaNC.Producto_stk.id
                    m2.deposito_id = lineaNC.Producto_stk.vUltimoMovimiento.deposito_id
                    m2.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
                    m2.factura_id = n_ncf.id
                    m2.Insert(getConn, gettrn)
                    enStockODuplicado = True
                End If
                ' The ingress is inserted after the egress. When an egress exists,
                ' IncrementarSegundos moves the ingress one second later, the same as the batch
                ' UPDATE.
                mIn.Insert(getConn, gettrn)
                If enStockODuplicado Then
                    mIn.IncrementarSegundos(getConn, gettrn)
                End If

                ' Update writes vendido False with price and cost still positive. The negation
                ' after it changes only the in-memory object.
                With lineaNC.Producto_stk
                    .vendido = False
                    .Update(getConn, gettrn)
                    .precio *= -1
                    .costo *= -1
                End With
            ElseIf lineaNC.servicio_id > 0 AndAlso lineaNC.servicio_id = parametro.GetValor("SERVICIO SENA", False) Then
                Dim lstLd = credDeb.Factura_linea.Factura.Proceso.lst_libro_diario.Where(Function(ld) ld.capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("POST APORTE MERCANTIL POR CUENTA DE TERCERO")) OrElse ld.capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("APORTE MERCANTIL POR CUENTA DE TERCERO")))
                If lstLd.Count > 0 Then
                    lineaNC.v_LibroDiario = lstLd.First
                End If
            End If

            n_ncf.lst_FacturaLinea.Add(lineaNC)
        Next
        ' Factura takes the credit note's id and process before PersistirPagos runs. Its payment
        ' list is then copied onto n_ncf.
        Factura.id = n_ncf.id
        Factura.proceso_id = n_ncf.proceso_id

        n_ncf.lst_Pago.Clear()
        PersistirPagos()
        n_ncf.lst_Pago.AddRange(Factura.lst_Pago)
        RecalcularImpuestos(n_ncf, False)
        RecalcularImpuestos(n_ncf, True)
        ' From here on Factura is the credit note, so the accounting below posts for it.
        Factura = n_ncf
        If usarGrabacionLote Then
            ' Only the batch path preloads accounting data, passing the lines it returned.
            PrecargarContabilidadNC(n_ncf, lstNuevasFacturaLinea)
        End If
        ' Shared flag for the accounting loop. Finally resets it even if an accounting call
        ' throws.
        libro_diario.AsentarEnLote = True
        Try
            ' One VentaContable call per distinct payment currency. Payments in currencies with
            ' ids 1, 1 and 2 give two calls, each using the first Moneda object seen for that id.
            For Each mon In (From mo In Factura.lst_Pago.Select(Function(p) p.Forma_pago.Moneda).ToList Group By mo.id Into Group Select Group.First).ToList
                ClsVentaContable.VentaContable(Factura, mon, ClsVariablesSesion.Instancia, Nothing)
            Next
        Finally
            libro_diario.AsentarEnLote = False
        End Try
    End Sub

End Class
