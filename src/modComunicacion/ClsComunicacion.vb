Imports modEntities

''' <summary>A communication with a customer and its line, saved together.</summary>
Public Class ClsComunicacion
    Inherits ClsMain

    Private ReadOnly sesion As ClsVariablesSesion
    Private _comunicacion As comunicacion
    Private _comunicacion_linea As comunicacion_linea

    Public Sub New(sesion As ClsVariablesSesion)
        Me.sesion = sesion
    End Sub

    ''' <summary>Lazy; set to Nothing to start a new communication (its line starts anew too).</summary>
    Public Property Comunicacion As comunicacion
        Get
            If _comunicacion Is Nothing Then _comunicacion = New comunicacion
            Return _comunicacion
        End Get
        Set(value As comunicacion)
            _comunicacion = value
            If value Is Nothing Then _comunicacion_linea = Nothing
        End Set
    End Property

    Public Property Comunicacion_linea As comunicacion_linea
        Get
            If _comunicacion_linea Is Nothing Then _comunicacion_linea = New comunicacion_linea With {.Comunicacion = Comunicacion}
            Return _comunicacion_linea
        End Get
        Set(value As comunicacion_linea)
            _comunicacion_linea = value
        End Set
    End Property

    ''' <summary>Saves the communication and then its line, in the session's transaction. With comunicacion_id
    ''' above 0 the line is added to that existing communication instead.</summary>
    Public Sub PersistirComunicacion(comunicacion_id As Integer)
        With Comunicacion_linea
            If comunicacion_id > 0 Then
                .comunicacion_id = comunicacion_id
            Else
                Dim com = .Comunicacion
                ' A new one stays "N": after a rolled-back save the invoice screen clears its ids.
                If com.id = 0 Then com.Insert(getConn, gettrn) : com.EstadoFila = "N"c Else com.Update(getConn, gettrn)
                .comunicacion_id = com.id
            End If
            If .fechahora = Date.MinValue Then .fechahora = sesion.FechaHora
            If .id = 0 Then .Insert(getConn, gettrn) Else .Update(getConn, gettrn)
        End With
    End Sub

End Class
