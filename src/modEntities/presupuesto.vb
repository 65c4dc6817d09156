''' <summary>A quote.</summary>
Public Class presupuesto
    Inherits dbTABLAS

    Public Property nro_presupuesto As String = ""
    Public Property fecha As Date
    Public Property entidad_id As Integer
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property observaciones As String = ""
    Public Property total As Decimal

    ''' <summary>The quotes dated from desde to hasta, inclusive, of a branch and a client (0 = any).</summary>
    Public Shared Function FillListByParameters(desde As Date, hasta As Date, sucursal_id As Integer, entidad_id As Integer) As List(Of presupuesto)
        Return Listar(Of presupuesto)("fecha >= ?p0 AND fecha < ?p1 AND (?p2 = 0 OR sucursal_id = ?p2) AND (?p3 = 0 OR entidad_id = ?p3) ORDER BY fecha, id",
                                      desde.Date, hasta.Date.AddDays(1), sucursal_id, entidad_id)
    End Function

End Class
