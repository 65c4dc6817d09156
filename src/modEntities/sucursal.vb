''' <summary>
''' A branch with its number and name, tied to an empresa by empresa_id; Empresa and
''' lst_UsuarioSucursal are read through the inherited Nav and Lista helpers and cached in private
''' fields.
''' </summary>
Public Class sucursal
    Inherits dbTABLAS

    Public Property nro As Integer
    Public Property nombre As String = ""
    Public Property empresa_id As Integer

    Private _empresa As empresa
    Private _lst_UsuarioSucursal As List(Of usuario_sucursal)

    Public Property Empresa As empresa
        Get
            Return Nav(_empresa, empresa_id)
        End Get
        Set(value As empresa)
            _empresa = value
            ' Assigning an empresa also copies its id into empresa_id; assigning Nothing leaves
            ' empresa_id as it was.
            If value IsNot Nothing Then empresa_id = value.id
        End Set
    End Property

    Public Property lst_UsuarioSucursal As List(Of usuario_sucursal)
        Get
            Return Lista(_lst_UsuarioSucursal, "sucursal_id")
        End Get
        Set(value As List(Of usuario_sucursal))
            _lst_UsuarioSucursal = value
        End Set
    End Property

End Class
