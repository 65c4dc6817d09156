Imports System.Configuration
Imports MySql.Data.MySqlClient

''' <summary>The session: one open connection for the program, its current transaction, the user and the branch.</summary>
Public Class ClsVariablesSesion

    Private Shared _instancia As ClsVariablesSesion
    Private _conn As MySqlConnection
    Private _trn As MySqlTransaction
    Private _usuario As usuario
    Private _sucursal As sucursal
    ' MySqlTransaction keeps its connection after Commit/Rollback; its private open flag tells.
    Private Shared ReadOnly _abierta As Reflection.FieldInfo = GetType(MySqlTransaction).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).FirstOrDefault(Function(f) f.FieldType Is GetType(Boolean) AndAlso f.Name.ToLower.Contains("open"))

    Public Shared Property Instancia As ClsVariablesSesion
        Get
            If _instancia Is Nothing Then _instancia = New ClsVariablesSesion
            Return _instancia
        End Get
        Set(value As ClsVariablesSesion)
            _instancia = value
        End Set
    End Property

    ''' <summary>The connection string; by default the one named "erp" in the program's config.</summary>
    Public Property CadenaConexion As String = ConfigurationManager.ConnectionStrings("erp")?.ConnectionString

    Public ReadOnly Property getConn As MySqlConnection
        Get
            If _conn Is Nothing Then _conn = New MySqlConnection(CadenaConexion)
            If _conn.State <> ConnectionState.Open Then _conn.Open()
            Return _conn
        End Get
    End Property

    ''' <summary>The open transaction, or Nothing once it was committed or rolled back.</summary>
    Public ReadOnly Property getTrn As MySqlTransaction
        Get
            If _trn IsNot Nothing AndAlso (_trn.Connection Is Nothing OrElse (_abierta IsNot Nothing AndAlso Not CBool(_abierta.GetValue(_trn)))) Then _trn = Nothing
            Return _trn
        End Get
    End Property

    Public Sub IniciarTrn()
        If getTrn IsNot Nothing Then _trn.Rollback()
        _trn = getConn.BeginTransaction
    End Sub

    ''' <summary>Loads the logged-in user and branch; by default the ids in the program's config.</summary>
    Public Sub Iniciar(Optional usuario_id As Integer = 0, Optional sucursal_id As Integer = 0)
        If usuario_id = 0 Then usuario_id = CInt(ConfigurationManager.AppSettings("usuario_id"))
        If sucursal_id = 0 Then sucursal_id = CInt(ConfigurationManager.AppSettings("sucursal_id"))
        _usuario = New usuario
        _usuario.Llenar(usuario_id)
        _sucursal = New sucursal
        _sucursal.Llenar(sucursal_id)
    End Sub

    Public Property Usuario As usuario
        Get
            If _usuario Is Nothing Then _usuario = New usuario
            Return _usuario
        End Get
        Set(value As usuario)
            _usuario = value
        End Set
    End Property

    Public Property Sucursal As sucursal
        Get
            If _sucursal Is Nothing Then _sucursal = New sucursal
            Return _sucursal
        End Get
        Set(value As sucursal)
            _sucursal = value
        End Set
    End Property

    Public ReadOnly Property Empresa As empresa
        Get
            Return Sucursal.Empresa
        End Get
    End Property

    Public ReadOnly Property FechaHora As Date
        Get
            Return Date.Now
        End Get
    End Property

End Class
