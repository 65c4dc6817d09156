Imports MySql.Data.MySqlClient

''' <summary>A person or company (base of cliente and usuario: same id).</summary>
Public Class entidad
    Inherits dbTABLAS

    ''' <summary>
    ''' Set once the entidad row has been read; Refresh clears it, so the row is read at most once
    ''' per load.
    ''' </summary>
    Private _filaEntidadLeida As Boolean
    Private _ApeyNom As String = ""
    Private _legajo As String = ""
    Private _domicilio As String = ""
    Private _nro_documento As String = ""
    Private _cuil As String = ""
    Private _iva As String = ""
    Private _localidad_id As Integer
    Private _telefono As String = ""
    Private _celular As String = ""
    Private _cliente As cliente
    Private _lstDepositoEntidad As List(Of deposito_entidad)
    Private _lstEntidadCuenta As List(Of entidad_cuenta)

    ''' <summary>For a derived row (cliente, usuario) the entidad columns live in the entidad row with the
    ''' same id: read it once, on the first access to one of them.</summary>
    Protected Sub LeerFilaEntidad()
        ' Skips when already read, when id is 0 (nothing stored to read), or for a plain entidad,
        ' whose own row already holds these columns.
        If _filaEntidadLeida OrElse id = 0 OrElse Me.GetType Is GetType(entidad) Then Return
        ' The flag is set before the query, so any of these properties touched while Asignar fills
        ' the object returns at once instead of starting another read.
        _filaEntidadLeida = True
        ' The id is kept and put back after Asignar, so filling from the entidad row cannot leave
        ' the derived object with a different id.
        Dim miId = id
        Using cmd = Comando("SELECT * FROM entidad WHERE id = ?p0", Nothing, Nothing, miId)
            Using dr = cmd.ExecuteReader
                ' With no matching entidad row, the fields keep their defaults ("" and 0) and the
                ' flag stays set, so no new read happens until Refresh.
                If dr.Read Then Asignar(dr)
            End Using
        End Using
        id = miId
    End Sub

    Public Property ApeyNom As String
        Get
            LeerFilaEntidad()
            Return _ApeyNom
        End Get
        Set(value As String)
            ' The setter reads the row first; otherwise a later first read would overwrite the
            ' value just set with the stored one.
            LeerFilaEntidad()
            ' Nothing is stored as "", so the getters never return Nothing and callers can Trim
            ' without a check.
            _ApeyNom = If(value, "")
        End Set
    End Property

    Public Property legajo As String
        Get
            LeerFilaEntidad()
            Return _legajo
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _legajo = If(value, "")
        End Set
    End Property

    Public Property domicilio As String
        Get
            LeerFilaEntidad()
            Return _domicilio
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _domicilio = If(value, "")
        End Set
    End Property

    Public Property nro_documento As String
        Get
            LeerFilaEntidad()
            Return _nro_documento
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _nro_documento = If(value, "")
        End Set
    End Property

    Public Property cuil As String
        Get
            LeerFilaEntidad()
            Return _cuil
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _cuil = If(value, "")
        End Set
    End Property

    ''' <summary>IVA condition: "RESPONSABLE INSCRIPTO", "MONOTRIBUTO", "EXENTO", "CONSUMIDOR FINAL"...</summary>
    Public Property iva As String
        Get
            LeerFilaEntidad()
            Return _iva
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _iva = If(value, "")
        End Set
    End Property

    Public Property localidad_id As Integer
        Get
            LeerFilaEntidad()
            Return _localidad_id
        End Get
        Set(value As Integer)
            LeerFilaEntidad()
            _localidad_id = value
        End Set
    End Property

    Public Property telefono As String
        Get
            LeerFilaEntidad()
            Return _telefono
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _telefono = If(value, "")
        End Set
    End Property

    Public Property celular As String
        Get
            LeerFilaEntidad()
            Return _celular
        End Get
        Set(value As String)
            LeerFilaEntidad()
            _celular = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' Goes through ApeyNom, so it also triggers the lazy read for a derived row.
    ''' </summary>
    Public ReadOnly Property AyN As String
        Get
            Return ApeyNom
        End Get
    End Property

    ''' <summary>The phone numbers, joined.</summary>
    Public ReadOnly Property v_telefonos As String
        Get
            ' Blank numbers are dropped: telefono "123" with an empty celular gives "123", both
            ' filled give "123 / 456", and both blank give "".
            Return String.Join(" / ", {telefono, celular}.Where(Function(t) t.Trim <> ""))
        End Get
    End Property

    ''' <summary>The name of the entity's town.</summary>
    Public ReadOnly Property v_Ciudad As String
        Get
            ' Town id 0 means no town, so no query is run. The name is not cached: each read
            ' queries again.
            If localidad_id = 0 Then Return ""
            Using cmd = Comando("SELECT nombre FROM localidad WHERE id = ?p0", Nothing, Nothing, localidad_id)
                ' A missing localidad row gives Nothing from ExecuteScalar, which becomes "".
                Return If(TryCast(cmd.ExecuteScalar, String), "")
            End Using
        End Get
    End Property

    Public Property Cliente As cliente
        Get
            ' Navigates by this entidad's own id, since cliente shares it.
            Return Nav(_cliente, id)
        End Get
        Set(value As cliente)
            _cliente = value
        End Set
    End Property

    Public Property lstDepositoEntidad As List(Of deposito_entidad)
        Get
            Return Lista(_lstDepositoEntidad, "entidad_id")
        End Get
        Set(value As List(Of deposito_entidad))
            _lstDepositoEntidad = value
        End Set
    End Property

    ''' <summary>The same list as lstDepositoEntidad (uses the preloaded one when there is).</summary>
    Public Property lst_DepositoEntidad As List(Of deposito_entidad)
        Get
            ' Both names share one backing field, so a list set through either is seen by both.
            Return lstDepositoEntidad
        End Get
        Set(value As List(Of deposito_entidad))
            lstDepositoEntidad = value
        End Set
    End Property

    Public Property lstEntidadCuenta As List(Of entidad_cuenta)
        Get
            Return Lista(_lstEntidadCuenta, "entidad_id")
        End Get
        Set(value As List(Of entidad_cuenta))
            _lstEntidadCuenta = value
        End Set
    End Property

    Public Shared Function FillListByEntidadIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of entidad)
        Return ListarPorIds(Of entidad)(ids)
    End Function

    ''' <summary>Reloads the row and drops the loaded lists.</summary>
    Public Sub Refresh()
        ' The flag and the cached navigations are cleared first so that the next reads go to the
        ' database.
        _filaEntidadLeida = False
        _cliente = Nothing
        _lstDepositoEntidad = Nothing
        _lstEntidadCuenta = Nothing
        ' Llenar reloads this object's own row before LeerFilaEntidad reads the entidad columns by
        ' id. For a plain entidad, LeerFilaEntidad returns at once.
        Llenar(id)
        LeerFilaEntidad()
    End Sub

End Class
