Imports modEntities
''' <summary>Looks up stock units (producto_stk) in a depot.</summary>
Public Class ClsProductoStkExt

    Private _producto_Stk As producto_stk
    Private _productosStk_Buscados As List(Of producto_stk)

    ''' <summary>The unit found by BuscarProductoStk; an empty one (id 0) when none was.</summary>
    Public Property Producto_Stk As producto_stk
        Get
            If _producto_Stk Is Nothing Then _producto_Stk = New producto_stk
            Return _producto_Stk
        End Get
        Set(value As producto_stk)
            _producto_Stk = value
        End Set
    End Property

    ''' <summary>The units found by the searches of this object.</summary>
    Public Property ProductosStk_Buscados As List(Of producto_stk)
        Get
            If _productosStk_Buscados Is Nothing Then _productosStk_Buscados = New List(Of producto_stk)
            Return _productosStk_Buscados
        End Get
        Set(value As List(Of producto_stk))
            _productosStk_Buscados = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the unit with this id. It is found (Producto_Stk.id > 0) only when it is in stock in the
    ''' depot (any depot when deposito is Nothing); then it is also added to ProductosStk_Buscados and to lst.
    ''' </summary>
    Public Sub BuscarProductoStk(id As Integer, lst As List(Of producto_stk), deposito As Object, incluirSinStock As Boolean, filtro As Object)
        Producto_Stk = Nothing
        If id <= 0 Then Return
        Dim deposito_id = IdDeposito(deposito)
        If Not incluirSinStock AndAlso Not producto_stk.IdsEnStock(New List(Of Integer) From {id}, deposito_id).Contains(id) Then Return

        Dim ps = dbTABLAS.ListarPorIds(Of producto_stk)({id}).FirstOrDefault
        If ps Is Nothing Then Return
        Producto_Stk = ps
        If Not ProductosStk_Buscados.Exists(Function(x) x.id = ps.id) Then ProductosStk_Buscados.Add(ps)
        If lst IsNot Nothing AndAlso Not lst.Contains(ps) Then lst.Add(ps)
    End Sub

    ''' <summary>The units of the product in stock now in the depot (any depot when deposito_id is 0), each
    ''' with its .disponible.</summary>
    Public Function getStockActualProducto(producto_id As Object, deposito_id As Integer) As List(Of producto_stk)
        Dim idProducto As Integer = 0
        If producto_id IsNot Nothing AndAlso Not IsDBNull(producto_id) Then idProducto = CInt(producto_id)
        If idProducto <= 0 Then Return New List(Of producto_stk)

        Dim ids As New List(Of Integer)
        Using cmd = dbTABLAS.Comando("SELECT id FROM producto_stk WHERE producto_id = ?p0 AND NOT vendido", Nothing, Nothing, idProducto)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    ids.Add(Convert.ToInt32(dr(0)))
                End While
            End Using
        End Using
        Dim lista = dbTABLAS.ListarPorIds(Of producto_stk)(producto_stk.IdsEnStock(ids, deposito_id))
        Return lista.OrderBy(Function(p) p.id).ToList
    End Function

    ''' <summary>The id of a deposito passed as Object (a deposito or a number); 0 when none.</summary>
    Friend Shared Function IdDeposito(deposito As Object) As Integer
        If deposito Is Nothing OrElse IsDBNull(deposito) Then Return 0
        If TypeOf deposito Is deposito Then Return DirectCast(deposito, deposito).id
        If IsNumeric(deposito) Then Return CInt(deposito)
        Return 0
    End Function

End Class
