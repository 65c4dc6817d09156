' Preloads, in bulk, the related data that a list of invoice lines needs when a return is
' prepared, so later code reads it from memory instead of querying once per line. It gathers ids
' from the lines and runs batched queries through EnTandas for several kinds of rows: credit
' notes, the invoice lines and invoices those notes point to, delivery-order lines, delivery-note
' lines, prices, stock items and products. It then indexes the results in dictionaries keyed by
' id. A final pass attaches these objects to each line, builds detached clones of the persisted
' lines and calls two other preload helpers. All queries share the session connection taken at the
' start.
Imports System.Data.SqlClient
Imports modEntidad
Imports modEntities
Imports modFunciones
Imports modStock
Imports Telerik.ReportViewer.WinForms.ReportViewer
Imports Telerik.WinControls.Data
Imports Telerik.WinControls.UI

Partial Public Class FrmFacturaCliente

    ''' <summary>
    ''' Changes the entries of lineas in place. facturaId decides which lines get the cached invoice
    ''' and whether the clones replace the line list of Cls.FacturaDeNota.
    ''' </summary>
    Private Sub PrecargarDatosDevolucion(ByVal lineas As List(Of factura_linea), ByVal facturaId As Integer)

        ' A null or empty list ends the call before any query, so no connection is taken and
        ' nothing is changed.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return

        ' limito el tamaño de cada lote en la DB (mantendría en whereIn))
        Dim conn = ClsVariablesSesion.Instancia.getConn

        Dim facturaCache As New factura()
        ' The invoice is loaded once and shared by reference by every line whose factura_id equals
        ' facturaId. With zero or a negative id it stays an empty, unfilled instance that is never
        ' attached to any line.
        If facturaId > 0 Then facturaCache.FillByfactura(facturaId, conn)

        ' Only persisted lines (id > 0) can have related rows, and Distinct stops duplicate lines
        ' from querying the same id twice; for line ids 5, 5, 0, 9 the list is [5, 9].
        Dim heredadasAUsar = lineas.Where(Function(x) x.id > 0).Select(Function(x) x.id).Distinct().ToList()
        Dim todasLasNC = EnTandas(heredadasAUsar, Function(idsHeredadasLote As List(Of Integer))
                                                      Return cred_deb.GetCredebsByFacturaLineaIds(idsHeredadasLote, TipoCuentaCred_Deb.NotasCreditoDeVenta, conn)
                                                  End Function)
        ' A credit note may point at a line being cancelled through cred_deb_linea_id, and zero
        ' means it points at none. Only positive ids are fetched, and the whole block is skipped
        ' when no note has one.
        Dim hayLineaAnularIdsCred = todasLasNC.Where(Function(x) x.cred_deb_linea_id > 0).Select(Function(x) x.cred_deb_linea_id).Distinct().ToList()
        If hayLineaAnularIdsCred.Count > 0 Then

            Dim lineaAnularList = EnTandas(hayLineaAnularIdsCred, Function(ids As List(Of Integer))
                                                                      If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of factura_linea)()
                                                                      ' Precargo las facturaLineas a anular
                                                                      Return factura_linea.GetByIds(ids, conn)
                                                                  End Function)

            ' GroupBy before ToDictionary keeps the first row per id, so a line returned by more
            ' than one batch does not make ToDictionary throw on a duplicate key.
            Dim fLineasAnular As Dictionary(Of Integer, factura_linea) =
                lineaAnularList _
                .GroupBy(Function(g) g.id) _
                .ToDictionary(Function(g) g.Key,
                              Function(g) g.First())

            ' The invoices of the cancelled lines need a second batched pass, because their ids
            ' are only known once those lines are loaded.
            Dim facturasAnularList = EnTandas(fLineasAnular.Values.Select(Function(x) x.factura_id).Where(Function(x) x > 0).Distinct().ToList(), Function(ids As List(Of Integer))
                                                                                                                                                      Return factura.GetByIds(ids, conn)
                                                                                                                                                  End Function)
            Dim fFacturasAnular As Dictionary(Of Integer, factura) =
                facturasAnularList _
                .GroupBy(Function(g) g.id) _
                .ToDictionary(Function(g) g.Key,
                              Function(g) g.First())

            ' A cancelled line whose invoice was not returned keeps whatever Factura it already
            ' had.
            For Each factLinea In fLineasAnular.Values
                Dim fa As factura = Nothing
                If fFacturasAnular.TryGetValue(factLinea.factura_id, fa) Then
                    factLinea.Factura = fa
                End If
            Next

            ' Links each note to its cancelled line object, so the note and the line share one
            ' instance rather than each loading its own.
            For Each nc In todasLasNC
                Dim fl As factura_linea = Nothing
                If nc.cred_deb_linea_id > 0 AndAlso fLineasAnular.TryGetValue(nc.cred_deb_linea_id, fl) Then
                    nc.Cred_Deb_Linea = fl
                End If
            Next
        End If
        ' Orden de Entrega Líneas (1 vez) ---
        Dim todasLasOEL As List(Of orden_entrega_linea) = EnTandas(heredadasAUsar,
        Function(lote As List(Of Integer))
            Return orden_entrega_linea.GetByfactura_linea_ids(lote, conn)
        End Function)

        ' Remito_Linea (1 vez) ---
        Dim todasLasRL As List(Of remito_linea) = EnTandas(heredadasAUsar,
        Function(lote As List(Of Integer))
            Return remito_linea.GetByfactura_linea_ids(lote, conn)
        End Function)

        ' Factura_Linea_Precios (1 vez) ---
        Dim todasLasPrecios As List(Of factura_linea_precio) = EnTandas(heredadasAUsar,
        Function(lote As List(Of Integer))
            Return factura_linea_precio.GetByfactLineaID(lote, conn)
        End Function)

        ' STOCKS y PRODUCTOS
        Dim prodStockList = EnTandas(lineas.Where(Function(x) x.producto_stk_id > 0).Select(Function(x) x.producto_stk_id).Distinct().ToList(), Function(ids) producto_stk.GetByProductoStkIds(ids, conn))
        Dim prodStockById As Dictionary(Of Integer, producto_stk) = prodStockList.GroupBy(Function(g) g.id).ToDictionary(Function(g) g.Key, Function(g) g.First())

        ' Union merges the product ids reached through stock items with those set directly on the
        ' lines, so a product referenced both ways is queried once.
        Dim productosListAll = EnTandas(prodStockById.Values.Select(Function(x) x.producto_id).Union(lineas.Select(Function(x) x.producto_id)).Where(Function(x) x > 0).Distinct().ToList(), Function(ids) modEntities.producto.GetByid(ids, conn))
        Dim prodsById As Dictionary(Of Integer, modEntities.producto) = productosListAll.GroupBy(Function(g) g.id).ToDictionary(Function(g) g.Key, Function(g) g.First())

        ' DEPÓSITOS únicos
        Dim depositosById As New Dictionary(Of Integer, deposito)
        ' Deposits are filled with one query per distinct id rather than in batches.
        For Each depId In lineas.Where(Function(x) x.deposito_id > 0).Select(Function(x) x.deposito_id).Distinct()
            Dim d As New deposito
            d.FillBydeposito(depId, conn)
            depositosById(depId) = d
        Next

        ' GRUPOS a diccionarios
        Dim credebsByLinea As Dictionary(Of Integer, List(Of cred_deb)) = todasLasNC.GroupBy(Function(g) g.factura_linea_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        ' These groupings, together with the credit-note one above, index related rows by the
        ' invoice line they belong to, so the loop below finds them by x.id without further
        ' queries.
        Dim oelsByLinea As Dictionary(Of Integer, List(Of orden_entrega_linea)) = todasLasOEL.GroupBy(Function(g) g.factura_linea_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        Dim rlsByLinea As Dictionary(Of Integer, List(Of remito_linea)) = todasLasRL.GroupBy(Function(g) g.factura_linea_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        Dim preciosByLinea As Dictionary(Of Integer, List(Of factura_linea_precio)) = todasLasPrecios.GroupBy(Function(g) g.factura_linea_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())

        'LÍNEAS
        Dim linea_result As New List(Of factura_linea)
        For Each x In lineas

            ' Factura cache si corresponde
            If x.factura_id = facturaId AndAlso facturaId > 0 Then
                x.Factura = facturaCache
            End If

            ' Producto_stk + Producto (si ya lo tenemos cacheado)
            Dim ps As producto_stk = Nothing
            Dim pr As modEntities.producto = Nothing
            ' The stock item gets its product only if that product came back. The stock item
            ' itself is attached to the line either way once it is found.
            If x.producto_stk_id > 0 AndAlso prodStockById.TryGetValue(x.producto_stk_id, ps) Then
                If ps.producto_id > 0 AndAlso prodsById.TryGetValue(ps.producto_id, pr) Then
                    ps.Producto = pr
                End If
                x.Producto_stk = ps
            End If

            ' Producto directo (si no vino vía stock o no estaba en el dict)
            If x.producto_id > 0 AndAlso prodsById.TryGetValue(x.producto_id, pr) Then
                ' This runs independently of the stock branch, so a line with both ids gets its
                ' direct product even when it was already reached through the stock item.
                x.Producto = pr
            End If

            ' Depósito
            Dim dep As deposito = Nothing
            If x.deposito_id > 0 AndAlso depositosById.TryGetValue(x.deposito_id, dep) Then
                x.Deposito = dep
            End If

            ' Colecciones desde diccionarios (sin consultas)
            If x.id > 0 Then
                Dim lst_CredDeb As List(Of modEntities.cred_deb) = Nothing
                Dim lst_Oe As List(Of modEntities.orden_entrega_linea) = Nothing
                Dim lst_Rl As List(Of modEntities.remito_linea) = Nothing
                Dim lst_Fp As List(Of modEntities.factura_linea_precio) = Nothing

                ' Each collection falls back to a new empty list, so later code can enumerate
                ' these properties on a persisted line without a null check.
                x.lst_CredDeb = If(credebsByLinea.TryGetValue(x.id, lst_CredDeb), lst_CredDeb, New List(Of modEntities.cred_deb)())
                x.lst_OrdenEntregaLinea = If(oelsByLinea.TryGetValue(x.id, lst_Oe), lst_Oe, New List(Of modEntities.orden_entrega_linea)())
                x.lst_Remito_Linea = If(rlsByLinea.TryGetValue(x.id, lst_Rl), lst_Rl, New List(Of modEntities.remito_linea)())
                x.lst_Factura_Linea_Precio = If(preciosByLinea.TryGetValue(x.id, lst_Fp), lst_Fp, New List(Of modEntities.factura_linea_precio)())

                ' The clone gets its own copies of three of the lists, so adding or removing items
                ' on it does not change the lists held by the original line. Only lines with id >
                ' 0 reach this point and are cloned.
                Dim filterClon = x.Clone()
                filterClon.Factura = x.Factura
                filterClon.lst_CredDeb = New List(Of cred_deb)(x.lst_CredDeb)
                filterClon.lst_OrdenEntregaLinea = New List(Of orden_entrega_linea)(x.lst_OrdenEntregaLinea)
                filterClon.lst_Remito_Linea = New List(Of remito_linea)(x.lst_Remito_Linea)
                linea_result.Add(filterClon)
            End If

        Next

        ' Both helpers run on the original lines, not the clones, after all references have been
        ' attached.
        PrecargarProductosDeLineas(lineas)
        PrecargarMovimientosDeLaGrilla(lineas)
        If Cls.FacturaDeNota IsNot Nothing AndAlso Cls.FacturaDeNota.id = facturaId AndAlso linea_result.Count = lineas.Count Then
            Cls.FacturaDeNota.lst_FacturaLinea = linea_result
        End If
    End Sub

End Class
