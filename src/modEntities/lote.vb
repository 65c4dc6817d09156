''' <summary>A card batch (lote de tarjeta).</summary>
Public Class lote
    Inherits dbTABLAS

    Public Property nro_lote As Integer

End Class
