''' <summary>The cached lookup lists, loaded from the database on first read. Setting Instancia or a
''' list to Nothing makes the next read load it again.</summary>
Public Class ClsEnumerados

    ''' <summary>
    ''' The values follow declaration order (Publico = 0 to Sistema = 3), so reordering the members
    ''' changes their numbers.
    ''' </summary>
    Public Enum Acceso
        Publico
        Interno
        Administrador
        Sistema
    End Enum

    Public Enum PermisoDeposito
        Lectura
        Escritura
    End Enum

    ''' <summary>
    ''' The lists are instance fields, so replacing the shared instance with Nothing discards every
    ''' cached list at once.
    ''' </summary>
    Private Shared _instancia As ClsEnumerados
    Private _formas_Pago As List(Of forma_pago)
    Private _lst_Moneda As List(Of moneda)
    Private _lstPtoVta As List(Of pto_vta)
    Private _lst_Deposito As List(Of deposito)
    ''' <summary>
    ''' Derived from _lst_Deposito; resetting that list does not clear this one, so both must be
    ''' reset for it to pick up reloaded depots.
    ''' </summary>
    Private _lst_DepositoSucursal As List(Of deposito)
    Private _lst_PlanesFinanciacion As List(Of planes_financiacion)
    Private _lst_ComunicacionEstado As List(Of comunicacion_estado)
    Private _lst_Rubro As List(Of rubro)
    Private _lst_Posnet As List(Of posnet)

    Public Shared Property Instancia As ClsEnumerados
        Get
            If _instancia Is Nothing Then _instancia = New ClsEnumerados
            Return _instancia
        End Get
        Set(value As ClsEnumerados)
            _instancia = value
        End Set
    End Property

    ''' <summary>
    ''' ByRef lets each getter's own field keep the loaded list. Loading happens only while the
    ''' field is Nothing, so an empty list returned by the database stays cached and is not read
    ''' again. condicion and valor go to dbTABLAS.Listar; every getter here calls it without a
    ''' filter.
    ''' </summary>
    Private Shared Function Cargar(Of T As {dbTABLAS, New})(ByRef campo As List(Of T), Optional condicion As String = "", Optional valor As Object = Nothing) As List(Of T)
        If campo Is Nothing Then campo = dbTABLAS.Listar(Of T)(condicion, valor)
        Return campo
    End Function

    Public Property Formas_Pago As List(Of forma_pago)
        Get
            Return Cargar(_formas_Pago)
        End Get
        Set(value As List(Of forma_pago))
            _formas_Pago = value
        End Set
    End Property

    Public Property lst_Moneda As List(Of moneda)
        Get
            Return Cargar(_lst_Moneda)
        End Get
        Set(value As List(Of moneda))
            _lst_Moneda = value
        End Set
    End Property

    Public Property lstPtoVta As List(Of pto_vta)
        Get
            Return Cargar(_lstPtoVta)
        End Get
        Set(value As List(Of pto_vta))
            _lstPtoVta = value
        End Set
    End Property

    Public Property lst_Deposito As List(Of deposito)
        Get
            Return Cargar(_lst_Deposito)
        End Get
        Set(value As List(Of deposito))
            _lst_Deposito = value
        End Set
    End Property

    ''' <summary>The depots of the session's branch: the same instances as lst_Deposito.</summary>
    Public Property lst_DepositoSucursal As List(Of deposito)
        Get
            ' Filtered once by the session's Sucursal.id, which needs ClsVariablesSesion.Iniciar
            ' to have run; otherwise it filters on the empty sucursal the session creates. A later
            ' change of branch is not seen until this list is set to Nothing.
            If _lst_DepositoSucursal Is Nothing Then _lst_DepositoSucursal = lst_Deposito.FindAll(Function(d) d.Sector.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id)
            Return _lst_DepositoSucursal
        End Get
        Set(value As List(Of deposito))
            _lst_DepositoSucursal = value
        End Set
    End Property

    Public Property lst_PlanesFinanciacion As List(Of planes_financiacion)
        Get
            Return Cargar(_lst_PlanesFinanciacion)
        End Get
        Set(value As List(Of planes_financiacion))
            _lst_PlanesFinanciacion = value
        End Set
    End Property

    Public Property lst_ComunicacionEstado As List(Of comunicacion_estado)
        Get
            Return Cargar(_lst_ComunicacionEstado)
        End Get
        Set(value As List(Of comunicacion_estado))
            _lst_ComunicacionEstado = value
        End Set
    End Property

    Public Property lst_Rubro As List(Of rubro)
        Get
            Return Cargar(_lst_Rubro)
        End Get
        Set(value As List(Of rubro))
            _lst_Rubro = value
        End Set
    End Property

    Public Property lst_Posnet As List(Of posnet)
        Get
            Return Cargar(_lst_Posnet)
        End Get
        Set(value As List(Of posnet))
            _lst_Posnet = value
        End Set
    End Property

End Class
