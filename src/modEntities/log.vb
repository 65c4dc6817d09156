''' <summary>An audit log entry.</summary>
Public Class log
    Inherits dbTABLAS

    ''' <summary>Keys for setAdicional.</summary>
    Public Class K
        Public Const id As String = "id"
    End Class

    Public Property accion As String = ""
    Public Property tabla As String = ""
    Public Property registro_id As Integer
    Public Property log As String = ""
    Public Property usuario_id As Integer
    Public Property fechahora As Date

    Public Sub New(accion As String, tabla As String, texto As String)
        ' Chains to the full constructor with registro_id 0, for entries not tied to one record.
        Me.New(accion, tabla, 0, texto)
    End Sub

    Public Sub New(accion As String, tabla As String, registro_id As Integer, texto As String)
        Me.accion = accion
        Me.tabla = tabla
        Me.registro_id = registro_id
        Me.log = texto
        ' Reads the session user's id, so building an entry needs a session user to be set; a
        ' Nothing Usuario throws here.
        Me.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
        ' Stamps the creation time at construction, not when the entry is saved.
        Me.fechahora = ClsMain.FechaHora
    End Sub

End Class
