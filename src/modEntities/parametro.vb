''' <summary>A run-time setting. A row with sucursal_id 0 holds for every branch; a branch's own row
''' wins. GetValor creates a missing setting with its default.</summary>
Public Class parametro
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property valor As String = ""
    Public Property descripcion As String = ""
    Public Property sucursal_id As Integer
    Public Property acceso As Integer
    Public Property modulo As String = ""

    ''' <summary>The stored value, or Nothing when the setting does not exist (it is not created).</summary>
    Public Shared Function GetValor(nombre As String) As String
        Return Leer(nombre, Nothing, "", 0, ClsEnumerados.Acceso.Publico, "", False)
    End Function

    ''' <summary>The stored value, or Nothing when the setting does not exist; when crear, the missing
    ''' setting is created empty.</summary>
    Public Shared Function GetValor(nombre As String, crear As Boolean) As String
        Return Leer(nombre, Nothing, "", 0, ClsEnumerados.Acceso.Publico, "", crear)
    End Function

    ''' <summary>The stored value for the session's branch (or for sucursal_id when given); a missing
    ''' setting is created for that branch (0 = all branches) and its default returned.</summary>
    Public Shared Function GetValor(nombre As String, defecto As String, descripcion As String, Optional sucursal_id As Integer = 0,
                                    Optional acceso As ClsEnumerados.Acceso = ClsEnumerados.Acceso.Publico, Optional modulo As String = "") As String
        Return Leer(nombre, defecto, descripcion, sucursal_id, acceso, modulo, True)
    End Function

    Public Shared Function GetValor(nombre As String, defecto As String, descripcion As String, acceso As ClsEnumerados.Acceso, Optional modulo As String = "") As String
        Return Leer(nombre, defecto, descripcion, 0, acceso, modulo, True)
    End Function

    Private Shared Function Leer(nombre As String, defecto As String, descripcion As String, sucursal_id As Integer,
                                 acceso As ClsEnumerados.Acceso, modulo As String, crear As Boolean) As String
        Dim sucursal = If(sucursal_id > 0, sucursal_id, ClsVariablesSesion.Instancia.Sucursal.id)
        Using cmd = Comando("SELECT valor FROM parametro WHERE nombre = ?p0 AND sucursal_id IN (0, ?p1) ORDER BY sucursal_id DESC, id LIMIT 1", Nothing, Nothing, nombre, sucursal)
            Using dr = cmd.ExecuteReader
                If dr.Read Then Return If(dr.IsDBNull(0), Nothing, dr.GetString(0))
            End Using
        End Using
        If crear Then
            ' A default of Nothing is stored as NULL, so later reads give Nothing as well.
            Using cmd = Comando("INSERT INTO parametro (nombre, valor, descripcion, sucursal_id, acceso, modulo) VALUES (?p0, ?p1, ?p2, ?p3, ?p4, ?p5)",
                                Nothing, Nothing, nombre, defecto, If(descripcion, ""), sucursal_id, CInt(acceso), If(modulo, ""))
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return defecto
    End Function

End Class
