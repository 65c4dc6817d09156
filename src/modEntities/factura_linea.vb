Imports MySql.Data.MySqlClient

''' <summary>A line of a factura: a stock unit, a product without stock, a service, an order or a promotion.</summary>
Public Class factura_linea
    Inherits dbTABLAS

    Private _producto As producto
    Private _producto_stk As producto_stk
    Private _servicio As servicio
    Private _deposito As deposito
    Private _orden As orden
    Private _factura As factura
    Private _credDeb As cred_deb
    Private _promocion_linea As promocion_linea
    Private _v_v_Deposito As deposito
    Private _v_depositoOriginal As deposito
    Private _v_LibroDiario As libro_diario
    Private _vNPPrefacturaLinea As prefactura_linea
    Private _lst_OrdenEntregaLinea As List(Of orden_entrega_linea)
    Private _lst_Remito_Linea As List(Of remito_linea)
    Private _lst_CredDeb As List(Of cred_deb)
    Private _lst_Factura_Linea_Precio As List(Of factura_linea_precio)

    Public Property factura_id As Integer
    Public Property producto_id As Integer
    Public Property producto_stk_id As Integer
    Public Property servicio_id As Integer
    Public Property orden_id As Integer
    Public Property promocion_linea_id As Integer
    Public Property prefactura_linea_id As Integer
    Public Property deposito_id As Integer
    Public Property moneda_id As Integer
    Public Property cantidad As Decimal
    Public Property precio As Decimal
    ''' <summary>Discount for the whole line (not per unit).</summary>
    Public Property bonificacion As Decimal
    Public Property descuento As Decimal
    Public Property interes As Decimal
    ''' <summary>VAT %.</summary>
    Public Property iva As Decimal
    Public Property suntuario As Boolean
    Public Property descripcion As String = ""
    Public Property cod_bar As String = ""
    Public Property comprobante_item As Integer

    ''' <summary>Promotion applied to the line, loaded by promocion_linea_id; Nothing without one.</summary>
    Public Property Promocion_linea As promocion_linea
        Get
            If _promocion_linea Is Nothing AndAlso promocion_linea_id > 0 Then Nav(_promocion_linea, promocion_linea_id)
            Return _promocion_linea
        End Get
        Set(value As promocion_linea)
            _promocion_linea = value
        End Set
    End Property

    ''' <summary>Ledger entry a refinancing line comes from, while the invoice is being built.</summary>
    Public Property libro_diario_tmp As libro_diario
    ''' <summary>The depot the unit leaves from.</summary>
    Public Property v_deposito_id As Integer
    Public Property v_orden_entrega_linea_id As Integer

#Region "Navegacion"
    Public Property Producto As producto
        Get
            Return Nav(_producto, producto_id)
        End Get
        Set(value As producto)
            _producto = value
        End Set
    End Property

    Public Property Producto_stk As producto_stk
        Get
            Return Nav(_producto_stk, producto_stk_id)
        End Get
        Set(value As producto_stk)
            _producto_stk = value
        End Set
    End Property

    Public Property Servicio As servicio
        Get
            Return Nav(_servicio, servicio_id)
        End Get
        Set(value As servicio)
            _servicio = value
        End Set
    End Property

    Public Property Deposito As deposito
        Get
            Return Nav(_deposito, deposito_id)
        End Get
        Set(value As deposito)
            _deposito = value
            If value IsNot Nothing Then deposito_id = value.id
        End Set
    End Property

    Public Property Orden As orden
        Get
            Return Nav(_orden, orden_id)
        End Get
        Set(value As orden)
            _orden = value
        End Set
    End Property

    Public Property Factura As factura
        Get
            Return Nav(_factura, factura_id)
        End Get
        Set(value As factura)
            _factura = value
        End Set
    End Property

    ''' <summary>The cred_deb row whose credit-note line is this one.</summary>
    Public Property CredDeb As cred_deb
        Get
            If _credDeb Is Nothing Then
                _credDeb = If(id > 0, Listar(Of cred_deb)("cred_deb_linea_id = ?p0", id).FirstOrDefault, Nothing)
                If _credDeb Is Nothing Then _credDeb = New cred_deb
            End If
            Return _credDeb
        End Get
        Set(value As cred_deb)
            _credDeb = value
        End Set
    End Property

    Public Property v_LibroDiario As libro_diario
        Get
            If _v_LibroDiario Is Nothing Then _v_LibroDiario = New libro_diario
            Return _v_LibroDiario
        End Get
        Set(value As libro_diario)
            _v_LibroDiario = value
        End Set
    End Property

    ''' <summary>The pre-invoice line this line comes from.</summary>
    Public Property vNPPrefacturaLinea As prefactura_linea
        Get
            Return Nav(_vNPPrefacturaLinea, prefactura_linea_id)
        End Get
        Set(value As prefactura_linea)
            _vNPPrefacturaLinea = value
            If value IsNot Nothing Then value.Factura_Linea = Me
        End Set
    End Property

    Public Property lst_OrdenEntregaLinea As List(Of orden_entrega_linea)
        Get
            Return Lista(_lst_OrdenEntregaLinea, "factura_linea_id")
        End Get
        Set(value As List(Of orden_entrega_linea))
            _lst_OrdenEntregaLinea = value
        End Set
    End Property

    Public Property lst_Remito_Linea As List(Of remito_linea)
        Get
            Return Lista(_lst_Remito_Linea, "factura_linea_id")
        End Get
        Set(value As List(Of remito_linea))
            _lst_Remito_Linea = value
        End Set
    End Property

    ''' <summary>The credit-note links of this (original) line.</summary>
    Public Property lst_CredDeb As List(Of cred_deb)
        Get
            Return Lista(_lst_CredDeb, "factura_linea_id")
        End Get
        Set(value As List(Of cred_deb))
            _lst_CredDeb = value
        End Set
    End Property

    Public Property lst_Factura_Linea_Precio As List(Of factura_linea_precio)
        Get
            Return Lista(_lst_Factura_Linea_Precio, "factura_linea_id")
        End Get
        Set(value As List(Of factura_linea_precio))
            _lst_Factura_Linea_Precio = value
        End Set
    End Property
#End Region

#Region "Adicionales"
    Public Const vNombreAdicPorcPromocion As String = "porc_promocion"
    Public Const vNombreAdicImporteFinanciado As String = "importe_financiado"
    Public Const vNombreAdicPorcInteres As String = "porc_interes"

    ''' <summary>The product's VAT kind, kept in adicionales.</summary>
    Public Property vTipoIvaAdic As String
        Get
            Return getAdicional("tipo_iva")
        End Get
        Set(value As String)
            setAdicional("tipo_iva", value)
        End Set
    End Property

    ''' <summary>The financed amount of the line, kept in adicionales.</summary>
    Public ReadOnly Property vAdicImporteFinanciado As Decimal
        Get
            Dim v As Decimal
            Decimal.TryParse(getAdicional(vNombreAdicImporteFinanciado), v)   ' written by setAdicional (CStr, current culture)
            Return v
        End Get
    End Property
#End Region

#Region "Importes"
    ''' <summary>precio * cantidad - bonificacion (prices include VAT).</summary>
    Public ReadOnly Property v_Subtotal As Decimal
        Get
            Return precio * cantidad - bonificacion
        End Get
    End Property

    ''' <summary>The VAT included in the subtotal.</summary>
    Public ReadOnly Property vImporteIva As Decimal
        Get
            Return Math.Round(v_Subtotal * iva / (100 + iva), 2)
        End Get
    End Property

    ''' <summary>The discount of one unit.</summary>
    Public ReadOnly Property vBonificacionUnitaria As Decimal
        Get
            Return If(cantidad = 0, bonificacion, bonificacion / cantidad)
        End Get
    End Property
#End Region

#Region "Devoluciones y entregas"
    ''' <summary>The quantity not yet returned through sale credit notes.</summary>
    Public ReadOnly Property v_CantidadRemanente As Decimal
        Get
            Return cantidad - lst_CredDeb.Where(Function(cd) cd.Cred_Deb_Linea.Factura.tipo_factura = "NOTA DE CREDITO").Sum(Function(cd) Math.Abs(cd.Cred_Deb_Linea.cantidad))
        End Get
    End Property

    ''' <summary>The stored line was already returned in full through sale credit notes (read fresh
    ''' from the database, as a guard while saving a credit note); a refinancing line returns nothing.</summary>
    Public ReadOnly Property vFueDevuelta As Boolean
        Get
            If id = 0 Then Return False
            Using cmd = Comando("SELECT fl.cantidad <= IFNULL((SELECT SUM(ABS(nl.cantidad)) FROM cred_deb cd" &
                                " JOIN factura_linea nl ON nl.id = cd.cred_deb_linea_id JOIN factura nc ON nc.id = nl.factura_id" &
                                " WHERE cd.factura_linea_id = fl.id AND nc.tipo_factura = 'NOTA DE CREDITO'" &
                                " AND NOT EXISTS (SELECT 1 FROM servicio s WHERE s.id = nl.servicio_id AND s.tipo = 'REFINANCIACION')), 0)" &
                                " FROM factura_linea fl WHERE fl.id = ?p0", Nothing, Nothing, id)
                Dim r = cmd.ExecuteScalar
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToInt32(r) = 1
            End Using
        End Get
    End Property

    ''' <summary>The line has delivery order lines (delivered later, not at the counter).</summary>
    Public ReadOnly Property vTieneEntregaPosterior As Boolean
        Get
            Return lst_OrdenEntregaLinea.Count > 0
        End Get
    End Property
#End Region

#Region "Depositos y producto"
    ''' <summary>The depot the line's unit was in originally: the one saved as deposito_origen_id,
    ''' else deposito_id.</summary>
    Public ReadOnly Property v_depositoOriginalID As Integer
        Get
            Dim v As Integer
            If Integer.TryParse(getAdicional("deposito_origen_id"), v) AndAlso v > 0 Then Return v
            Return deposito_id
        End Get
    End Property

    ''' <summary>The effective depot: the one the unit leaves from (v_deposito_id), else deposito_id.
    ''' The cached instance of ClsEnumerados.lst_Deposito when there is one.</summary>
    Public ReadOnly Property v_v_Deposito As deposito
        Get
            Dim depId = If(v_deposito_id > 0, v_deposito_id, deposito_id)
            Dim d = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = depId)
            Return If(d, Nav(_v_v_Deposito, depId))
        End Get
    End Property

    ''' <summary>The name of the original depot (v_depositoOriginalID).</summary>
    Public ReadOnly Property v_depositoFacuraLinea As String
        Get
            Dim depId = v_depositoOriginalID
            If depId = 0 Then Return ""
            Dim d = ClsEnumerados.Instancia.lst_Deposito.Find(Function(x) x.id = depId)
            Return If(d, Nav(_v_depositoOriginal, depId)).nombre
        End Get
    End Property

    Public ReadOnly Property v_CodigoBarra As String
        Get
            If cod_bar.Trim <> "" Then Return cod_bar
            If producto_stk_id > 0 Then Return Producto_stk.v_CodigoBarra
            If producto_id > 0 Then Return Producto.cod_bar
            Return ""
        End Get
    End Property

    Public ReadOnly Property v_EsCombo As Boolean
        Get
            If producto_stk_id > 0 Then Return Producto_stk.v_EsCombo
            Return producto_id > 0 AndAlso Producto.v_EsCombo
        End Get
    End Property
#End Region

    Public Shared Function GetByIds(ids As List(Of Integer), cn As MySqlConnection) As List(Of factura_linea)
        Return ListarPorIds(Of factura_linea)(ids)
    End Function

    ''' <summary>A shallow copy: it shares the related objects and lists (callers re-attach them).</summary>
    Public Shadows Function Clone() As factura_linea
        Return DirectCast(MyBase.Clone, factura_linea)
    End Function

End Class
