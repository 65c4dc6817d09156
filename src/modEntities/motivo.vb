''' <summary>A communication reason (motivo), optionally under a parent reason.</summary>
Public Class motivo
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property motivo_padre_id As Integer
    Public Property descripcion As String = ""

    ''' <summary>The id of the reason with this name under this parent; created when missing.</summary>
    Public Shared Function getMotivoId(nombre As String, motivo_padre_id As Integer, descripcion As String) As Integer
        Dim m = Listar(Of motivo)("nombre = ?p0 AND motivo_padre_id = ?p1 ORDER BY id LIMIT 1", nombre, motivo_padre_id).FirstOrDefault
        If m Is Nothing Then
            m = New motivo With {.nombre = nombre, .motivo_padre_id = motivo_padre_id, .descripcion = If(descripcion, "")}
            m.Insert(Nothing, Nothing)
        End If
        Return m.id
    End Function

End Class
