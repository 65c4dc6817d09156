Imports MySql.Data.MySqlClient

Public Class deposito
    Inherits dbTABLAS

    Private _sector As sector

    Public Property nombre As String = ""
    Public Property descripcion As String = ""
    Public Property sector_id As Integer
    Public Property nro_deposito As Integer

    Public Property Sector As sector
        Get
            ' A sector_id of 0 gives an empty sector object, never Nothing.
            Return Nav(_sector, sector_id)
        End Get
        Set(value As sector)
            _sector = value
            If value IsNot Nothing Then sector_id = value.id
        End Set
    End Property

    ''' <summary>Name and description, as the depot combo shows it.</summary>
    Public ReadOnly Property v_NombreDesc As String
        Get
            ' A blank description shows only the name: "A" with " " gives "A", and "A" with "B"
            ' gives "A - B".
            Return If(descripcion.Trim = "", nombre, nombre & " - " & descripcion)
        End Get
    End Property

    ''' <summary>
    ''' Loads through Llenar on the given connection. An id with no row leaves the object unchanged.
    ''' </summary>
    Public Sub FillBydeposito(id As Integer, cn As MySqlConnection)
        Llenar(id, cn)
    End Sub

End Class
