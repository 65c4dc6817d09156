Imports MySql.Data.MySqlClient

''' <summary>A product. producto_calculo rows hold its sale price and VAT % per empresa and date.</summary>
Public Class producto
    Inherits dbTABLAS

    Public Overridable Property descripcion As String = ""
    Public Overridable Property cod_bar As String = ""
    Public Property es_producto_stk As Boolean

    Private _lstProductoCalculo As List(Of producto_calculo)
    Private _lst_PropiedadProducto As List(Of propiedad_producto)
    Private _lst_Foto As List(Of producto_foto)
    Private _combo As combo

    ''' <summary>The id of the product row (a producto_stk answers its producto_id).</summary>
    Protected Overridable ReadOnly Property IdProducto As Integer
        Get
            Return id
        End Get
    End Property

    Private Function ListaDelProducto(Of T As {dbTABLAS, New})(ByRef campo As List(Of T)) As List(Of T)
        If campo Is Nothing Then campo = If(IdProducto > 0, Listar(Of T)("producto_id = ?p0", IdProducto), New List(Of T))
        Return campo
    End Function

    Public Property lstProductoCalculo As List(Of producto_calculo)
        Get
            Return ListaDelProducto(_lstProductoCalculo)
        End Get
        Set(value As List(Of producto_calculo))
            _lstProductoCalculo = value
        End Set
    End Property

    Public Property lst_PropiedadProducto As List(Of propiedad_producto)
        Get
            Return ListaDelProducto(_lst_PropiedadProducto)
        End Get
        Set(value As List(Of propiedad_producto))
            _lst_PropiedadProducto = value
        End Set
    End Property

    Public Property lst_Foto As List(Of producto_foto)
        Get
            Return ListaDelProducto(_lst_Foto)
        End Get
        Set(value As List(Of producto_foto))
            _lst_Foto = value
        End Set
    End Property

    ''' <summary>The product's combo (its first combo row); an empty combo when it has none.</summary>
    Public Property Combo As combo
        Get
            If _combo Is Nothing Then _combo = If(ListaDelProducto(Of combo)(Nothing).FirstOrDefault, New combo)
            Return _combo
        End Get
        Set(value As combo)
            _combo = value
        End Set
    End Property

    Public ReadOnly Property v_EsCombo As Boolean
        Get
            Return Combo.id > 0
        End Get
    End Property

    Public ReadOnly Property vCodDesc As String
        Get
            Return (cod_bar.Trim & " " & descripcion.Trim).Trim
        End Get
    End Property

    ''' <summary>The VAT kind kept in the adicionales (key tipo_iva), e.g. "GRAVADO", "EXENTO".</summary>
    Public ReadOnly Property vTipoIvaAdic As String
        Get
            Return getAdicional("tipo_iva")
        End Get
    End Property

#Region "Precio e IVA"
    ''' <summary>The producto_calculo row in force: of the session's empresa (or of none, empresa_id 0) when
    ''' empresa_id is 0, dated on or before fecha (today when not given); the latest one.</summary>
    Private Shared Function CalculoVigente(calc As List(Of producto_calculo), empresa_id As Integer, fecha As Date) As producto_calculo
        If calc Is Nothing Then Return Nothing
        If empresa_id = 0 Then empresa_id = ClsVariablesSesion.Instancia.Empresa.id
        If fecha = Date.MinValue Then fecha = ClsMain.FechaHoy
        Return calc.Where(Function(c) (c.empresa_id = empresa_id OrElse c.empresa_id = 0) AndAlso c.fecha.Date <= fecha.Date) _
                   .OrderByDescending(Function(c) c.fecha).ThenByDescending(Function(c) c.empresa_id).ThenByDescending(Function(c) c.id).FirstOrDefault
    End Function

    ''' <summary>The sale price in force for the session's empresa (the same for every client: the rows
    ''' carry no client price list). 0 when the product has no row in force.</summary>
    Public Function ObtenerPrecioVtaCliente(calc As List(Of producto_calculo), cli As cliente) As Decimal
        Dim c = CalculoVigente(calc, 0, Date.MinValue)
        Return If(c Is Nothing, 0D, c.precio_vta)
    End Function

    ''' <summary>The VAT % in force. Callers pass (calc, True, 0, Date.MinValue, 0, 0): empresa_id 0 is the
    ''' session's and fecha MinValue is today; with vigente False the latest row of any date counts.
    ''' sucursal_id and lista_id are accepted for the callers' shape: the rows are per empresa only.</summary>
    Public Function ObtenerIVA(calc As List(Of producto_calculo), Optional vigente As Boolean = True, Optional empresa_id As Integer = 0,
                               Optional fecha As Date = Nothing, Optional sucursal_id As Integer = 0, Optional lista_id As Integer = 0) As Decimal
        Dim c = CalculoVigente(calc, empresa_id, If(vigente, fecha, Date.MaxValue))
        Return If(c Is Nothing, 0D, c.iva)
    End Function
#End Region

#Region "Listas"
    Public Shared Function GetByid(ids As List(Of Integer), cn As MySqlConnection) As List(Of producto)
        Return ListarPorIds(Of producto)(ids)
    End Function

    Public Shared Function FillListByIds(ids As List(Of Integer), cn As MySqlConnection, Optional tr As MySqlTransaction = Nothing) As List(Of producto)
        Return ListarPorIds(Of producto)(ids)
    End Function

    ''' <summary>The products with these ids: Item1 by id, Item2 as a list.</summary>
    Public Function FillByArray(ids As List(Of Integer), cn As MySqlConnection) As Tuple(Of Dictionary(Of Integer, producto), List(Of producto))
        Dim lista = ListarPorIds(Of producto)(ids)
        Return Tuple.Create(lista.ToDictionary(Function(p) p.id), lista)
    End Function
#End Region

End Class
