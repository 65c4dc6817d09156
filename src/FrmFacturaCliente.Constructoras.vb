' These constructors fill the sale invoice held in Cls before the form is used, from one of five
' sources: a prefactura (header, lines and payments copied), a client with header data only, an
' order loaded through Cls.CargarFactura, an existing invoice turned into a credit note, or an
' existing invoice where only payments may be edited. Each constructor calls InitializeComponent
' first, because several of them then change grid columns, group boxes or button handlers that it
' creates. The fields keep form state for the rest of the class, such as soloPagos, which only the
' payments-only constructor sets.
Imports System.CodeDom
Imports System.Runtime.CompilerServices
Imports modStock
Imports modEntities
Imports modTesoreria
Imports MySql.Data.MySqlClient

Partial Public Class FrmFacturaCliente

    Protected Cls As New ClsFacturaVta  'La clase que maneja las acciones de la factura. Busca los datos, calcula los Iva, guarda en la base.

    Private bgsPagos As New BindingSource
    Private ClsCob As New ClsCobranzas
    Private ClienteMayorista As Boolean = False
    Private Redondeo As Boolean = False
    ''' <summary>
    ''' Set to True only by the constructor that takes a single factura, which also rewires the save
    ''' button.
    ''' </summary>
    Private soloPagos As Boolean = False
    Friend WithEvents DlgVerAgrupacion As New modStock.DlgProductoStkDetalle(True, 0, False)
    Protected cerrarPantalla As Boolean = False
    Private abriendoPantalla As Boolean = False
    Private ReadOnly nroPorTipoAlAbrir As New Dictionary(Of String, Integer)
    Private filtrarPermisoDeposito As Boolean = False
    Private permisoDeposito As ClsEnumerados.PermisoDeposito = ClsEnumerados.PermisoDeposito.Escritura

#Region "Constructoras"
    Sub New()
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Carga a la factura desde una prefactura.
    ''' </summary>
    ''' <param name="prefactura">La prefactura de origen.</param>
    ''' <param name="conciliado">indica si se factura el costo.</param>
    Sub New(prefactura As prefactura, conciliado As Boolean)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()


        'permite fácil detección de depósitos originales de la línea desde el código (para modificarlos o ampliarlos)
        dgvLineas.Columns(colDepositoOriginal.Index).Visible = True


        ' The header is marked new ("N") and copied from the prefactura as object and id pairs,
        ' while the branch always comes from the session rather than the prefactura.
        With Cls.Factura
            .EstadoFila = "N"c
            .tipo_factura = "VENTA"
            .Cliente = prefactura.Cliente
            .Entidad = prefactura.Cliente.Entidad
            .entidad_id = prefactura.Cliente.id
            .Prefactura = prefactura
            .prefactura_id = prefactura.id
            .Usuario = prefactura.Usuario
            .usuario_id = prefactura.usuario_id
            .Comunicacion_linea = prefactura.Comunicacion_linea
            .comunicacion_linea_id = prefactura.comunicacion_linea_id
            .conciliado = conciliado
            .Sucursal = ClsVariablesSesion.Instancia.Sucursal
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            .ticket_proforma = prefactura.ticket_proforma
            .adicionales = prefactura.adicionales
            .observacion = prefactura.observaciones
            'Cargo las lineas
            For Each pl As prefactura_linea In prefactura.lst_PrefacturaLinea
                Dim fl As New factura_linea
                fl.vNPPrefacturaLinea = pl
                ' A stock item that is not in stock is still loaded, but its product is also
                ' recorded in lst_ProductosStkQueNoSeCargaron.
                If pl.producto_stk_id > 0 AndAlso Not pl.Producto_stk.isStock(0) Then
                    Cls.lst_ProductosStkQueNoSeCargaron.Add(pl.Producto_stk)
                End If
                fl.producto_id = pl.producto_id
                fl.Producto = pl.Producto
                fl.producto_stk_id = pl.producto_stk_id
                fl.Producto_stk = pl.Producto_stk
                ' The parameter is read again for every line; when it is missing it yields "0",
                ' the constructor throws, and no form is produced.
                Dim vStrDepRes As String = parametro.GetValor("DEPOSITO RESERVADOS", "0", "Identificador del depósito donde se colocan los productos de stock reservados por una prefactura.", ClsVariablesSesion.Instancia.Sucursal.id, ClsEnumerados.Acceso.Publico, "VENTA")
                If vStrDepRes = 0 Then

                    Throw New Exception("No está configurado el parámetro 'DEPOSITO RESERVADOS' para esta sucursal.")

                Else

                    ' v_deposito_id gets the reserved-stock deposit, while deposito_id just below
                    ' keeps the deposit the prefactura line used.
                    fl.v_deposito_id = vStrDepRes

                End If
                fl.deposito_id = pl.deposito_id
                fl.Deposito = pl.Deposito
                fl.servicio_id = pl.servicio_id
                fl.promocion_linea_id = pl.promocion_linea_id
                fl.orden_id = pl.orden_id
                If pl.orden_id > 0 Then 'guardo el plan para la cuota
                    Dim vLibDiario As New libro_diario
                    vLibDiario.FillBylibro_diario(pl.orden_id, ClsVariablesSesion.Instancia.getConn)

                    ' Looks up the remaining balance of the same installment by entity, voucher,
                    ' account and installment number of the journal entry found for orden_id.
                    Dim vLstLibDiario As List(Of libro_diario) = libro_diario.FillSaldoCuotaByComprobanteCuota(vLibDiario.entidad_id, vLibDiario.comprobante, vLibDiario.cuenta_id, vLibDiario.cuota)

                    ' When the first balance is positive the journal entry is kept on the line;
                    ' otherwise the order, service and stock ids are cleared, so a line with
                    ' producto_id 0 is then dropped by the filter below.
                    If vLstLibDiario IsNot Nothing AndAlso vLstLibDiario.First.v_Importe > 0 Then
                        fl.libro_diario_tmp = vLibDiario
                    Else
                        fl.orden_id = 0
                        fl.servicio_id = 0
                        fl.producto_stk_id = 0
                    End If

                End If
                fl.precio = pl.precio
                fl.moneda_id = 1 'Siempre en pesos.
                fl.cantidad = pl.cantidad
                fl.descripcion = pl.descripcion
                fl.bonificacion = pl.bonificacion
                fl.cod_bar = pl.cod_bar
                ' IVA is only charged when conciliado is True: stock lines get a fresh rate from
                ' their product, other lines keep the prefactura's IVA, and a non-conciliado
                ' invoice gets 0.
                If conciliado Then
                    If pl.producto_stk_id > 0 Then
                        fl.iva = pl.Producto_stk.producto.ObtenerIVA(pl.Producto_stk.Producto.lstProductoCalculo, True, 0, Date.MinValue, 0, 0)
                    Else
                        fl.iva = pl.iva
                    End If
                Else
                    fl.iva = 0
                End If
                fl.prefactura_linea_id = pl.id
                ' Only lines with at least one positive product, stock, service or order id are
                ' added; for example a line left with all four ids at 0 is discarded.
                If fl.producto_stk_id > 0 Or fl.servicio_id > 0 Or fl.orden_id > 0 Or fl.producto_id > 0 Then .lst_FacturaLinea.Add(fl)
            Next

            ' Each prefactura payment becomes a pago linked back to this invoice; card, cheque and
            ' current-account details are copied only when the matching pre-record has an id above
            ' 0.
            For Each pp As prefactura_pago In prefactura.lst_PrefacturaPago
                Dim fp As New pago
                fp.importe = pp.importe
                fp.forma_pago_id = pp.forma_pago_id

                fp.Factura = Cls.Factura
                .lst_Pago.Add(fp)

                If pp.PrePagoTarjeta.id > 0 Then 'cargo el pago tarjeta
                    With fp.PagoTarjeta
                        .cuotas = pp.PrePagoTarjeta.cuotas
                        .cupon = pp.PrePagoTarjeta.cupon
                        .lote = pp.PrePagoTarjeta.lote
                        .fecha = pp.PrePagoTarjeta.fecha
                        .vencimiento = pp.PrePagoTarjeta.vencimiento
                        .controlado = pp.PrePagoTarjeta.controlado
                        .porcentaje_comercio = pp.PrePagoTarjeta.porcentaje_comercio
                        .porcentaje_banco = pp.PrePagoTarjeta.porcentaje_banco
                        .porcentaje_tarjeta = pp.PrePagoTarjeta.porcentaje_tarjeta
                        .tope_cliente = pp.PrePagoTarjeta.tope_cliente
                        .lote_id = pp.PrePagoTarjeta.lote_id
                        .tarjeta_cobro_id = pp.PrePagoTarjeta.tarjeta_cobro_id
                        .tarjeta_banco_id = pp.PrePagoTarjeta.tarjeta_banco_id
                        .tarjeta_promocion_id = pp.PrePagoTarjeta.tarjeta_promocion_id
                    End With
                End If

                If pp.PreCheque.id > 0 Then  'cargo el cheque
                    With fp.ChequeMovimiento.Cheque
                        .importe = pp.PreCheque.importe
                        .banco = pp.PreCheque.banco
                        .fecha_emision = pp.PreCheque.fecha_emision
                        .nro_cheque = pp.PreCheque.nro_cheque
                        .pertenece = pp.PreCheque.pertenece
                        .vencimiento = pp.PreCheque.vencimiento
                    End With
                End If

                If pp.PrepagoCtacte.id > 0 Then
                    With fp.PagoCtaCte
                        .cuotas = pp.PrepagoCtacte.cuotas
                        .interes = pp.PrepagoCtacte.interes
                        .vencimiento = pp.PrepagoCtacte.vencimiento
                        ' pago_id takes the id of the prefactura payment, not of the new pago.
                        .pago_id = pp.id
                    End With
                End If
            Next
        End With

        ' The location button is shown only when the USUARIO_SIUT parameter is non-empty.
        btnUbicacion.Visible = parametro.GetValor("USUARIO_SIUT", "", "Nombre de usuario del Siut") <> ""

    End Sub

    ''' <summary>
    ''' Carga de datos de la factura para una Comunicación
    ''' </summary>
    Public Sub New(Cli As cliente, conciliado As Boolean, Optional com As comunicacion = Nothing)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()


        ' Only header data is set here, with type "B"; the invoice starts with no lines or
        ' payments.
        With Cls.Factura
            .EstadoFila = "N"c
            .tipo_factura = "VENTA"
            .Cliente = Cli
            .Entidad = Cli.Entidad
            .entidad_id = Cli.id

            .conciliado = conciliado
            .Sucursal = ClsVariablesSesion.Instancia.Sucursal
            .sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
            .tipo = "B"
        End With


    End Sub

    Public Sub New(ord As orden, conciliado As Boolean)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Cls.Orden = ord
        Cls.CargarFactura(conciliado)
    End Sub

    Sub New(fac As factura, conciliado As Boolean?)
        InitializeComponent()
        ' Cls.Factura is the same object that was passed in and is changed below into a credit
        ' note, while FacturaDeNota holds a clone taken before any change.
        Cls.Factura = fac
        Cls.FacturaDeNota = fac.Clone

        With Cls.Factura

            .id = fac.id
            ' State "U" instead of "N", and the original invoice number is kept in the
            ' communication observations.
            .EstadoFila = "U"c
            .tipo_factura = "NOTA DE CREDITO"
            .Comunicacion_linea.observaciones = .nro_factura
            .adicionales = ""
            .fe_request = ""
            .fe_response = ""

            ' The lines are copied out because the invoice's list is cleared below and refilled
            ' only with the lines that can be returned.
            Dim vLstFaclin As New List(Of factura_linea)
            vLstFaclin.AddRange(.lst_FacturaLinea)

            PrecargarDatosDevolucion(vLstFaclin, fac.id)

            ' Its result is read for each line that has a later delivery, to decide whether that
            ' line may be skipped.
            Dim vPreguntarLineasC_Entrega As Boolean = PreguntarLineasConEntrega(vLstFaclin)

            .lst_FacturaLinea.Clear()

            For Each vFacLin As factura_linea In vLstFaclin

                If Cls.LineaDisponibleParaDevolucion(vFacLin, False, False, True) Then

                    If vFacLin.vTieneEntregaPosterior AndAlso Not vPreguntarLineasC_Entrega Then  'no permito devolver entregas posteriores si el usuario desmarco la linea
                        ' Such a line is skipped unless some delivery line has an empty, non-null
                        ' list of active withdrawals or the summed pending delivery quantity is
                        ' above 0.
                        If vFacLin.lst_OrdenEntregaLinea.Exists(Function(x) x.lstOrdenEntregaRetiroLineaActivas IsNot Nothing AndAlso x.lstOrdenEntregaRetiroLineaActivas.Count = 0) <> True AndAlso vFacLin.lst_OrdenEntregaLinea.Sum(Function(x) x.v_CantidadPendienteEntrega) <= 0 Then
                            Continue For
                        End If
                    End If

                    Dim vcant As Integer = vFacLin.v_CantidadRemanente
                    ' The quantity still to credit is the remaining quantity minus the quantities
                    ' on non-annulled remitos; for example, 5 remaining and 2 on remitos gives 3.
                    Dim vNuevCant As Integer = vcant - vFacLin.lst_Remito_Linea.FindAll(Function(x) Not x.vEstaAnulada).Sum(Function(x) x.cantidad)
                    ' Lines where this comes to 0 are left out, so nothing is credited for them.
                    If vNuevCant <> 0 Then
                        vFacLin.Factura = Cls.Factura
                        vFacLin.precio *= -1
                        ' Bonification is prorated per unit using the original cantidad and then
                        ' negated; for example, 30 over 6 units with 3 to credit gives 15, stored
                        ' as -15.
                        Dim vBoniTot As Decimal = (vFacLin.bonificacion / vFacLin.cantidad) * vNuevCant
                        vFacLin.bonificacion = vBoniTot * -1
                        ' The promotion percentage is reset, and the financed amount is prorated
                        ' and negated in the same way as the bonification.
                        vFacLin.setAdicional(factura_linea.vNombreAdicPorcPromocion, 0)
                        Dim nvoImpFin As Decimal = (vFacLin.vAdicImporteFinanciado / vFacLin.cantidad) * vNuevCant
                        vFacLin.setAdicional(factura_linea.vNombreAdicImporteFinanciado, nvoImpFin * -1)

                        ' With the default "1", interest is prorated and negated; with any other
                        ' value the interest and its percentage are set to 0.
                        If "1" = parametro.GetValor("NC DEVUELVE INTERESES CTA CTE", "1", "", ClsEnumerados.Acceso.Publico, "CONTABLE,VENTA") Then
                            Dim nvoInt As Decimal = (vFacLin.interes / vFacLin.cantidad) * vNuevCant
                            vFacLin.interes = nvoInt * -1
                        Else
                            vFacLin.interes = 0
                            vFacLin.setAdicional(factura_linea.vNombreAdicPorcInteres, 0)
                        End If

                        ' cantidad is replaced only after every proration above, since each one
                        ' divides by the original quantity.
                        vFacLin.cantidad = vNuevCant

                        .lst_FacturaLinea.Add(vFacLin)
                    End If
                End If

            Next

            ' When conciliado is Nothing, the invoice keeps its own conciliado value.
            If conciliado IsNot Nothing Then .conciliado = conciliado

        End With
    End Sub


    ''' <summary>
    ''' Constructor para cargar el soloPagos
    ''' </summary>
    Sub New(factura As factura)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Payments-only mode: the invoice is used as given, and the data, product and line group
        ' boxes are disabled so that only payments can be edited.
        soloPagos = True
        Cls.Factura = factura
        'hago disponible los pagos
        gbxDatosFactura.Enabled = False
        gbxProdPed.Enabled = False
        gbxLineas.Enabled = False
        ' After the swap, a click on the save button runs btnGuardarSoloPagos_Click in place of
        ' tsbGuardar_Click.
        RemoveHandler btnGuardar.Click, AddressOf tsbGuardar_Click
        AddHandler btnGuardar.Click, AddressOf btnGuardarSoloPagos_Click


        'permite fácil detección de depósitos originales de la línea desde el código (para modificarlos o ampliarlos)
        dgvLineas.Columns(colDepositoOriginal.Index).Visible = True

    End Sub

#End Region

End Class
