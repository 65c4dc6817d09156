Imports MySql.Data.MySqlClient
Imports modFunciones

''' <summary>A pre-invoice ("preventa").</summary>
Public Class prefactura
    Inherits dbTABLAS

    ''' <summary>Keys of the adicionales.</summary>
    Public Class K
        ''' <summary>
        ''' Names of entries kept through getAdicional and setAdicional; in this class only
        ''' fechahora is read and written, by vFechahoraAdic.
        ''' </summary>
        Public Const cliente_sucursal_id As String = "cliente_sucursal_id"
        Public Const fechahora As String = "fechahora"
    End Class

    Public Property nro_prefactura As String = ""
    Public Property fecha As Date
    ''' <summary>
    ''' This one key backs both Cliente and Entidad, so setting either of them rewrites the id the
    ''' other navigates by.
    ''' </summary>
    Public Property entidad_id As Integer
    Public Property tipo_factura As String = ""
    Public Property ticket_proforma As String = ""
    Public Property observaciones As String = ""
    Public Property usuario_id As Integer
    Public Property usuario_registra_id As Integer
    Public Property sucursal_id As Integer
    Public Property baja As Boolean
    Public Property comunicacion_linea_id As Integer
    Public Property factura_id As Integer

    Private _cliente As cliente
    Private _entidad As entidad
    Private _usuario As usuario
    Private _usuario_registra As usuario
    Private _sucursal As sucursal
    Private _comunicacion_linea As comunicacion_linea
    Private _lst_PrefacturaLinea As List(Of prefactura_linea)
    Private _lst_PrefacturaPago As List(Of prefactura_pago)
    Private _lstMovimiento As List(Of movimiento)
    Private _lst_PreFacturaImpuesto As List(Of prefactura_impuesto)

    ''' <summary>
    ''' Cliente and Entidad read the same entidad_id, each through its own cached field.
    ''' </summary>
    Public Property Cliente As cliente
        Get
            Return Nav(_cliente, entidad_id)
        End Get
        Set(value As cliente)
            _cliente = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

    Public Property Entidad As entidad
        Get
            Return Nav(_entidad, entidad_id)
        End Get
        Set(value As entidad)
            _entidad = value
            If value IsNot Nothing Then entidad_id = value.id
        End Set
    End Property

    ''' <summary>The seller.</summary>
    Public Property Usuario As usuario
        Get
            Return Nav(_usuario, usuario_id)
        End Get
        Set(value As usuario)
            _usuario = value
            If value IsNot Nothing Then usuario_id = value.id
        End Set
    End Property

    Public Property Usuario_registra As usuario
        Get
            Return Nav(_usuario_registra, usuario_registra_id)
        End Get
        Set(value As usuario)
            _usuario_registra = value
            If value IsNot Nothing Then usuario_registra_id = value.id
        End Set
    End Property

    Public Property Comunicacion_linea As comunicacion_linea
        Get
            Return Nav(_comunicacion_linea, comunicacion_linea_id)
        End Get
        Set(value As comunicacion_linea)
            _comunicacion_linea = value
            If value IsNot Nothing Then comunicacion_linea_id = value.id
        End Set
    End Property

    ''' <summary>
    ''' Lines are looked up by the child column prefactura_id; assigning a list replaces the cache,
    ''' so the getter returns that list as given.
    ''' </summary>
    Public Property lst_PrefacturaLinea As List(Of prefactura_linea)
        Get
            Return Lista(_lst_PrefacturaLinea, "prefactura_id")
        End Get
        Set(value As List(Of prefactura_linea))
            _lst_PrefacturaLinea = value
        End Set
    End Property

    Public Property lst_PrefacturaPago As List(Of prefactura_pago)
        Get
            Return Lista(_lst_PrefacturaPago, "prefactura_id")
        End Get
        Set(value As List(Of prefactura_pago))
            _lst_PrefacturaPago = value
        End Set
    End Property

    ''' <summary>The stock movements with this prefactura_id (the reservations of its units). Each one
    ''' points back to this instance, so its Prefactura_linea is a line of this lst_PrefacturaLinea.</summary>
    Public Property lstMovimiento As List(Of movimiento)
        Get
            ' Only on the first read are the movements fetched and each one pointed back at Me; a
            ' list assigned through the setter is returned as it is, without that back-reference
            ' being set.
            If _lstMovimiento Is Nothing Then
                ' The return value of Lista is discarded; the next step reads the field that was
                ' passed in.
                Lista(_lstMovimiento, "prefactura_id")
                _lstMovimiento.ForEach(Sub(m) m.Prefactura = Me)
            End If
            Return _lstMovimiento
        End Get
        Set(value As List(Of movimiento))
            _lstMovimiento = value
        End Set
    End Property

    Public Property lst_PreFacturaImpuesto As List(Of prefactura_impuesto)
        Get
            Return Lista(_lst_PreFacturaImpuesto, "prefactura_id")
        End Get
        Set(value As List(Of prefactura_impuesto))
            _lst_PreFacturaImpuesto = value
        End Set
    End Property

    ''' <summary>When the pre-invoice was registered, kept in the adicionales.</summary>
    Public Property vFechahoraAdic As Date
        Get
            Dim f As Date
            ' Date.TryParse uses the current culture; a missing or unparsable value leaves f at
            ' Date.MinValue, and that is what the getter returns.
            Date.TryParse(getAdicional(K.fechahora), f)
            Return f
        End Get
        Set(value As Date)
            setAdicional(K.fechahora, value)
        End Set
    End Property

    ''' <summary>The number with its branch prefix, e.g. 0003-00000125 (a number that has one is kept).</summary>
    Public ReadOnly Property v_PrefijoNro As String
        Get
            ' A number that already has a dash is returned untouched. Otherwise, for branch nro 12
            ' and number "7", the result is "0012-00000007".
            If nro_prefactura.Contains("-") Then Return nro_prefactura
            ' The branch is reached only through Nav on _sucursal, since this class has no
            ' Sucursal property.
            Return CerosAIzq(Nav(_sucursal, sucursal_id).nro, 4) & "-" & CerosAIzq(nro_prefactura, 8)
        End Get
    End Property

    Public ReadOnly Property v_ClienteAyN As String
        Get
            Return Cliente.AyN
        End Get
    End Property

    ''' <summary>The seller's name.</summary>
    Public ReadOnly Property v_Usuario As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    ''' <summary>
    ''' Gives the same value as v_Usuario, because both read Usuario.ApeyNom.
    ''' </summary>
    Public ReadOnly Property v_VendedorAyN As String
        Get
            Return Usuario.ApeyNom
        End Get
    End Property

    ''' <summary>The payments, e.g. "EFECTIVO $ 1.000,00; TARJETA $ 500,00" (cancelled ones left out).</summary>
    Public ReadOnly Property vDetallePagos As String
        Get
            ' Uses each payment's Forma_pago and formats the amount with "c", the current
            ' culture's currency format. With no payments, or only cancelled ones, the result is
            ' an empty string.
            Return String.Join("; ", lst_PrefacturaPago.Where(Function(p) Not p.anulado).Select(Function(p) p.Forma_pago.nombre & " " & p.importe.ToString("c")))
        End Get
    End Property

    Public ReadOnly Property v_Total As Decimal
        Get
            ' Adds every line, because no line is filtered out. The taxes in
            ' lst_PreFacturaImpuesto are not added, and an empty list gives 0.
            Return lst_PrefacturaLinea.Sum(Function(l) l.v_Subtotal)
        End Get
    End Property

    ''' <summary>Loads the row and, at once, its lines and payments, so that this copy keeps them after
    ''' the stored ones are rewritten.</summary>
    Public Sub FillByprefactura(id As Integer, cn As MySqlConnection)
        ' Llenar runs first so that id is set. The caches are then cleared so the lists are
        ' fetched for this id, and ToList forces both getters to load now; the copies it returns
        ' are thrown away, while the fields keep the lists.
        Llenar(id, cn)
        _lst_PrefacturaLinea = Nothing
        _lst_PrefacturaPago = Nothing
        lst_PrefacturaLinea.ToList()
        lst_PrefacturaPago.ToList()
    End Sub

    ''' <summary>The pre-invoices of a client (of all when entidad_id is 0), newest first. Invoiced ones
    ''' only with facturadas, dropped ones (baja) only with anuladas; sucursal_id and usuario_id filter
    ''' when above 0; soloConLineas leaves out those without lines.</summary>
    Public Shared Function FillList(cn As MySqlConnection, facturadas As Boolean, entidad_id As Integer, soloConLineas As Boolean,
                                    sucursal_id As Integer, usuario_id As Integer, anuladas As Boolean) As List(Of prefactura)
        ' "1=1" keeps the joined condition valid when no other filter is added.
        Dim cond As New List(Of String) From {"1=1"}
        If Not facturadas Then cond.Add("factura_id = 0")
        If Not anuladas Then cond.Add("NOT baja")
        ' All three ids are always passed in the same order, so ?p0, ?p1 and ?p2 keep their
        ' meaning even when a filter is left out. For example, with entidad_id 0, sucursal_id 2
        ' and usuario_id 0, only "sucursal_id = ?p1" is added, and it is bound to 2.
        If entidad_id > 0 Then cond.Add("entidad_id = ?p0")
        If sucursal_id > 0 Then cond.Add("sucursal_id = ?p1")
        If usuario_id > 0 Then cond.Add("usuario_id = ?p2")
        ' The subquery refers to the outer row as prefactura.id, so it keeps only pre-invoices
        ' that have at least one line.
        If soloConLineas Then cond.Add("EXISTS (SELECT 1 FROM prefactura_linea l WHERE l.prefactura_id = prefactura.id)")
        ' Newest first by fecha; pre-invoices with the same fecha are ordered by id, descending.
        Return Listar(Of prefactura)(String.Join(" AND ", cond) & " ORDER BY fecha DESC, id DESC", entidad_id, sucursal_id, usuario_id)
    End Function

End Class
