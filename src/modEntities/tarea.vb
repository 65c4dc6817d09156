''' <summary>A task.</summary>
Public Class tarea
    Inherits dbTABLAS

    Public Property fecha_hora As Date
    Public Property fecha_hora_fin As Date
    Public Property fecha_hora_tarea As Date
    Public Property telefono_contacto As String = ""
    Public Property entidad_id As Integer
    Public Property descripcion As String = ""
    Public Property comunicacion_linea_id As Integer
    Public Property usuario_id_registro As Integer
    Public Property usuario_id_responsable As Integer
    Public Property tarea_categoria_id As Integer
    Public Property estado As String = ""

    Private _entidad As entidad

    Public Property Entidad As entidad
        Get
            ' Reads through the inherited Nav, passing the cached field and entidad_id.
            Return Nav(_entidad, entidad_id)
        End Get
        Set(value As entidad)
            _entidad = value
            ' Assigning an entidad copies its id into entidad_id so the two stay in step;
            ' assigning Nothing clears only the cached object and leaves entidad_id unchanged.
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

End Class
