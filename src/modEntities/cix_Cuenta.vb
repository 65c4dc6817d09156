''' <summary>An account of the capital (cix) plan, known by its name.</summary>
Public Class cix_Cuenta
    Inherits dbTABLAS

    Public Property nombre As String = ""

    ''' <summary>The id of the account with this name, created when missing; 0 for no name.</summary>
    Public Shared Function GetIdCuenta(nombre As String) As Integer
        nombre = If(nombre, "").Trim
        If nombre = "" Then Return 0
        Dim c = Listar(Of cix_Cuenta)("nombre = ?p0", nombre).FirstOrDefault
        If c Is Nothing Then
            c = New cix_Cuenta With {.nombre = nombre}
            c.Insert(Nothing, Nothing)
        End If
        Return c.id
    End Function

End Class
