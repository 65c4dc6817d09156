Imports MySql.Data.MySqlClient

''' <summary>A depot an entity (a seller) works with, and its permission there: "LECTURA" or
''' "ESCRITURA" (writing includes reading); empty when permissions are not used.</summary>
Public Class deposito_entidad
    Inherits dbTABLAS

    Private _deposito As deposito

    Public Property entidad_id As Integer
    Public Property deposito_id As Integer
    Public Property permiso As String = ""

    Public Property Deposito As deposito
        Get
            Return Nav(_deposito, deposito_id)
        End Get
        Set(value As deposito)
            _deposito = value
            If value IsNot Nothing Then deposito_id = value.id
        End Set
    End Property

    Private Function Permite(p As ClsEnumerados.PermisoDeposito) As Boolean
        Dim tiene = permiso.Trim.ToUpper
        Return tiene = "ESCRITURA" OrElse (p = ClsEnumerados.PermisoDeposito.Lectura AndAlso tiene = "LECTURA")
    End Function

    Public Shared Function FillListByEntidadIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of deposito_entidad)
        Return ListarPorIds(Of deposito_entidad)(ids, "entidad_id")
    End Function

    ''' <summary>True when depot permissions are in use (some link names one), so the depots offered
    ''' must be filtered by permission.</summary>
    Public Shared Function FiltrarPermisoDepositos(p As ClsEnumerados.PermisoDeposito) As Boolean
        Using cmd = Comando("SELECT COUNT(*) FROM deposito_entidad WHERE permiso <> ''", Nothing, Nothing)
            Return Convert.ToInt32(cmd.ExecuteScalar) > 0
        End Using
    End Function

    ''' <summary>The depots of the list where the user has permission p.</summary>
    Public Shared Function DepositosFiltrados(lista As List(Of deposito), p As ClsEnumerados.PermisoDeposito, usuario_id As Integer) As List(Of deposito)
        Dim permitidos = Listar(Of deposito_entidad)("entidad_id = ?p0", usuario_id).Where(Function(de) de.Permite(p)).Select(Function(de) de.deposito_id).ToList
        Return lista.FindAll(Function(d) permitidos.Contains(d.id))
    End Function

End Class
