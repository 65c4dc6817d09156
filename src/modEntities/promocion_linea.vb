''' <summary>
''' One line of a promotion, tied to it by promocion_id, carrying a discount.
''' </summary>
Public Class promocion_linea
    Inherits dbTABLAS

    Public Property promocion_id As Integer
    Public Property tipo As String = ""
    Public Property descuento As Decimal
    Public Property descripcion As String = ""

End Class
