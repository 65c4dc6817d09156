Imports MySql.Data.MySqlClient

''' <summary>Base of the business classes: they all work on the session's connection and transaction.</summary>
Public Class ClsMain

    ''' <summary>
    ''' Shared, and read from the machine clock on every read; nothing is cached.
    ''' </summary>
    Public Shared ReadOnly Property FechaHoy As Date
        Get
            Return Date.Today
        End Get
    End Property

    Public Shared ReadOnly Property FechaHora As Date
        Get
            Return Date.Now
        End Get
    End Property

    ''' <summary>
    ''' Every business class shares the session's single connection, which is opened on read if it
    ''' is closed.
    ''' </summary>
    Public ReadOnly Property getConn As MySqlConnection
        Get
            Return ClsVariablesSesion.Instancia.getConn
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no transaction is open.
    ''' </summary>
    Public ReadOnly Property gettrn As MySqlTransaction
        Get
            Return ClsVariablesSesion.Instancia.getTrn
        End Get
    End Property

    ''' <summary>
    ''' Rolls back any transaction still open before starting a new one.
    ''' </summary>
    Public Sub IniciarTrn()
        ClsVariablesSesion.Instancia.IniciarTrn()
    End Sub

End Class
