''' <summary>A category of communications with entities, e.g. ("VENTA", "CLIENTE").</summary>
Public Class comunicacion_cat
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property tipo As String = ""

    ''' <summary>The id of the category with this name and type, created when missing.</summary>
    Public Shared Function getComunicacionCatId(nombre As String, tipo As String) As Integer
        Dim c = Listar(Of comunicacion_cat)("nombre = ?p0 AND tipo = ?p1", nombre, tipo).FirstOrDefault
        If c Is Nothing Then
            c = New comunicacion_cat With {.nombre = nombre, .tipo = tipo}
            c.Insert(Nothing, Nothing)
        End If
        Return c.id
    End Function

End Class
