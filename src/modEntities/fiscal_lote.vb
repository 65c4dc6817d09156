''' <summary>A batch of fiscal (type T) invoices.</summary>
Public Class fiscal_lote
    Inherits dbTABLAS

    Public Property usuario_id As Integer

End Class
