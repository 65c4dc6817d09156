''' <summary>A tax withholding type (pago_retencion.Retencion).</summary>
Public Class retencion
    Inherits dbTABLAS

    Public Property nombre As String = ""

End Class
