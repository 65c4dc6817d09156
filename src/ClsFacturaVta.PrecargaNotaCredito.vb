' Loads in batches the stock items, movements, products, price calculations and material costs
' that a credit note needs, so later steps find them already attached to the entities.
' PrecargarArticulosNC builds a dictionary of producto_stk keyed by id, with movements and
' products attached, plus a set of ids in stock. PuedeGrabarLineasEnLote reads that dictionary, so
' it has to run after it. PrecargarContabilidadNC works on the note's lines and fills the stock
' objects reached through each line's Producto_stk. Every query goes through the session
' connection.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports modEntities
Imports MySql.Data.MySqlClient

Partial Public Class ClsFacturaVta


    ''' <summary>
    ''' Both ByRef arguments are replaced with new instances, so anything the caller passed in is
    ''' discarded. Only lines with a positive producto_stk_id count, and repeated ids are collapsed.
    ''' </summary>
    Private Sub PrecargarArticulosNC(ByRef dicPS As Dictionary(Of Integer, producto_stk), ByRef enStock As HashSet(Of Integer))
        dicPS = New Dictionary(Of Integer, producto_stk)
        enStock = New HashSet(Of Integer)()

        Dim Conn = ClsVariablesSesion.Instancia.getConn

        Dim lstProductoStk = Me.Factura.lst_FacturaLinea _
                        .Where(Function(x) x.producto_stk_id > 0) _
                        .Select(Function(x) x.producto_stk_id) _
                        .Distinct().ToList()

        ' preloaded in chunks
        Const MaxInClause As Integer = 100
        Dim lstAllProductoStk As New List(Of producto_stk)
        Dim lstAllMovimientos As New List(Of movimiento)

        ' Ids go out in groups of at most MaxInClause, for example 250 ids become chunks of 100,
        ' 100 and 50. With no ids the loop never runs and both results stay empty.
        For i As Integer = 0 To lstProductoStk.Count - 1 Step MaxInClause
            Dim chunk As List(Of Integer) = lstProductoStk.GetRange(i, Math.Min(MaxInClause, lstProductoStk.Count - i))

            lstAllProductoStk.AddRange(producto_stk.FillListByIds(chunk, Conn))
            lstAllMovimientos.AddRange(movimiento.FillListByProductoStkIds(chunk, Conn))

            ' The ids returned for each chunk are merged into one set across all chunks.
            enStock.UnionWith(producto_stk.IdsEnStock(chunk, 0))
        Next

        ' Movements are grouped once by stock id, so each item below gets its list by a dictionary
        ' lookup.
        Dim movsByPS = lstAllMovimientos.GroupBy(Function(x) x.producto_stk_id) _
                                .ToDictionary(Function(g) g.Key, Function(g) g.ToList())

        For Each ps In lstAllProductoStk
            ' If the same id comes back more than once, the first instance is kept.
            If Not dicPS.ContainsKey(ps.id) Then
                Dim lst As List(Of movimiento) = Nothing
                ' An item without movements gets an empty list rather than Nothing.
                ps.lst_Movimiento = If(movsByPS.TryGetValue(ps.id, lst), lst, New List(Of movimiento)())

                dicPS(ps.id) = ps
            End If
        Next

        Dim lstProductosId = dicPS.Values.Select(Function(x) x.producto_id).Where(Function(x) x > 0) _
                        .Distinct().ToList()

        Dim dicProductos As New Dictionary(Of Integer, producto)
        For i As Integer = 0 To lstProductosId.Count - 1 Step MaxInClause
            ' The indexer assignment lets a product returned twice overwrite the earlier entry
            ' instead of throwing.
            For Each z In producto.FillListByIds(lstProductosId.GetRange(i, Math.Min(MaxInClause, lstProductosId.Count - i)), Conn, Nothing)
                dicProductos(z.id) = z
            Next
        Next

        For Each ps In dicPS.Values
            Dim p As producto = Nothing
            ' A stock item whose product was not found keeps whatever Producto it already had.
            If ps.producto_id > 0 AndAlso dicProductos.TryGetValue(ps.producto_id, p) Then
                ps.Producto = p
            End If
        Next


    End Sub

    Private Sub PrecargarContabilidadNC(ByVal FacturaNC As modEntities.factura, ByVal lineasNC As List(Of modEntities.factura_linea))

        ' With no lines there is nothing to attach, so no query runs.
        If lineasNC Is Nothing OrElse lineasNC.Count = 0 Then
            Return
        End If


        Dim Conn As MySqlConnection = ClsVariablesSesion.Instancia.getConn


        ' The invoice is read again from the database, and only lines whose factura_id matches the
        ' note get it as their Factura.
        Dim facturaCargada As New modEntities.factura()
        facturaCargada.FillByfactura(FacturaNC.id, Conn)
        For Each l In lineasNC
            If l.factura_id = FacturaNC.id Then
                l.Factura = facturaCargada
            End If
        Next

        Dim lstLineasNCIds = lineasNC.Where(Function(x) x.id > 0).Select(Function(x) x.id).ToList()

        Dim lineasNCConPrecioCargado As Boolean = False
        ' Ids are checked 500 at a time for any stored price row, and the loop stops at the first
        ' batch that finds one.
        For i = 0 To lstLineasNCIds.Count - 1 Step 500
            Using cmd As New MySqlCommand()

                cmd.Connection = Conn

                cmd.CommandText = "SELECT COUNT(*) FROM factura_linea_precio WHERE factura_linea_id IN(" &
                    String.Join(",", lstLineasNCIds.GetRange(i, Math.Min(500, lstLineasNCIds.Count - i))) &
                        ")"
                Dim res = cmd.ExecuteScalar()
                If CLng(res) > 0 Then
                    lineasNCConPrecioCargado = True
                End If
            End Using
            If lineasNCConPrecioCargado Then
                Exit For
            End If
        Next

        ' Only when no saved line has price rows does each line with an id get an empty price
        ' list. Otherwise every line's list is left as it was.
        If Not lineasNCConPrecioCargado Then

            For Each l In lineasNC
                If l.id > 0 Then
                    l.lst_Factura_Linea_Precio = New List(Of factura_linea_precio)()
                End If
            Next
        End If

        Dim lineasConStk = lineasNC.Where(Function(x) x.producto_stk_id > 0)


        Dim stk = lineasConStk.Select(Function(x) x.Producto_stk).Distinct.ToList()

        ' If no line refers to stock, there are no calculations or costs to load.
        If stk.Count = 0 Then
            Return
        End If


        ' Products that are Nothing or have no positive id are left out.
        Dim products As List(Of producto) = stk.Select(Function(x) x.Producto) _
            .Where(Function(x) x IsNot Nothing AndAlso x.id > 0) _
            .Distinct() _
            .ToList()

        Dim lstProductosId = products.Select(Function(x) x.id) _
              .Distinct().ToList()
        Dim lstProductosCalculo As New List(Of producto_calculo)
        For i As Integer = 0 To lstProductosId.Count - 1 Step 100
            lstProductosCalculo.AddRange(producto_calculo.FillListByProductoIds(lstProductosId.GetRange(i, Math.Min(100, lstProductosId.Count - i)),
                                                                               Conn, ClsVariablesSesion.Instancia.Empresa.id, 0, Nothing, DateTime.MinValue, Nothing))
        Next

        ' Calculations are grouped per product and kept in ascending id order.
        Dim productsCalculo As Dictionary(Of Integer, List(Of producto_calculo)) = _
            lstProductosCalculo.GroupBy(Function(x) x.producto_id) _
            .ToDictionary(Function(g) g.Key, Function(g) g.OrderBy(Function(x) x.id).ToList())

        For Each producto In products
            Dim lstpc As List(Of producto_calculo) = Nothing
            ' A product with no calculations gets an empty list.
            producto.lstProductoCalculo = If(productsCalculo.TryGetValue(producto.id, lstpc), lstpc, New List(Of producto_calculo)())
        Next


        Dim stksIds As List(Of Integer) = stk.Select(Function(x) x.id) _
                                            .Where(Function(x) x > 0) _
                                            .Distinct() _
                                            .ToList()


        Dim lstAllCostoMaterial As New List(Of costo_material)
        For i As Integer = 0 To stksIds.Count - 1 Step 100
            lstAllCostoMaterial.AddRange(costo_material.FillListByIds(stksIds.GetRange(i, Math.Min(100, stksIds.Count - i)), Conn))
        Next

        ' Material costs are grouped per stock id and ordered by id.
        Dim mateByCosto As Dictionary(Of Integer, List(Of costo_material)) = _
            lstAllCostoMaterial.GroupBy(Function(x) x.producto_stk_id) _
                               .ToDictionary(Function(g) g.Key, Function(g) g.OrderBy(Function(x) x.id).ToList())


        For Each ps In stk
            If ps.id > 0 Then
                Dim l As List(Of costo_material) = Nothing
                ps.lst_CostoMaterial = If(mateByCosto.TryGetValue(ps.id, l), l, New List(Of costo_material)())
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns False when two lines share a producto_stk_id, for example ids 5, 5 and 7 give 3
    ''' entries against 2 distinct. Otherwise it returns True only if every item has cantidadEnStock
    ''' at least cantidadAVender, and with no stock lines it returns True.
    ''' </summary>
    Private Function PuedeGrabarLineasEnLote(ByVal dicPS As Dictionary(Of Integer, producto_stk)) As Boolean
        Dim lstProductoStk = Me.Factura.lst_FacturaLinea.Where(Function(x) x.producto_stk_id > 0) _
                        .Select(Function(x) x.producto_stk_id) _
                        .ToList()

        If lstProductoStk.Count <> lstProductoStk.Distinct().Count Then
            ' si hay lineas con mismo producto_stk_id significa que se agrupan, y al agruparse
            ' se modifica el id para que sean distintos
            Return False
        End If

        Return lstProductoStk.All(Function(psId)
                                      ' The indexer throws if an id is missing from dicPS, so
                                      ' every line's stock id must have been loaded by
                                      ' PrecargarArticulosNC.
                                      Dim ps = dicPS(psId)
                                      Return ps.cantidadEnStock >= ps.cantidadAVender
                                  End Function)

    End Function


End Class
