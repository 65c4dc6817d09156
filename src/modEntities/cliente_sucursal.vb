''' <summary>A branch (delivery address) of a client.</summary>
Public Class cliente_sucursal
    Inherits dbTABLAS

    Public Property cliente_id As Integer
    Public Property localidad_id As Integer
    Public Property punto As String = ""

End Class
