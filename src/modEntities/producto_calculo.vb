Imports MySql.Data.MySqlClient

''' <summary>A product's sale price and VAT % for an empresa (0 = any), in force from fecha; the row in
''' force is the latest one dated on or before the day (see producto.ObtenerIVA).</summary>
Public Class producto_calculo
    Inherits dbTABLAS

    Public Property producto_id As Integer
    Public Property empresa_id As Integer
    Public Property fecha As Date
    Public Property precio_vta As Decimal
    Public Property iva As Decimal

    ''' <summary>The rows of these products, of the empresa (and of none) when empresa_id is above 0,
    ''' dated on or before fecha when it is given. The other arguments are accepted for the callers' shape.</summary>
    Public Shared Function FillListByProductoIds(ids As List(Of Integer), cn As MySqlConnection, empresa_id As Integer, Optional n As Integer = 0,
                                                 Optional tr As MySqlTransaction = Nothing, Optional fecha As Date = Nothing,
                                                 Optional x As Object = Nothing) As List(Of producto_calculo)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of producto_calculo)
        Dim valores As New List(Of Object) From {empresa_id, fecha}
        Return Listar(Of producto_calculo)("producto_id IN (" & Marcadores(ids.Distinct, valores) & ")" &
                                          If(empresa_id > 0, " AND empresa_id IN (0, ?p0)", "") &
                                          If(fecha <> Date.MinValue, " AND fecha <= ?p1", "") & " ORDER BY id", valores.ToArray)
    End Function

    ''' <summary>Every row of these products, oldest first (callers pass True, False; the row in force is
    ''' picked when it is used).</summary>
    Public Function FillByArrayproducto(ids As List(Of Integer), b1 As Boolean, b2 As Boolean, cn As MySqlConnection) As List(Of producto_calculo)
        Return FillListByProductoIds(ids, cn, 0)
    End Function

End Class
