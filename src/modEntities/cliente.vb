Imports MySql.Data.MySqlClient

''' <summary>A customer. Its id is its entidad's id (entidad_id = id); the entidad columns
''' (ApeyNom, iva, domicilio...) are read from that row.</summary>
Public Class cliente
    Inherits entidad

    Private _entidad As entidad
    Private _lst_Cliente_sucursal As List(Of cliente_sucursal)
    Private _lst_ClienteClienteCat As List(Of cliente_cliente_cat)

    Public Property entidad_id As Integer
    ''' <summary>The seller assigned to the client.</summary>
    Public Property usuario_id As Integer
    ' The sales block of a customer (ClsCliente.EstaBloqueado).
    Public Property bloqueado As Boolean
    Public Property motivo_bloqueo As String = ""

    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, If(entidad_id > 0, entidad_id, id))
        End Get
        Set(value As entidad)
            _entidad = value
        End Set
    End Property

    Public Property lst_Cliente_sucursal As List(Of cliente_sucursal)
        Get
            Return Lista(_lst_Cliente_sucursal, "cliente_id")
        End Get
        Set(value As List(Of cliente_sucursal))
            _lst_Cliente_sucursal = value
        End Set
    End Property

    Public Property lst_ClienteClienteCat As List(Of cliente_cliente_cat)
        Get
            Return Lista(_lst_ClienteClienteCat, "cliente_id")
        End Get
        Set(value As List(Of cliente_cliente_cat))
            _lst_ClienteClienteCat = value
        End Set
    End Property

    ''' <summary>The names of the client's categories.</summary>
    Public ReadOnly Property vCategorias As String
        Get
            Return String.Join(", ", lst_ClienteClienteCat.Select(Function(c) c.Cliente_categoria.nombre))
        End Get
    End Property

    ''' <summary>The ids of the client's categories, as a comma list.</summary>
    Public ReadOnly Property vCategoriasID As String
        Get
            Return String.Join(",", lst_ClienteClienteCat.Select(Function(c) c.cliente_cat_id))
        End Get
    End Property

    ''' <summary>The payment methods the client's categories allow (adicional FORMAS_PAGO of each
    ''' category: a comma list of forma_pago ids).</summary>
    Public ReadOnly Property vLstFormasPagoCategoria As List(Of forma_pago)
        Get
            Dim ids = lst_ClienteClienteCat.SelectMany(Function(c) c.Cliente_categoria.getAdicional("FORMAS_PAGO").Split(","c)).Select(Function(x) x.Trim).ToList
            Return ClsEnumerados.Instancia.Formas_Pago.FindAll(Function(fp) ids.Contains(fp.id.ToString))
        End Get
    End Property

    Public Sub FillBycliente(id As Integer, cn As MySqlConnection)
        Llenar(id, cn)
    End Sub

End Class
