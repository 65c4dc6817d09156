Imports MySql.Data.MySqlClient
Imports modEntities

''' <summary>Saves a card batch (lote).</summary>
Public Class ClsLote

    Private _lote As lote

    Public Property Lote As lote
        Get
            If _lote Is Nothing Then _lote = New lote
            Return _lote
        End Get
        Set(value As lote)
            _lote = value
        End Set
    End Property

    ''' <summary>Inserts the batch (when it has no id yet), which sets Lote.id.</summary>
    Public Sub PersistirLote(cn As MySqlConnection, tr As MySqlTransaction)
        If Lote.id = 0 Then Lote.Insert(cn, tr)
    End Sub

End Class
