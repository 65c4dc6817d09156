''' <summary>A stock movement state (VENTA, RESERVADO, INGRESO...), of tipo INGRESO or EGRESO.</summary>
Public Class movimiento_estado
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property tipo As String = ""

    ''' <summary>The id of the state with this name; the state is created when missing.</summary>
    Public Shared Function getIdEstado(nombre As String, tipo As String) As Integer
        Dim e = Listar(Of movimiento_estado)("nombre = ?p0 ORDER BY id LIMIT 1", nombre).FirstOrDefault
        If e Is Nothing Then
            e = New movimiento_estado With {.nombre = nombre, .tipo = tipo}
            e.Insert(Nothing, Nothing)
        End If
        Return e.id
    End Function

End Class
