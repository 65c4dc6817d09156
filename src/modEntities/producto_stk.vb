Imports MySql.Data.MySqlClient

''' <summary>A serialized stock unit of a producto. Its id is its own; its product is producto_id, and the
''' product's data (descripcion, cod_bar, ...) are read through that row. The unit is in stock when its
''' last movement is of an INGRESO-type state and it is not vendido; its depot is that movement's.</summary>
Public Class producto_stk
    Inherits producto

    Public Property producto_id As Integer
    Public Property rubro_id As Integer
    Public Property precio As Decimal
    Public Property costo As Decimal
    Public Property utilidad As Decimal
    Public Property iva As Decimal
    Public Property vendido As Boolean
    Public Property propio As Boolean
    Public Property conciliado As Boolean
    Public Property suntuario As Boolean
    ''' <summary>0 = none (stored as NULL by the batch update).</summary>
    Public Property factura_linea_id As Integer
    Public Property proveedor_id As Integer

    Private _producto As producto
    Private _lst_Movimiento As List(Of movimiento)
    Private _lst_CostoMaterial As List(Of costo_material)
    Private Shared _tipoEstado As Dictionary(Of Integer, String)

    Protected Overrides ReadOnly Property IdProducto As Integer
        Get
            Return producto_id
        End Get
    End Property

    Public Property Producto As producto
        Get
            Return Nav(_producto, producto_id)
        End Get
        Set(value As producto)
            _producto = value
            If value IsNot Nothing Then producto_id = value.id
        End Set
    End Property

    Public Overrides Property descripcion As String
        Get
            Return Producto.descripcion
        End Get
        Set(value As String)
            Producto.descripcion = value
        End Set
    End Property

    Public Overrides Property cod_bar As String
        Get
            Return Producto.cod_bar
        End Get
        Set(value As String)
            Producto.cod_bar = value
        End Set
    End Property

    ''' <summary>The unit's movements; set to Nothing, the next read loads them again.</summary>
    Public Property lst_Movimiento As List(Of movimiento)
        Get
            Return Lista(_lst_Movimiento, "producto_stk_id")
        End Get
        Set(value As List(Of movimiento))
            _lst_Movimiento = value
        End Set
    End Property

    Public Property lst_CostoMaterial As List(Of costo_material)
        Get
            Return Lista(_lst_CostoMaterial, "producto_stk_id")
        End Get
        Set(value As List(Of costo_material))
            _lst_CostoMaterial = value
        End Set
    End Property

#Region "Stock"
    ''' <summary>True when the movement state is of tipo INGRESO (the states are cached; an unknown id reloads them).</summary>
    Private Shared Function EsIngreso(movimiento_estado_id As Integer) As Boolean
        If _tipoEstado Is Nothing OrElse Not _tipoEstado.ContainsKey(movimiento_estado_id) Then
            _tipoEstado = Listar(Of movimiento_estado)("").ToDictionary(Function(e) e.id, Function(e) e.tipo)
        End If
        Dim tipo As String = Nothing
        Return _tipoEstado.TryGetValue(movimiento_estado_id, tipo) AndAlso tipo.Trim.ToUpper = "INGRESO"
    End Function

    ''' <summary>The last movement (by fechahora, then id) of lst_Movimiento; an empty one when there is none.</summary>
    Public ReadOnly Property vUltimoMovimiento As movimiento
        Get
            Return If(lst_Movimiento.OrderBy(Function(m) m.fechahora).ThenBy(Function(m) m.id).LastOrDefault, New movimiento)
        End Get
    End Property

    Public ReadOnly Property vUltimoDeposito As deposito
        Get
            Return vUltimoMovimiento.Deposito
        End Get
    End Property

    ''' <summary>The depot the unit is in: that of its last movement (0 when it has none).</summary>
    Public ReadOnly Property v_deposito_id As Integer
        Get
            Return vUltimoMovimiento.deposito_id
        End Get
    End Property

    ''' <summary>1 when the loaded movements show the unit in stock and it is not sold, else 0.</summary>
    Public ReadOnly Property cantidad As Decimal
        Get
            If id = 0 OrElse vendido Then Return 0
            Dim ultimo = vUltimoMovimiento
            Return If(ultimo.id > 0 AndAlso EsIngreso(ultimo.movimiento_estado_id), 1D, 0D)
        End Get
    End Property

    Public ReadOnly Property disponible As Decimal
        Get
            Return cantidad
        End Get
    End Property

    Public ReadOnly Property cantidadEnStock As Decimal
        Get
            Return cantidad
        End Get
    End Property

    ''' <summary>What taking the unit needs from stock: nothing when it is already sold, else the unit.</summary>
    Public ReadOnly Property cantidadAVender As Decimal
        Get
            Return If(vendido, 0D, 1D)
        End Get
    End Property

    ''' <summary>Asks the database (inside the session's transaction): is the unit in stock in this depot
    ''' (any depot when deposito_id is 0)?</summary>
    Public Function isStock(deposito_id As Integer) As Boolean
        Return id > 0 AndAlso IdsEnStock(New List(Of Integer) From {id}, deposito_id).Contains(id)
    End Function

    Public Function isStock(dep As deposito) As Boolean
        Return isStock(If(dep Is Nothing, 0, dep.id))
    End Function

    Public Function get_isStock(dep As deposito) As Boolean
        Return isStock(dep)
    End Function

    ''' <summary>Of these units, those in stock now in the depot (any depot when deposito_id is 0): not sold,
    ''' and whose last movement is of an INGRESO-type state (into that depot).</summary>
    Public Shared Function IdsEnStock(ids As List(Of Integer), Optional deposito_id As Integer = 0) As IEnumerable(Of Integer)
        Dim res As New List(Of Integer)
        If ids Is Nothing OrElse ids.Count = 0 Then Return res
        Dim valores As New List(Of Object) From {deposito_id}
        Dim sql = "SELECT ps.id FROM producto_stk ps" &
                  " JOIN movimiento m ON m.id = (SELECT m2.id FROM movimiento m2 WHERE m2.producto_stk_id = ps.id ORDER BY m2.fechahora DESC, m2.id DESC LIMIT 1)" &
                  " JOIN movimiento_estado me ON me.id = m.movimiento_estado_id" &
                  " WHERE ps.id IN (" & Marcadores(ids.Distinct, valores) & ") AND NOT ps.vendido AND UPPER(me.tipo) = 'INGRESO'" &
                  If(deposito_id > 0, " AND m.deposito_id = ?p0", "")
        Using cmd = Comando(sql, Nothing, Nothing, valores.ToArray)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    res.Add(Convert.ToInt32(dr(0)))
                End While
            End Using
        End Using
        Return res
    End Function
#End Region

    Public ReadOnly Property v_CodigoBarra As String
        Get
            Return cod_bar
        End Get
    End Property

#Region "Listas"
    Public Shared Shadows Function FillListByIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of producto_stk)
        Return ListarPorIds(Of producto_stk)(ids)
    End Function

    Public Shared Function GetByProductoStkIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of producto_stk)
        Return ListarPorIds(Of producto_stk)(ids)
    End Function

    ''' <summary>The units with these ids: Item1 by id, Item2 as a list.</summary>
    Public Shadows Function FillByArray(ids As List(Of Integer), cn As MySqlConnection) As Tuple(Of Dictionary(Of Integer, producto_stk), List(Of producto_stk))
        Dim lista = ListarPorIds(Of producto_stk)(ids)
        Return Tuple.Create(lista.ToDictionary(Function(p) p.id), lista)
    End Function
#End Region

End Class
