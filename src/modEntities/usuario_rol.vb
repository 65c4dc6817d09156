''' <summary>
''' Joins a usuario to a rol by ids; setting Rol copies the role's id into rol_id, while Nothing
''' keeps the old id.
''' </summary>
Public Class usuario_rol
    Inherits dbTABLAS

    Public Property usuario_id As Integer
    Public Property rol_id As Integer

    Private _rol As rol

    Public Property Rol As rol
        Get
            Return Nav(_rol, rol_id)
        End Get
        Set(value As rol)
            _rol = value
            If value IsNot Nothing Then rol_id = value.id
        End Set
    End Property

End Class
