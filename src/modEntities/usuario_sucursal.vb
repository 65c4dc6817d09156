''' <summary>
''' Joins a usuario to a sucursal by ids; Usuario reads through Nav with usuario_id, setting a user
''' copies its id, and v_ApeyNom is read through Usuario.
''' </summary>
Public Class usuario_sucursal
    Inherits dbTABLAS

    Public Property usuario_id As Integer
    Public Property sucursal_id As Integer

    Private _usuario As usuario

    Public Property Usuario As usuario
        Get
            Return Nav(_usuario, usuario_id)
        End Get
        Set(value As usuario)
            _usuario = value
            If value IsNot Nothing Then usuario_id = value.id
        End Set
    End Property

    Public ReadOnly Property v_ApeyNom As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

End Class
