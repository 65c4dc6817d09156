' Prepares the customer invoice screen on load and provides shared helpers that preload related
' records for invoice lines. The Load handler works from the invoice and pre-invoice held in Cls.
' It applies styles, derives the wholesale flags and sets the date range. It then clears the
' invoice and fills the type, seller and payment-method lists, and adapts the screen for a credit
' note or a sale. Last, it binds the payments and applies interest. On the early exits it sets
' cerrarPantalla and leaves the remaining steps undone. EnTandas splits id lists into groups of
' 100 for PrecargarOrdenesEntrega, which attaches the delivery-order lines it finds to each saved
' invoice line.
Imports MySql.Data.MySqlClient
Imports Telerik.Reporting
Imports Telerik.ReportViewer.WinForms
Imports modPermisos.ClsPermisos
Imports modEntities
Imports modEstilos
Imports modEntidad
Imports modFunciones.FuncUtiles

Partial Public Class FrmFacturaCliente

    Private Sub FrmFactura_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Marks the form as still opening; this method never clears the flag.
        Me.abriendoPantalla = True
        Dim mes As String
        ClsEstilo.AplicarEstilo(Me, ClsVariablesSesion.Instancia)
        Me.foto.Visible = False
        btnBuscarStockActual.Image = My.Resources.Resources.buscar


        ' The column shows only when none of the customer's categories is a non-wholesale category
        ' with a wholesale parent. One such category hides the column.
        colProdStkIds.Visible = Not Cls.Factura.Entidad.Cliente.lst_ClienteClienteCat.Exists(
        Function(x) Not x.Cliente_categoria.vEsMayoristaAdic AndAlso
            x.Cliente_categoria.vLstPadres.Exists(Function(y) y.vEsMayoristaAdic))

        ' Same test as the column above, but for type "X" it reads the pre-invoice's customer
        ' instead of the invoice's customer.
        If Cls.Factura.tipo <> "X" Then
            ClienteMayorista = Cls.Factura.Entidad.Cliente.lst_ClienteClienteCat.Exists(
                    Function(x) Not x.Cliente_categoria.vEsMayoristaAdic AndAlso
                    x.Cliente_categoria.vLstPadres.Exists(Function(y) y.vEsMayoristaAdic))
        Else
            ClienteMayorista = Cls.Prefactura.Entidad.Cliente.lst_ClienteClienteCat.Exists(
                    Function(x) Not x.Cliente_categoria.vEsMayoristaAdic AndAlso
                    x.Cliente_categoria.vLstPadres.Exists(Function(y) y.vEsMayoristaAdic))
        End If

        ucBuscador.Grilla = dgvLineas
        mes = parametro.GetValor("MESES LIMITE PARA COMPROBANTE")
        ' An empty parameter falls back to one month. A non-numeric value would make CDbl throw on
        ' the next line.
        If mes = "" Then
            mes = 1
        End If
        ' DateSerial rolls a zero or negative month back into the previous year, so in month 2
        ' with a 3-month limit the minimum becomes the first day of month 11 of last year.
        dtpFecha.MinDate = DateSerial(ClsMain.FechaHoy.Year, ClsMain.FechaHoy.Month - CDbl(mes), 1)
        dtpFecha.MaxDate = ClsMain.FechaHoy
        Me.Text = "Factura de Cliente: " & Cls.Factura.Cliente.AyN & " " & Cls.Factura.Cliente.vCategorias
        If Me.Cls.Factura.tipo_factura = "NOTA DE CREDITO" And Cls.Factura.lst_FacturaLinea.Count = 0 Then
            MessageBox.Show("Ya se han devuelto todos los productos de la factura.")
            ' Loading stops here and Shown closes the screen, as for a blocked customer (Close called
            ' during Load keeps the later Close from closing it under Mono). The seller list, not
            ' loaded yet, is not validated on closing.
            cbxVendedor.CausesValidation = False
            cerrarPantalla = True
            Exit Sub
        End If
        Me.lblTitulo.Text = "Factura"
        dgvPago.AutoGenerateColumns = False
        dgvLineas.AutoGenerateColumns = False
        Me.PrincipalPanel.Enabled = True
        Me.btnGuardar.Enabled = False
        ' The invoice is cleared before any combo is bound, so the bindings below see the reset
        ' state.
        Me.LimpiarFactura(True)
        Me.cbxTipo.DataSource = factura.getTipoDeFactura(ClsVariablesSesion.Instancia.Sucursal.Empresa.condicion_iva, Cls.Factura.Cliente.iva).ToList
        If Me.Cls.Factura.conciliado Then
            ' Uses the reconciled point of sale of the current branch that is tagged as FC. If
            ' none is found, a new pto_vta supplies its default number and id.
            Dim pto_vta As pto_vta = ClsEnumerados.Instancia.lstPtoVta.Find(Function(x) x.conciliado And x.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id And x.hasAdicional("TIPO_FACTURA", "FC"))
            If pto_vta Is Nothing Then
                pto_vta = New pto_vta
            End If

            Me.lblSuc.Text = CerosAIzq(pto_vta.nro, 4)
            Me.Cls.Factura.pto_vta_id = pto_vta.id
            IVA.Visible = True
            cbxTipo.Text = "C"
        Else
            IVA.Visible = False
            cbxTipo.Text = "C"
        End If

        With cbxVendedor
            .DisplayMember = "v_ApeyNom"
            .ValueMember = "usuario_id"

            ' Deposits and entities for all branch users are fetched with one call each and then
            ' attached per user. The seller filter below needs each user's deposit list.
            Dim usuarios As List(Of Integer) = ClsVariablesSesion.Instancia.Sucursal.lst_UsuarioSucursal.Select(Function(x) x.usuario_id).ToList
            Dim dep_ent As List(Of deposito_entidad) = deposito_entidad.FillListByEntidadIds(usuarios, ClsVariablesSesion.Instancia.getConn)
            Dim entidades As List(Of entidad) = entidad.FillListByEntidadIds(usuarios, ClsVariablesSesion.Instancia.getConn)
            For Each usuario_sucursal In ClsVariablesSesion.Instancia.Sucursal.lst_UsuarioSucursal
                usuario_sucursal.Usuario.lstDepositoEntidad = dep_ent.FindAll(Function(x) x.entidad_id = usuario_sucursal.usuario_id)
                usuario_sucursal.Usuario.Entidad = entidades.Find(Function(x) x.id = usuario_sucursal.usuario_id)
                usuario_sucursal.Usuario.Entidad.lstDepositoEntidad = usuario_sucursal.Usuario.lstDepositoEntidad
            Next

            ' A seller must have a VENDEDOR role, at least one deposit and a role whose category
            ' filter matches the customer's categories, sorted by name. And, not AndAlso,
            ' evaluates all three conditions for every user.
            Dim lst_usu_suc As List(Of usuario_sucursal) = ClsVariablesSesion.Instancia.Sucursal.lst_UsuarioSucursal.Where(Function(us) us.Usuario.lst_UsuarioRol.Find(Function(X) X.Rol.hasAdicional("PERMISOS", "VENDEDOR")) IsNot Nothing And us.Usuario.lstDepositoEntidad.Count > 0 And us.Usuario.lst_UsuarioRol.Find(Function(X) X.Rol.hasAdicional("filtrar_categoria_cliente", Cls.Factura.Cliente.vCategoriasID)) IsNot Nothing).OrderBy(Function(us) us.v_ApeyNom).ToList
            .DataSource = lst_usu_suc

            ' The saved invoice's seller wins. Otherwise the customer's assigned seller is used
            ' only if it passed the filter above. If not, the error provider flags the combo and
            ' nothing is selected.
            If Cls.Factura.usuario_id > 0 Then
                .SelectedValue = Cls.Factura.usuario_id
            ElseIf Cls.Factura.Cliente.usuario_id <> 0 Then
                If lst_usu_suc.Exists(Function(u) u.usuario_id = Cls.Factura.Cliente.usuario_id) Then
                    .SelectedValue = Cls.Factura.Cliente.usuario_id
                Else
                    erpError.SetError(cbxVendedor, "El cliente tiene un vendedor asignado pero este no tiene permiso sobre la categoría del cliente")
                End If

            End If
        End With

        With cbxFormaPago
            .DisplayMember = "nombre"
            .ValueMember = "id"
            Dim fp As List(Of forma_pago)
            ' The pre-invoice customer's category payment methods take priority, then the invoice
            ' customer's methods. Otherwise the generic non-card customer methods valid for
            ' FACTURA are used.
            If (Cls.Prefactura.Cliente.lst_ClienteClienteCat.Count = 0) = False AndAlso Cls.Prefactura.Cliente.vLstFormasPagoCategoria.Count > 0 Then
                fp = Cls.Prefactura.Cliente.vLstFormasPagoCategoria
            ElseIf (Cls.Factura.Cliente.lst_ClienteClienteCat.Count = 0) = False AndAlso Cls.Factura.Cliente.vLstFormasPagoCategoria.Count > 0 Then
                fp = Cls.Factura.Cliente.vLstFormasPagoCategoria
            Else
                fp = (From f In ClsEnumerados.Instancia.Formas_Pago Where f.aplicable.ToLower.Contains("cliente") And f.tipo <> "TARJETA" And f.hasAdicional("comprobante", "FACTURA") Order By f.orden).ToList
            End If
            ' Whatever the source, only methods enabled for the current branch remain, ordered by
            ' orden.
            fp = (From f In fp Where f.lst_forma_pago_sucursal.Exists(Function(x) x.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id) Order By f.orden).ToList
            ' A sale filters by the FACTURA voucher tag and any other type by its own name. Both
            ' also require the VENDEDOR permission tag.
            If Me.Cls.Factura.tipo_factura = "VENTA" Then
                Dim tipo_factura As String = "FACTURA"
                If tipo_factura.Trim.Length > 0 Then
                    fp = fp.FindAll(Function(f) (f.hasAdicional("COMPROBANTE", tipo_factura) And f.hasAdicional("PERMISOS", "VENDEDOR")))
                End If
            Else
                Dim tipo_factura As String = Cls.Factura.tipo_factura
                If tipo_factura.Trim.Length > 0 Then
                    fp = fp.FindAll(Function(f) (f.hasAdicional("COMPROBANTE", tipo_factura) And f.hasAdicional("PERMISOS", "VENDEDOR")))
                End If
            End If
            .DataSource = fp
        End With
        txtObservacion.Text = Cls.Factura.observacion

        ' Only a sale to a saved customer is checked. A blocked customer ends loading here, before
        ' payments are bound, and Shown closes the screen.
        If Me.Cls.Factura.Cliente.id > 0 AndAlso Me.Cls.Factura.tipo_factura = "VENTA" Then
            If ClsCliente.EstaBloqueado(Cls.Factura.Cliente) Then
                cerrarPantalla = True
                Exit Sub
            End If
        End If
        Me.MostrarDatosCliente()
        ' A pre-invoice counts when saved or when it carries lines. Its seller overrides the
        ' selection made above.
        If Cls.Factura.Prefactura.id > 0 Or Cls.Factura.Prefactura.lst_PrefacturaLinea.Count > 0 Then
            Me.cbxVendedor.SelectedValue = Cls.Factura.Prefactura.Usuario.id
            If Cls.Factura.Prefactura.ticket_proforma.Length > 0 Then
                Me.txtLegajo.Text = Cls.Factura.Prefactura.ticket_proforma
            End If
            ' Products that could not be loaded for lack of stock are reported once, with the
            ' message built by Cls.
            If Cls.lst_ProductosStkQueNoSeCargaron.Count <> 0 Then
                With Cls.lst_ProductosStkQueNoSeCargaron
                    MessageBox.Show(Cls.MensajeProductosNoEnStock, "Productos Sin Stock", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End With
            End If
            Me.CalcularTotalPago()
            Me.CalcularTotalFactura()
        End If
        If Cls.Factura.lst_FacturaLinea.Count <> 0 Then
            ' A credit note reloads the type list and locks line editing and promotions, since its
            ' lines come from the original invoice.
            If Me.Cls.Factura.tipo_factura = "NOTA DE CREDITO" Then
                Me.cbxTipo.DataSource = factura.getTipoDeFactura(ClsVariablesSesion.Instancia.Sucursal.Empresa.condicion_iva, Cls.Factura.Cliente.iva).ToList
                Me.lblTitulo.Text = "Nota de Credito"
                Me.gbxLineas.Enabled = False
                Me.btnPromoProducto.Enabled = False
                Me.btnPromociones.Enabled = False
                Me.cbxVendedor.SelectedValue = Cls.Factura.usuario_id

                ' Credit payments are rebuilt only when the note does not come from a pre-invoice.
                If Cls.Factura.prefactura_id = 0 Then
                    Me.Cls.ActualizarPagosCredito()
                End If
                Dim forma_pago_id As Integer
                ' With no payments the id stays 0, so the combo gets a value that no payment
                ' method is expected to match.
                If Cls.Factura.lst_Pago.Any Then
                    forma_pago_id = Cls.Factura.lst_Pago.First.Forma_pago.id
                End If
                Me.cbxFormaPago.SelectedValue = forma_pago_id
            Else
                ' A sale with lines but no payment gets a default current-account payment. The
                ' same happens below for an invoice without lines.
                If Cls.Factura.lst_Pago.Count = 0 Then
                    Me.Cls.CrearPagoCuentaCorriente()
                End If
            End If
            Me.Cls.ActualizarGrilla(Me.dgvLineas, True)
            Me.CalcularTotalFactura()
        Else
            If Cls.Factura.lst_Pago.Count = 0 Then
                Me.Cls.CrearPagoCuentaCorriente()
            End If
        End If
        ' Binding happens after any default payment is created, so the grid shows it.
        Me.bgsPagos.DataSource = Cls.Factura.lst_Pago
        Me.dgvPago.DataSource = bgsPagos

        ' Retiro posterior is offered only for sales and only when the parameter is non-zero.
        ' Unchecking it on hide keeps a stale value from being saved.
        If parametro.GetValor("USA RETIRO POSTERIOR", Nothing, "Para habilitar la opción de Retiro Posterior en una FC") = 0 OrElse Me.Cls.Factura.tipo_factura <> "VENTA" Then
            chkRetiroPosterior.Visible = False
            chkRetiroPosterior.Checked = False
        Else
            chkRetiroPosterior.Visible = True
        End If

        bgsPagos.ResetBindings(False)
        ' Expects at least one currency; First throws on an empty list.
        lblImporte.Text = ClsEnumerados.Instancia.lst_Moneda.First.simbolo
        ' Interest is applied last, once the payments list is final.
        Me.Cls.AplicarInteresesCtaCte()
        Me.Cls.AplicarInteresesTarjeta()
    End Sub

    ''' <summary>
    ''' Calls cargar once per group of at most 100 ids and concatenates the results. For 250 ids it
    ''' calls with 100, 100 and 50; an empty list makes no call and returns an empty list.
    ''' </summary>
    Private Shared Function EnTandas(Of T)(ByVal ids As List(Of Integer),
                                           ByVal cargar As Func(Of List(Of Integer), List(Of T))) As List(Of T)
        Dim all As New List(Of T)
        Const take As Integer = 100
        For i = 0 To ids.Count - 1 Step take
            all.AddRange(cargar(ids.GetRange(i, Math.Min(take, ids.Count - i))))
        Next
        Return all
    End Function

    Friend Shared Sub PrecargarOrdenesEntrega(ByVal lineas As List(Of factura_linea))
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return
        Dim cn = ClsVariablesSesion.Instancia.getConn
        ' Unsaved lines (id 0 or less) have nothing stored, and duplicates would only repeat ids
        ' in the query.
        Dim ids = lineas.Where(Function(x) x.id > 0).Select(Function(x) x.id).Distinct.ToList
        If ids.Count = 0 Then Return

        Dim all = EnTandas(Of orden_entrega_linea)(ids, Function(lote) orden_entrega_linea.FillListByFacturaLinea(lote, cn))

        ' Groups the results by invoice line. Every saved line then gets its own list, empty when
        ' nothing was found; unsaved lines keep whatever list they had.
        Dim porLinea = all.GroupBy(Function(x) x.factura_linea_id).ToDictionary(Function(g) g.Key, Function(g) g.ToList)
        For Each l In lineas
            If l.id <= 0 Then Continue For
            Dim encontradas As List(Of orden_entrega_linea) = Nothing
            l.lst_OrdenEntregaLinea = If(porLinea.TryGetValue(l.id, encontradas), encontradas, New List(Of orden_entrega_linea))
        Next
    End Sub

    Private Shared Sub PrecargarProductosParaReporte(ByVal lineas As List(Of factura_linea))
        ' Fewer than two lines makes the method return without doing anything.
        If lineas Is Nothing OrElse lineas.Count < 2 Then Return

        For Each l In lineas
            If l.producto_stk_id <= 0 OrElse l.producto_id <= 0 Then Continue For
            ' Skips lines whose stock record points to a different product, so a mismatched
            ' product is never copied onto the line.
            If l.Producto_stk.producto_id <> l.producto_id Then Continue For
            Dim ps = l.Producto_stk
            Dim prodPS = ps.Producto
            ' The stock record's product becomes the line's product only when ids agree, before
            ' the list goes to PrecargarProductosDeLineas.
            If prodPS IsNot Nothing AndAlso prodPS.id = l.producto_id Then
                l.Producto = prodPS
            End If
        Next

        PrecargarProductosDeLineas(lineas)
    End Sub

End Class
