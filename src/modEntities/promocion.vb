''' <summary>A promotion: its lines (promocion_linea) apply to one product (producto_id), or to the whole
''' invoice when producto_id is 0, between fecha_desde and fecha_hasta (an unset date does not limit).</summary>
Public Class promocion
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property producto_id As Integer
    Public Property fecha_desde As Date
    Public Property fecha_hasta As Date

End Class
