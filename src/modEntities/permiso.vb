''' <summary>A named permission; the roles that hold it are in rol_permiso.</summary>
Public Class permiso
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property descripcion As String = ""

End Class
