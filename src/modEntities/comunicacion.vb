''' <summary>
''' A communication with an entity, filed under a category and a state by id. Entidad loads through
''' Nav, and setting it also sets entidad_id.
''' </summary>
Public Class comunicacion
    Inherits dbTABLAS

    Private _entidad As entidad

    Public Property comunicacion_cat_id As Integer
    Public Property comunicacion_estado_id As Integer
    Public Property entidad_id As Integer

    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, entidad_id)
        End Get
        Set(value As entidad)
            _entidad = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

End Class
