''' <summary>A user. Its id is its entidad's id (entidad_id = id); the person's data (ApeyNom, ...) and
''' lstDepositoEntidad are the entidad row's, read through entidad.</summary>
Public Class usuario
    Inherits entidad

    Public Property entidad_id As Integer

    Private _entidad As entidad
    Private _lst_UsuarioRol As List(Of usuario_rol)

    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, If(entidad_id > 0, entidad_id, id))
        End Get
        Set(value As entidad)
            _entidad = value
        End Set
    End Property

    Public Property lst_UsuarioRol As List(Of usuario_rol)
        Get
            Return Lista(_lst_UsuarioRol, "usuario_id")
        End Get
        Set(value As List(Of usuario_rol))
            _lst_UsuarioRol = value
        End Set
    End Property

End Class
