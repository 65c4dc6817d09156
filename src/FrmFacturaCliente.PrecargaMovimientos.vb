Imports modEntities
Partial Public Class FrmFacturaCliente

    ''' <summary>
    ''' Precarga los movimientos de stock de los productos de las líneas de factura que no tienen un depósito válido.<br/>Las listas de movimientos se asignan en Producto_stk.lst_Movimiento.<br/>Para recuperar un movimiento de una línea de factura: producto_stk.lst_Movimiento.Find(function(m) m.id = factura_linea.movimiento_id).
    ''' </summary>
    Private Shared Sub PrecargarMovimientosParaGuardar(lineas As List(Of factura_linea))
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return
        Dim conn = ClsVariablesSesion.Instancia.getConn
        ' Only lines with a product whose v_deposito_id is non-positive or missing from
        ' lst_Deposito qualify; Distinct collapses products repeated across lines.
        Dim lstProdStk = lineas _
            .Where(Function(l) l.producto_stk_id > 0 AndAlso (l.v_deposito_id <= 0 OrElse Not ClsEnumerados.Instancia.lst_Deposito.Exists(Function(e) e.id = l.v_deposito_id))) _
            .Select(Function(l) l.Producto_stk) _
            .Where(Function(p) p.id > 0).Distinct().ToList()

        If lstProdStk.Count = 0 Then Return

        'llamadas en bloque a la db para ir precargando los movimientos.
        Dim dct = EnTandas(lstProdStk.Select(Function(p) p.id).Distinct().ToList(), Function(st) conn.getLstMovimientoPorProducto_stk_id(st)) _
            .GroupBy(Function(x) x.producto_stk_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        For Each ps In lstProdStk
            Dim lstMov As List(Of movimiento) = Nothing
            ' Products with no fetched movements get an empty list instead of Nothing, so a later
            ' lst_Movimiento.Find returns Nothing rather than failing.
            ps.lst_Movimiento = If(dct.TryGetValue(ps.id, lstMov), lstMov, New List(Of movimiento))
        Next
    End Sub

End Class
