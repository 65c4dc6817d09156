''' <summary>
''' One line of a communication: observations with a date and time, the entity and user involved, a
''' motivo id and a valoracion. Comunicacion, Entidad and Usuario load by their ids through Nav.
''' lst_Tarea lists the tarea rows whose comunicacion_linea_id is this line's id.
''' </summary>
Public Class comunicacion_linea
    Inherits dbTABLAS

    Private _comunicacion As comunicacion
    Private _entidad As entidad
    Private _usuario As usuario
    Private _lst_Tarea As List(Of tarea)

    Public Property comunicacion_id As Integer
    Public Property observaciones As String = ""
    Public Property fechahora As Date
    Public Property entidad_id As Integer
    Public Property usuario_id As Integer
    Public Property motivo_id As Integer
    Public Property valoracion As String = ""

    Public Property Comunicacion As comunicacion
        Get
            Return Nav(_comunicacion, comunicacion_id)
        End Get
        Set(value As comunicacion)
            _comunicacion = value
            ' The id is copied only when the communication already has one, so an unsaved
            ' communication can be attached without resetting comunicacion_id. While
            ' comunicacion_id is 0, the getter keeps returning that object.
            If value IsNot Nothing AndAlso value.id > 0 Then comunicacion_id = value.id
        End Set
    End Property

    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, entidad_id)
        End Get
        Set(value As entidad)
            _entidad = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

    Public Property Usuario As usuario
        Get
            Return Nav(_usuario, usuario_id)
        End Get
        Set(value As usuario)
            _usuario = value
            If value IsNot Nothing Then usuario_id = value.id
        End Set
    End Property

    Public Property lst_Tarea As List(Of tarea)
        Get
            Return Lista(_lst_Tarea, "comunicacion_linea_id")
        End Get
        Set(value As List(Of tarea))
            _lst_Tarea = value
        End Set
    End Property

End Class
