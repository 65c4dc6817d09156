''' <summary>A user role. Its permissions are adicionales, e.g. PERMISOS=VENDEDOR and
''' filtrar_categoria_cliente=1,5 (client category ids): hasAdicional matches any of a list against any.</summary>
Public Class rol
    Inherits dbTABLAS

    Public Property nombre As String = ""

End Class
