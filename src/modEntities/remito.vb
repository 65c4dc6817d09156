''' <summary>A delivery note.</summary>
Public Class remito
    Inherits dbTABLAS

    Public Property nro_remito As String = ""
    Public Property fecha As Date
    Public Property entidad_id As Integer
    Public Property sucursal_id As Integer
    Public Property deposito_id As Integer
    Public Property usuario_id As Integer
    Public Property factura_id As Integer
    Public Property conciliado As Boolean
    Public Property anulado As Boolean
    Public Property observaciones As String = ""

    ''' <summary>The delivery notes dated from desde to hasta, inclusive. Cancelled ones only with anulados;
    ''' conciliado "si", "no" or "ambos"; every Integer filter (and nro_remito) applies when set;
    ''' producto_id keeps the notes with a line of that product.</summary>
    Public Shared Function FillListByParameters(anulados As Boolean, sucursal_id As Integer, deposito_id As Integer, usuario_id As Integer,
                                                conciliado As String, desde As Date, hasta As Date,
                                                Optional nro_remito As String = Nothing, Optional factura_id As Integer = 0,
                                                Optional producto_id As Integer = 0, Optional entidad_id As Integer = 0) As List(Of remito)
        ' The upper bound is the day after hasta, exclusive, so times later on hasta's day still
        ' count: desde 1 March and hasta 5 March give fecha >= 1 March 00:00 and fecha < 6 March
        ' 00:00.
        Dim cond As New List(Of String) From {"fecha >= ?p0 AND fecha < ?p1"}
        If Not anulados Then cond.Add("NOT anulado")
        If sucursal_id > 0 Then cond.Add("sucursal_id = ?p2")
        If deposito_id > 0 Then cond.Add("deposito_id = ?p3")
        If usuario_id > 0 Then cond.Add("usuario_id = ?p4")
        ' Any value other than "si" or "no", such as "ambos", empty or Nothing, adds no condition,
        ' so both conciliated and unconciliated notes are kept.
        Select Case If(conciliado, "").Trim.ToLower
            Case "si" : cond.Add("conciliado")
            Case "no" : cond.Add("NOT conciliado")
        End Select
        ' A Nothing or empty nro_remito adds no number filter.
        If If(nro_remito, "") <> "" Then cond.Add("nro_remito = ?p5")
        If factura_id > 0 Then cond.Add("factura_id = ?p6")
        ' remito.id is the outer row, so the subquery is checked per note, and a note with several
        ' lines of the product is still listed once.
        If producto_id > 0 Then cond.Add("EXISTS (SELECT 1 FROM remito_linea l WHERE l.remito_id = remito.id AND l.producto_id = ?p7)")
        If entidad_id > 0 Then cond.Add("entidad_id = ?p8")
        ' Every value is passed in this fixed order whatever conditions were added, so each ?pN
        ' keeps pointing at its own argument even when earlier filters were left out.
        Return Listar(Of remito)(String.Join(" AND ", cond) & " ORDER BY fecha, id", desde.Date, hasta.Date.AddDays(1), sucursal_id, deposito_id,
                                 usuario_id, nro_remito, factura_id, producto_id, entidad_id)
    End Function

End Class
