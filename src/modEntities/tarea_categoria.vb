Public Class tarea_categoria
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property descripcion As String = ""

    ''' <summary>The id of the category with this name, created (in the session's transaction) when missing.</summary>
    Public Shared Function getTareaCategoriaId(nombre As String, descripcion As String) As Integer
        Dim cat = Listar(Of tarea_categoria)("nombre = ?p0", nombre).FirstOrDefault
        If cat Is Nothing Then
            cat = New tarea_categoria With {.nombre = nombre, .descripcion = If(descripcion, "")}
            cat.Insert(Nothing, Nothing)
        End If
        Return cat.id
    End Function

End Class
