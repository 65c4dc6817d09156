''' <summary>
''' Holds a named link to a tarjeta: Tarjeta reads through Nav with tarjeta_id, and setting a card
''' copies its id, while Nothing leaves tarjeta_id as it was.
''' </summary>
Public Class tarjeta_cobro
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property tarjeta_id As Integer

    Private _tarjeta As tarjeta

    Public Property Tarjeta As tarjeta
        Get
            Return Nav(_tarjeta, tarjeta_id)
        End Get
        Set(value As tarjeta)
            _tarjeta = value
            If value IsNot Nothing Then tarjeta_id = value.id
        End Set
    End Property

End Class
