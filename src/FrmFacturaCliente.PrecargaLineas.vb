' Preloads the entities a list of invoice lines refers to (stock records, products, deposits,
' product calculations, properties, combos and stock movements) using grouped queries, and
' attaches them to the lines. PrecargarLineasParaGrilla is the entry point. It fills Producto_stk,
' Producto and Deposito first, then calls PrecargarProductosDeLineas and
' PrecargarMovimientosDeLaGrilla. Both of those read the navigation properties just filled, so
' they must run after the injection step. Every method takes the session connection and returns
' early on a null or empty list.
Imports modEntities
Imports System.Drawing.Printing
Imports Newtonsoft.Json

Partial Public Class FrmFacturaCliente

#Region "Precarga Batch para Anulación"

    ''' <summary>
    ''' Precarga productos con calculo, propiedades y combos usando queries batch
    ''' </summary>
    Friend Shared Sub PrecargarProductosDeLineas(lineas As List(Of factura_linea))
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return

        Dim _cn = ClsVariablesSesion.Instancia.getConn

        ' Extraer productos únicos
        Dim productosUnicos As List(Of producto) = (From x In lineas Select p = If(x.producto_stk_id <= 0, If(x.producto_id <= 0, Nothing, x.Producto), x.Producto_stk.Producto) Where p IsNot Nothing AndAlso p.id > 0).Distinct.ToList

        ' Nothing to load when no line resolves to a product with a positive id, whether through
        ' its stock record or directly.
        If productosUnicos.Count = 0 Then Return

        Dim idsProductos As List(Of Integer) = (From x In productosUnicos Select x.id).Distinct.ToList

        ' Batch: cálculos de productos
        Dim todosCalculos = EnTandas(idsProductos, Function(tanda) New producto_calculo().FillByArrayproducto(tanda, True, False, _cn))
        ' Each product id maps to all of its rows. Products without rows get no key and fall back
        ' to empty lists below.
        Dim calculosPorProducto = todosCalculos.GroupBy(Function(x) x.producto_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList)

        ' Batch: propiedades de productos
        Dim todasPropiedades = EnTandas(idsProductos, Function(tanda) New propiedad_producto().FillByArrayproducto(tanda, True, False, _cn))
        Dim propiedadesPorProducto = todasPropiedades.GroupBy(Function(x) x.producto_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList)

        ' Inyectar colecciones como listas nuevas
        For Each _prod In productosUnicos
            Dim calculos As List(Of producto_calculo) = Nothing
            Dim propiedades As List(Of propiedad_producto) = Nothing
            ' Copies the grouped list so each product owns its collection. For example, a product
            ' with no calculation rows gets an empty list, never Nothing.
            _prod.lstProductoCalculo = If(calculosPorProducto.TryGetValue(_prod.id, calculos), New List(Of producto_calculo)(calculos), New List(Of producto_calculo))
            _prod.lst_PropiedadProducto = If(propiedadesPorProducto.TryGetValue(_prod.id, propiedades), New List(Of propiedad_producto)(propiedades), New List(Of propiedad_producto))
        Next

        ' Batch: combos por productos
        Dim todosCombos = EnTandas(idsProductos, Function(tanda) New combo().FillByArrayproducto(tanda, _cn).Item2)
        ' When a product has several combo rows, only the first is kept.
        Dim combosPorProducto = todosCombos.GroupBy(Function(x) x.producto_id).ToDictionary(Function(g) g.Key, Function(g) g.First)

        ' Asignar combos a factura_linea/producto
        For Each _linea In lineas
            ' TryGetValue resets _combo to Nothing on a miss, so a combo from an earlier line
            ' never carries over.
            Dim _combo As combo = Nothing
            ' The stock record and the direct product each get the combo keyed by their own
            ' product id. A missing entry yields an empty combo object rather than Nothing.
            If _linea.producto_stk_id > 0 AndAlso _linea.Producto_stk.producto_id > 0 Then
                _linea.Producto_stk.Combo = If(combosPorProducto.TryGetValue(_linea.Producto_stk.producto_id, _combo), _combo, New combo)
            End If
            If _linea.producto_id > 0 AndAlso _linea.Producto.id > 0 Then
                _linea.Producto.Combo = If(combosPorProducto.TryGetValue(_linea.Producto.id, _combo), _combo, New combo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Precarga batch de entidades relacionadas (producto_stk, producto, deposito)
    ''' </summary>
    Friend Shared Sub PrecargarLineasParaGrilla(lineas As List(Of factura_linea))
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return

        Dim _cn = ClsVariablesSesion.Instancia.getConn

        ' -- Batch producto_stk --
        Dim stkIds = (From x In lineas Where x.producto_stk_id > 0 Select x.producto_stk_id).Distinct.ToList
        Dim todasStk = EnTandas(stkIds, Function(tanda) New producto_stk().FillByArray(tanda, _cn).Item2)
        ' When duplicate stock ids are returned, the first record wins.
        Dim stkPorId = todasStk.GroupBy(Function(x) x.id).ToDictionary(Function(g) g.Key, Function(g) g.First)

        ' -- Batch producto --
        Dim prodIdsStk = (From x In stkPorId.Values Select x.producto_id)
        Dim prodIdsDirectos = (From x In lineas Select x.producto_id)
        ' Product ids come from both the loaded stock records and the lines' own producto_id. For
        ' example, stocks pointing to product 5 plus direct ids 5 and 0 load product 5 once.
        Dim todosProductos = EnTandas((prodIdsStk.Union(prodIdsDirectos)).Where(Function(x) x > 0).Distinct.ToList, Function(tanda) New producto().FillByArray(tanda, _cn).Item2)
        Dim productoPorId = todosProductos.GroupBy(Function(x) x.id).ToDictionary(Function(g) g.Key, Function(g) g.First)

        ' -- Batch deposito --
        Dim depositoPorId As New Dictionary(Of Integer, deposito)
        ' Deposits are fetched with one query per distinct id, not in bulk.
        For Each _depId As Integer In (From x In lineas Where x.deposito_id > 0 Select x.deposito_id).Distinct
            Dim dep As New deposito : dep.FillBydeposito(_depId, _cn) : depositoPorId(_depId) = dep
        Next

        ' -- Inyectar --
        For Each _linea In lineas
            Dim stk As producto_stk = Nothing
            Dim prod As producto = Nothing
            Dim dep As deposito = Nothing
            ' Lines with the same stock id receive the same producto_stk instance. Its Producto is
            ' the same instance a line with that direct product id gets, so later injections reach
            ' both.
            If _linea.producto_stk_id > 0 AndAlso stkPorId.TryGetValue(_linea.producto_stk_id, stk) Then
                If stk.producto_id > 0 AndAlso productoPorId.TryGetValue(stk.producto_id, prod) Then stk.Producto = prod
                _linea.Producto_stk = stk
            End If
            If _linea.producto_id > 0 AndAlso productoPorId.TryGetValue(_linea.producto_id, prod) Then _linea.Producto = prod
            If _linea.deposito_id > 0 AndAlso depositoPorId.TryGetValue(_linea.deposito_id, dep) Then _linea.Deposito = dep
        Next

        ' -- Batch productos + combos --
        PrecargarProductosDeLineas(lineas)

        ' -- Batch movimientos --
        PrecargarMovimientosDeLaGrilla(lineas)
    End Sub

    ''' <summary>
    ''' Precarga batch de movimientos de los stocks de las lineas activas
    ''' </summary>
    Friend Shared Sub PrecargarMovimientosDeLaGrilla(lineas As List(Of factura_linea))
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return

        Dim _cn = ClsVariablesSesion.Instancia.getConn

        ' Extraer stks únicos de lineas activas
        Dim stocks As List(Of producto_stk) = (From l In lineas Where l.EstadoFila <> "D").GroupBy(Function(l) New With {.prod = If(l.Producto_stk.producto_id > 0, l.Producto_stk.producto_id, l.producto_id), l.orden_id, l.servicio_id, l.descripcion, l.precio, l.bonificacion, l.promocion_linea_id, l.deposito_id}).Select(Function(g) g.First).Where(Function(l) l.producto_stk_id > 0).ToList.Select(Function(l) l.Producto_stk).Where(Function(p) p.id > 0).Distinct.ToList

        ' Lines marked "D" in EstadoFila and lines without a positive stock id contribute no
        ' stock, so a list of only such lines returns here.
        If stocks.Count = 0 Then Return

        ' Batch: movimientos por stk
        Dim movimientosPorStk = EnTandas((From x In stocks Select x.id).Distinct.ToList, Function(tanda) New movimiento().FillDataByArrayproducto_stk(tanda, _cn))
        ' Each stock id maps to all of its movements.
        Dim movPorStkId = movimientosPorStk.GroupBy(Function(x) x.producto_stk_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList)

        ' Inyectar
        For Each _stk In stocks
            Dim movs As List(Of movimiento) = Nothing
            ' The grouped list is assigned as is rather than copied. A stock without movements
            ' gets an empty list, so lst_Movimiento is set for every stock collected above.
            _stk.lst_Movimiento = If(movPorStkId.TryGetValue(_stk.id, movs), movs, New List(Of movimiento))
        Next
    End Sub

#End Region


End Class
