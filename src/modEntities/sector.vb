''' <summary>
''' A named sector that belongs to a branch through sucursal_id.
''' </summary>
Public Class sector
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property sucursal_id As Integer

End Class
