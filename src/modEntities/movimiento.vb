Imports MySql.Data.MySqlClient

''' <summary>A stock movement of a serialized unit (producto_stk) into or out of a depot.</summary>
Public Class movimiento
    Inherits dbTABLAS

    Public Property fechahora As Date
    Public Property estado As String = ""
    Public Property producto_stk_id As Integer
    Public Property deposito_id As Integer
    Public Property usuario_id As Integer
    Public Property factura_id As Integer
    Public Property orden_linea_id As Integer
    Public Property remito_id As Integer
    Public Property prefactura_id As Integer
    Public Property movimiento_estado_id As Integer
    Public Property propio As Boolean

    ''' <summary>The depot: the instance cached in ClsEnumerados.lst_Deposito (an empty one when unknown).</summary>
    Public ReadOnly Property Deposito As deposito
        Get
            Dim d = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = deposito_id)
            If d Is Nothing Then d = New deposito
            Return d
        End Get
    End Property

    Private _Prefactura As prefactura
    ''' <summary>The pre-invoice of prefactura_id; the owner list may set its own instance here.</summary>
    Public Property Prefactura As prefactura
        Get
            Return Nav(_Prefactura, prefactura_id)
        End Get
        Set(value As prefactura)
            _Prefactura = value
        End Set
    End Property

    ''' <summary>The line of the same pre-invoice for the same stock unit (an empty line when none).</summary>
    Public ReadOnly Property Prefactura_linea As prefactura_linea
        Get
            Dim l = Prefactura.lst_PrefacturaLinea.Find(Function(x) x.producto_stk_id = producto_stk_id)
            If l Is Nothing Then l = New prefactura_linea
            Return l
        End Get
    End Property

    Public Shadows Function Clone() As movimiento
        Return CType(MyBase.Clone, movimiento)
    End Function

    ''' <summary>Moves the stored fechahora one second later, so this movement sorts after one written in the same second.</summary>
    Public Sub IncrementarSegundos(cn As MySqlConnection, tr As MySqlTransaction)
        Using cmd = Comando("UPDATE movimiento SET fechahora = DATE_ADD(fechahora, INTERVAL 1 SECOND) WHERE id = ?p0", cn, tr, id)
            cmd.ExecuteNonQuery()
        End Using
        If fechahora <> Date.MinValue Then fechahora = fechahora.AddSeconds(1)
    End Sub

    ''' <summary>The movements of these stock units, oldest first.</summary>
    Public Shared Function FillListByProductoStkIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of movimiento)
        If ids Is Nothing OrElse ids.Count = 0 Then Return New List(Of movimiento)
        Dim valores As New List(Of Object)
        Return Listar(Of movimiento)("producto_stk_id IN (" & Marcadores(ids.Distinct, valores) & ") ORDER BY fechahora, id", valores.ToArray)
    End Function

    Public Function FillDataByArrayproducto_stk(ids As List(Of Integer), cn As MySqlConnection) As List(Of movimiento)
        Return FillListByProductoStkIds(ids, cn)
    End Function

End Class
