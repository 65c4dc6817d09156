''' <summary>
''' An account row whose only own column property is cuenta_clasificacion_id.
''' </summary>
Public Class cuenta
    Inherits dbTABLAS

    Public Property cuenta_clasificacion_id As Integer

End Class
