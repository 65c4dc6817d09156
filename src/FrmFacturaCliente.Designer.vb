Partial Public Class FrmFacturaCliente

    'Required by the Windows Form Designer. The handlers have no Handles clause: they are attached here.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.btnGuardar = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnSalir = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.PrincipalPanel = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.lblCantProductos = New System.Windows.Forms.Label()
        Me.lblPromocion = New System.Windows.Forms.Label()
        Me.lblError = New System.Windows.Forms.Label()
        Me.lblTotalFactura = New System.Windows.Forms.Label()
        Me.gbxDatosFactura = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpFecha = New System.Windows.Forms.DateTimePicker()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cbxTipo = New System.Windows.Forms.ComboBox()
        Me.lblSuc = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtNroFact = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtLegajo = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbxVendedor = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnModificarCliente = New System.Windows.Forms.Button()
        Me.btnUbicacion = New System.Windows.Forms.Button()
        Me.chkRetiroPosterior = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtObservacion = New System.Windows.Forms.TextBox()
        Me.gbxLineas = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtCodigoProducto = New System.Windows.Forms.TextBox()
        Me.btnBuscarProducto = New System.Windows.Forms.Button()
        Me.btnBuscarServicio = New System.Windows.Forms.Button()
        Me.btnPromociones = New System.Windows.Forms.Button()
        Me.btnRefinanciacion = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbxDeposito = New System.Windows.Forms.ComboBox()
        Me.gbxProdPed = New System.Windows.Forms.GroupBox()
        Me.pnlGrilla = New System.Windows.Forms.Panel()
        Me.dgvLineas = New System.Windows.Forms.DataGridView()
        Me.colCantidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.codBarra = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colProdStkIds = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.descripcion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Precio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.bonificacion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IVA = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubTotal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.coldeposito = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDepositoOriginal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.producto_id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.trabajo_orden_id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.promocion_linea_id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.producto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.v_deposito_id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLstLineas = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsLinea = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnEliminarLinea = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnEliminarTodaLinea = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAgregarDesc = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnModificarPrecio = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPromoProducto = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAgregarRedondeo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDetalleCombo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnVerAgrupacion = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnBuscarStockActual = New System.Windows.Forms.ToolStripMenuItem()
        Me.foto = New System.Windows.Forms.PictureBox()
        Me.ucBuscador = New modTesoreria.GridFinder()
        Me.gbxPagos = New System.Windows.Forms.GroupBox()
        Me.dgvPago = New System.Windows.Forms.DataGridView()
        Me.formapagoDataGridView = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ImportePesos = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colVto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.importeDataGridView = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.loteDataGridView = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cuponDataGridView = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Conciliado = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsPagos = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnAgregarPago = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnModificarPago = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnEliminarPago = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnVuelto = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAnularCupon = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnBuscarAnticipo = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.cbxFormaPago = New System.Windows.Forms.ComboBox()
        Me.lblImporte = New System.Windows.Forms.Label()
        Me.txtMonto = New System.Windows.Forms.TextBox()
        Me.lblImporteMoneda = New System.Windows.Forms.Label()
        Me.txtMontoMoneda = New System.Windows.Forms.TextBox()
        Me.pnlCuotas = New System.Windows.Forms.Panel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.nudCuotas = New System.Windows.Forms.NumericUpDown()
        Me.lblTotalCuotas = New System.Windows.Forms.Label()
        Me.btnAddPago = New System.Windows.Forms.Button()
        Me.lblTotalPago = New System.Windows.Forms.Label()
        Me.lblDiferencia = New System.Windows.Forms.Label()
        Me.lblFinanciacion = New System.Windows.Forms.Label()
        Me.erpError = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolStrip2.SuspendLayout()
        Me.PrincipalPanel.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.gbxDatosFactura.SuspendLayout()
        Me.gbxLineas.SuspendLayout()
        Me.gbxProdPed.SuspendLayout()
        CType(Me.dgvLineas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsLinea.SuspendLayout()
        CType(Me.foto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxPagos.SuspendLayout()
        CType(Me.dgvPago, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsPagos.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.pnlCuotas.SuspendLayout()
        CType(Me.nudCuotas, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.erpError, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip2 (outside PrincipalPanel, so Salir works while the panel is disabled)
        '
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnGuardar, Me.ToolStripSeparator1, Me.btnSalir, Me.ToolStripSeparator2, Me.ToolStripLabel1})
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Text = "Guardar"
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.btnSalir.Name = "btnSalir"
        Me.btnSalir.Text = "Salir"
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Text = "F3: buscar en la grilla"
        '
        'PrincipalPanel: title on top, totals footer (Panel4) at the bottom, the four groups in TableLayoutPanel1
        '
        Me.PrincipalPanel.Controls.Add(Me.TableLayoutPanel1)
        Me.PrincipalPanel.Controls.Add(Me.Panel4)
        Me.PrincipalPanel.Controls.Add(Me.lblTitulo)
        Me.PrincipalPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrincipalPanel.Name = "PrincipalPanel"
        Me.lblTitulo.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.Size = New System.Drawing.Size(1100, 30)
        Me.lblTitulo.Text = "Factura"
        Me.lblTitulo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 180.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.gbxDatosFactura, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.gbxProdPed, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.gbxPagos, 0, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Panel4: totals footer
        '
        Me.Panel4.Controls.Add(Me.lblCantProductos)
        Me.Panel4.Controls.Add(Me.lblPromocion)
        Me.Panel4.Controls.Add(Me.lblError)
        Me.Panel4.Controls.Add(Me.lblTotalFactura)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(1100, 30)
        Me.lblCantProductos.AutoSize = True
        Me.lblCantProductos.Location = New System.Drawing.Point(10, 8)
        Me.lblCantProductos.Name = "lblCantProductos"
        Me.lblCantProductos.Text = "0"
        Me.lblPromocion.AutoSize = True
        Me.lblPromocion.Location = New System.Drawing.Point(200, 8)
        Me.lblPromocion.Name = "lblPromocion"
        Me.lblError.AutoSize = True
        Me.lblError.Location = New System.Drawing.Point(500, 8)
        Me.lblError.Name = "lblError"
        Me.lblError.Text = "Límite de líneas"
        Me.lblError.Visible = False
        Me.lblTotalFactura.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTotalFactura.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblTotalFactura.Location = New System.Drawing.Point(880, 4)
        Me.lblTotalFactura.Name = "lblTotalFactura"
        Me.lblTotalFactura.Size = New System.Drawing.Size(210, 24)
        Me.lblTotalFactura.Text = "0"
        Me.lblTotalFactura.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbxDatosFactura: invoice header
        '
        Me.gbxDatosFactura.Controls.Add(Me.Label1)
        Me.gbxDatosFactura.Controls.Add(Me.dtpFecha)
        Me.gbxDatosFactura.Controls.Add(Me.Label7)
        Me.gbxDatosFactura.Controls.Add(Me.cbxTipo)
        Me.gbxDatosFactura.Controls.Add(Me.lblSuc)
        Me.gbxDatosFactura.Controls.Add(Me.Label5)
        Me.gbxDatosFactura.Controls.Add(Me.txtNroFact)
        Me.gbxDatosFactura.Controls.Add(Me.Label8)
        Me.gbxDatosFactura.Controls.Add(Me.txtLegajo)
        Me.gbxDatosFactura.Controls.Add(Me.Label4)
        Me.gbxDatosFactura.Controls.Add(Me.cbxVendedor)
        Me.gbxDatosFactura.Controls.Add(Me.Label3)
        Me.gbxDatosFactura.Controls.Add(Me.btnModificarCliente)
        Me.gbxDatosFactura.Controls.Add(Me.btnUbicacion)
        Me.gbxDatosFactura.Controls.Add(Me.chkRetiroPosterior)
        Me.gbxDatosFactura.Controls.Add(Me.Label6)
        Me.gbxDatosFactura.Controls.Add(Me.txtObservacion)
        Me.gbxDatosFactura.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbxDatosFactura.Name = "gbxDatosFactura"
        Me.gbxDatosFactura.Text = "Datos de la factura"
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Fecha"
        Me.dtpFecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpFecha.Location = New System.Drawing.Point(60, 20)
        Me.dtpFecha.Name = "dtpFecha"
        Me.dtpFecha.Size = New System.Drawing.Size(110, 20)
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(185, 23)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Tipo"
        Me.cbxTipo.Location = New System.Drawing.Point(220, 20)
        Me.cbxTipo.Name = "cbxTipo"
        Me.cbxTipo.Size = New System.Drawing.Size(50, 21)
        Me.lblSuc.Location = New System.Drawing.Point(280, 23)
        Me.lblSuc.Name = "lblSuc"
        Me.lblSuc.Size = New System.Drawing.Size(45, 17)
        Me.lblSuc.Text = "0000"
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(325, 23)
        Me.Label5.Name = "Label5"
        Me.Label5.Text = "-"
        Me.txtNroFact.Location = New System.Drawing.Point(340, 20)
        Me.txtNroFact.MaxLength = 8
        Me.txtNroFact.Name = "txtNroFact"
        Me.txtNroFact.Size = New System.Drawing.Size(80, 20)
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(435, 23)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "Legajo"
        Me.txtLegajo.Location = New System.Drawing.Point(485, 20)
        Me.txtLegajo.Name = "txtLegajo"
        Me.txtLegajo.Size = New System.Drawing.Size(100, 20)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(600, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Vendedor"
        Me.cbxVendedor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxVendedor.Location = New System.Drawing.Point(665, 20)
        Me.cbxVendedor.Name = "cbxVendedor"
        Me.cbxVendedor.Size = New System.Drawing.Size(220, 21)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(10, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Cliente"
        Me.btnModificarCliente.Location = New System.Drawing.Point(60, 48)
        Me.btnModificarCliente.Name = "btnModificarCliente"
        Me.btnModificarCliente.Size = New System.Drawing.Size(130, 24)
        Me.btnModificarCliente.Text = "Modificar Cliente"
        Me.btnUbicacion.Location = New System.Drawing.Point(200, 48)
        Me.btnUbicacion.Name = "btnUbicacion"
        Me.btnUbicacion.Size = New System.Drawing.Size(90, 24)
        Me.btnUbicacion.Text = "Ubicación"
        Me.btnUbicacion.Visible = False
        Me.chkRetiroPosterior.AutoSize = True
        Me.chkRetiroPosterior.Location = New System.Drawing.Point(300, 52)
        Me.chkRetiroPosterior.Name = "chkRetiroPosterior"
        Me.chkRetiroPosterior.Text = "Retiro posterior"
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 83)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Observación"
        Me.txtObservacion.Location = New System.Drawing.Point(85, 78)
        Me.txtObservacion.Multiline = True
        Me.txtObservacion.Name = "txtObservacion"
        Me.txtObservacion.Size = New System.Drawing.Size(800, 34)
        '
        'gbxLineas: line entry, inside gbxProdPed above pnlGrilla (a credit note disables only the entry; payments-only disables both)
        '
        Me.gbxLineas.Controls.Add(Me.Label13)
        Me.gbxLineas.Controls.Add(Me.txtCodigoProducto)
        Me.gbxLineas.Controls.Add(Me.btnBuscarProducto)
        Me.gbxLineas.Controls.Add(Me.btnBuscarServicio)
        Me.gbxLineas.Controls.Add(Me.btnPromociones)
        Me.gbxLineas.Controls.Add(Me.btnRefinanciacion)
        Me.gbxLineas.Controls.Add(Me.Label2)
        Me.gbxLineas.Controls.Add(Me.cbxDeposito)
        Me.gbxLineas.Dock = System.Windows.Forms.DockStyle.Top
        Me.gbxLineas.Height = 55
        Me.gbxLineas.Name = "gbxLineas"
        Me.gbxLineas.Text = "Líneas"
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 23)
        Me.Label13.Name = "Label13"
        Me.Label13.Text = "Código"
        Me.txtCodigoProducto.Location = New System.Drawing.Point(60, 20)
        Me.txtCodigoProducto.Name = "txtCodigoProducto"
        Me.txtCodigoProducto.Size = New System.Drawing.Size(150, 20)
        Me.btnBuscarProducto.Enabled = False
        Me.btnBuscarProducto.Location = New System.Drawing.Point(220, 18)
        Me.btnBuscarProducto.Name = "btnBuscarProducto"
        Me.btnBuscarProducto.Size = New System.Drawing.Size(80, 24)
        Me.btnBuscarProducto.Text = "Producto"
        Me.btnBuscarServicio.Location = New System.Drawing.Point(305, 18)
        Me.btnBuscarServicio.Name = "btnBuscarServicio"
        Me.btnBuscarServicio.Size = New System.Drawing.Size(80, 24)
        Me.btnBuscarServicio.Text = "Servicio"
        Me.btnPromociones.Location = New System.Drawing.Point(390, 18)
        Me.btnPromociones.Name = "btnPromociones"
        Me.btnPromociones.Size = New System.Drawing.Size(90, 24)
        Me.btnPromociones.Text = "Promociones"
        Me.btnRefinanciacion.Location = New System.Drawing.Point(485, 18)
        Me.btnRefinanciacion.Name = "btnRefinanciacion"
        Me.btnRefinanciacion.Size = New System.Drawing.Size(100, 24)
        Me.btnRefinanciacion.Text = "Refinanciación"
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(600, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Depósito"
        Me.cbxDeposito.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDeposito.Enabled = False
        Me.cbxDeposito.Location = New System.Drawing.Point(665, 20)
        Me.cbxDeposito.Name = "cbxDeposito"
        Me.cbxDeposito.Size = New System.Drawing.Size(220, 21)
        '
        'gbxProdPed: line entry and pnlGrilla, the lines grid with the photo and the finder over it
        '
        Me.gbxProdPed.Controls.Add(Me.pnlGrilla)
        Me.gbxProdPed.Controls.Add(Me.gbxLineas)
        Me.pnlGrilla.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGrilla.Size = New System.Drawing.Size(1094, 300)
        Me.pnlGrilla.Controls.Add(Me.ucBuscador)
        Me.pnlGrilla.Controls.Add(Me.foto)
        Me.pnlGrilla.Controls.Add(Me.dgvLineas)
        Me.gbxProdPed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbxProdPed.Name = "gbxProdPed"
        Me.gbxProdPed.Text = "Productos"
        Me.dgvLineas.AllowUserToAddRows = False
        Me.dgvLineas.AllowUserToDeleteRows = False
        Me.dgvLineas.AutoGenerateColumns = False
        Me.dgvLineas.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCantidad, Me.codBarra, Me.colProdStkIds, Me.descripcion, Me.Precio, Me.bonificacion, Me.IVA, Me.SubTotal, Me.coldeposito, Me.colDepositoOriginal, Me.producto_id, Me.trabajo_orden_id, Me.promocion_linea_id, Me.producto, Me.v_deposito_id, Me.colLstLineas})
        Me.dgvLineas.ContextMenuStrip = Me.cmsLinea
        Me.dgvLineas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvLineas.MultiSelect = True
        Me.dgvLineas.Name = "dgvLineas"
        Me.dgvLineas.ReadOnly = True
        Me.dgvLineas.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.colCantidad.DataPropertyName = "cant"
        Me.colCantidad.HeaderText = "Cant."
        Me.colCantidad.Name = "colCantidad"
        Me.colCantidad.Width = 50
        Me.codBarra.DataPropertyName = "v_CodigoBarra"
        Me.codBarra.HeaderText = "Código"
        Me.codBarra.Name = "codBarra"
        Me.colProdStkIds.DataPropertyName = "vProductoStkIDs"
        Me.colProdStkIds.HeaderText = "IDs Stock"
        Me.colProdStkIds.Name = "colProdStkIds"
        Me.descripcion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.descripcion.DataPropertyName = "descripcion"
        Me.descripcion.HeaderText = "Descripción"
        Me.descripcion.Name = "descripcion"
        Me.Precio.DataPropertyName = "precio"
        Me.Precio.HeaderText = "Precio"
        Me.Precio.Name = "Precio"
        Me.bonificacion.DataPropertyName = "bonificacion"
        Me.bonificacion.HeaderText = "Bonificación"
        Me.bonificacion.Name = "bonificacion"
        Me.IVA.DataPropertyName = "vImporteIva"
        Me.IVA.HeaderText = "IVA"
        Me.IVA.Name = "IVA"
        Me.SubTotal.DataPropertyName = "v_Subtotal"
        Me.SubTotal.HeaderText = "SubTotal"
        Me.SubTotal.Name = "SubTotal"
        Me.SubTotal.DefaultCellStyle.Format = "N2"
        Me.coldeposito.DataPropertyName = "deposito"
        Me.coldeposito.HeaderText = "Depósito"
        Me.coldeposito.Name = "coldeposito"
        Me.colDepositoOriginal.DataPropertyName = "depositoOriginal"
        Me.colDepositoOriginal.HeaderText = "Depósito original"
        Me.colDepositoOriginal.Name = "colDepositoOriginal"
        Me.colDepositoOriginal.Visible = False
        Me.producto_id.DataPropertyName = "producto_id"
        Me.producto_id.Name = "producto_id"
        Me.producto_id.Visible = False
        Me.trabajo_orden_id.DataPropertyName = "orden_id"
        Me.trabajo_orden_id.Name = "trabajo_orden_id"
        Me.trabajo_orden_id.Visible = False
        Me.promocion_linea_id.DataPropertyName = "promocion_linea_id"
        Me.promocion_linea_id.Name = "promocion_linea_id"
        Me.promocion_linea_id.Visible = False
        Me.producto.DataPropertyName = "Producto"
        Me.producto.Name = "producto"
        Me.producto.Visible = False
        Me.v_deposito_id.DataPropertyName = "v_deposito_id"
        Me.v_deposito_id.Name = "v_deposito_id"
        Me.v_deposito_id.Visible = False
        Me.colLstLineas.DataPropertyName = "lstFacturaLinea"
        Me.colLstLineas.Name = "colLstLineas"
        Me.colLstLineas.Visible = False
        Me.foto.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.foto.Location = New System.Drawing.Point(930, 5)
        Me.foto.Name = "foto"
        Me.foto.Size = New System.Drawing.Size(150, 150)
        Me.foto.Visible = False
        Me.ucBuscador.Location = New System.Drawing.Point(10, 5)
        Me.ucBuscador.Name = "ucBuscador"
        Me.ucBuscador.Visible = False
        '
        'cmsLinea (menu of dgvLineas)
        '
        Me.cmsLinea.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnEliminarLinea, Me.btnEliminarTodaLinea, Me.ToolStripSeparator3, Me.btnAgregarDesc, Me.btnModificarPrecio, Me.btnPromoProducto, Me.btnAgregarRedondeo, Me.ToolStripSeparator4, Me.btnDetalleCombo, Me.ToolStripSeparator5, Me.btnVerAgrupacion, Me.btnBuscarStockActual})
        Me.cmsLinea.Name = "cmsLinea"
        Me.btnEliminarLinea.Name = "btnEliminarLinea"
        Me.btnEliminarLinea.Text = "Eliminar línea"
        Me.btnEliminarTodaLinea.Name = "btnEliminarTodaLinea"
        Me.btnEliminarTodaLinea.Text = "Eliminar toda la línea"
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.btnAgregarDesc.Name = "btnAgregarDesc"
        Me.btnAgregarDesc.Text = "Modificar descripción"
        Me.btnModificarPrecio.Name = "btnModificarPrecio"
        Me.btnModificarPrecio.Text = "Modificar precio"
        Me.btnPromoProducto.Name = "btnPromoProducto"
        Me.btnPromoProducto.Text = "Agregar Promoción"
        Me.btnAgregarRedondeo.Name = "btnAgregarRedondeo"
        Me.btnAgregarRedondeo.Text = "Agregar redondeo"
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.btnDetalleCombo.Name = "btnDetalleCombo"
        Me.btnDetalleCombo.Text = "Detalle del combo"
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.btnVerAgrupacion.Name = "btnVerAgrupacion"
        Me.btnVerAgrupacion.Text = "Ver agrupación"
        Me.btnBuscarStockActual.Name = "btnBuscarStockActual"
        Me.btnBuscarStockActual.Text = "Buscar Stock Actual"
        '
        'gbxPagos: payments grid, payment entry (GroupBox4) and payment totals
        '
        Me.gbxPagos.Controls.Add(Me.dgvPago)
        Me.gbxPagos.Controls.Add(Me.GroupBox4)
        Me.gbxPagos.Controls.Add(Me.lblTotalPago)
        Me.gbxPagos.Controls.Add(Me.lblDiferencia)
        Me.gbxPagos.Controls.Add(Me.lblFinanciacion)
        Me.gbxPagos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbxPagos.Name = "gbxPagos"
        Me.gbxPagos.Text = "Pagos"
        Me.dgvPago.AllowUserToAddRows = False
        Me.dgvPago.AllowUserToDeleteRows = False
        Me.dgvPago.AutoGenerateColumns = False
        Me.dgvPago.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.formapagoDataGridView, Me.ImportePesos, Me.colVto, Me.importeDataGridView, Me.loteDataGridView, Me.cuponDataGridView, Me.Conciliado})
        Me.dgvPago.ContextMenuStrip = Me.cmsPagos
        Me.dgvPago.Location = New System.Drawing.Point(10, 20)
        Me.dgvPago.MultiSelect = False
        Me.dgvPago.Name = "dgvPago"
        Me.dgvPago.ReadOnly = True
        Me.dgvPago.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvPago.Size = New System.Drawing.Size(620, 135)
        Me.formapagoDataGridView.DataPropertyName = "vFormaPago"
        Me.formapagoDataGridView.HeaderText = "Forma de pago"
        Me.formapagoDataGridView.Name = "formapagoDataGridView"
        Me.formapagoDataGridView.Width = 150
        Me.ImportePesos.DataPropertyName = "ImportePesos"
        Me.ImportePesos.HeaderText = "Importe $"
        Me.ImportePesos.Name = "ImportePesos"
        Me.colVto.DataPropertyName = "v_PrimerVencimiento"
        Me.colVto.HeaderText = "Vencimiento"
        Me.colVto.Name = "colVto"
        Me.importeDataGridView.DataPropertyName = "importe"
        Me.importeDataGridView.HeaderText = "Importe"
        Me.importeDataGridView.Name = "importeDataGridView"
        Me.loteDataGridView.DataPropertyName = "lote"
        Me.loteDataGridView.HeaderText = "Lote"
        Me.loteDataGridView.Name = "loteDataGridView"
        Me.loteDataGridView.Width = 50
        Me.cuponDataGridView.DataPropertyName = "cupon"
        Me.cuponDataGridView.HeaderText = "Cupón"
        Me.cuponDataGridView.Name = "cuponDataGridView"
        Me.cuponDataGridView.Width = 50
        Me.Conciliado.DataPropertyName = "conciliado"
        Me.Conciliado.HeaderText = "Conciliado"
        Me.Conciliado.Name = "Conciliado"
        Me.Conciliado.Width = 60
        '
        'cmsPagos (menu of dgvPago)
        '
        Me.cmsPagos.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnAgregarPago, Me.btnModificarPago, Me.btnEliminarPago, Me.btnVuelto, Me.btnAnularCupon, Me.btnBuscarAnticipo})
        Me.cmsPagos.Name = "cmsPagos"
        Me.btnAgregarPago.Name = "btnAgregarPago"
        Me.btnAgregarPago.Text = "Agregar pago"
        Me.btnModificarPago.Name = "btnModificarPago"
        Me.btnModificarPago.Text = "Modificar pago"
        Me.btnEliminarPago.Name = "btnEliminarPago"
        Me.btnEliminarPago.Text = "Eliminar pago"
        Me.btnVuelto.Name = "btnVuelto"
        Me.btnVuelto.Text = "Vuelto"
        Me.btnAnularCupon.Name = "btnAnularCupon"
        Me.btnAnularCupon.Text = "Anular cupón"
        Me.btnBuscarAnticipo.Name = "btnBuscarAnticipo"
        Me.btnBuscarAnticipo.Text = "Buscar anticipo"
        '
        'GroupBox4: payment entry
        '
        Me.GroupBox4.Controls.Add(Me.cbxFormaPago)
        Me.GroupBox4.Controls.Add(Me.pnlCuotas)
        Me.GroupBox4.Controls.Add(Me.lblImporte)
        Me.GroupBox4.Controls.Add(Me.txtMonto)
        Me.GroupBox4.Controls.Add(Me.lblImporteMoneda)
        Me.GroupBox4.Controls.Add(Me.txtMontoMoneda)
        Me.GroupBox4.Controls.Add(Me.btnAddPago)
        Me.GroupBox4.Location = New System.Drawing.Point(640, 14)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(270, 141)
        Me.GroupBox4.Text = "Forma de pago"
        Me.cbxFormaPago.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxFormaPago.Location = New System.Drawing.Point(10, 20)
        Me.cbxFormaPago.Name = "cbxFormaPago"
        Me.cbxFormaPago.Size = New System.Drawing.Size(250, 21)
        Me.pnlCuotas.Controls.Add(Me.Label11)
        Me.pnlCuotas.Controls.Add(Me.nudCuotas)
        Me.pnlCuotas.Controls.Add(Me.lblTotalCuotas)
        Me.pnlCuotas.Location = New System.Drawing.Point(10, 47)
        Me.pnlCuotas.Name = "pnlCuotas"
        Me.pnlCuotas.Size = New System.Drawing.Size(250, 26)
        Me.pnlCuotas.Visible = False
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(0, 5)
        Me.Label11.Name = "Label11"
        Me.Label11.Text = "Cuotas"
        Me.nudCuotas.Location = New System.Drawing.Point(50, 2)
        Me.nudCuotas.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudCuotas.Name = "nudCuotas"
        Me.nudCuotas.Size = New System.Drawing.Size(50, 20)
        Me.nudCuotas.Value = New Decimal(New Integer() {1, 0, 0, 0})
        Me.lblTotalCuotas.AutoSize = True
        Me.lblTotalCuotas.Location = New System.Drawing.Point(110, 5)
        Me.lblTotalCuotas.Name = "lblTotalCuotas"
        Me.lblImporte.AutoSize = True
        Me.lblImporte.Location = New System.Drawing.Point(10, 83)
        Me.lblImporte.Name = "lblImporte"
        Me.lblImporte.Text = "$"
        Me.txtMonto.Location = New System.Drawing.Point(35, 80)
        Me.txtMonto.Name = "txtMonto"
        Me.txtMonto.Size = New System.Drawing.Size(90, 20)
        Me.lblImporteMoneda.AutoSize = True
        Me.lblImporteMoneda.Location = New System.Drawing.Point(135, 83)
        Me.lblImporteMoneda.Name = "lblImporteMoneda"
        Me.lblImporteMoneda.Visible = False
        Me.txtMontoMoneda.Location = New System.Drawing.Point(165, 80)
        Me.txtMontoMoneda.Name = "txtMontoMoneda"
        Me.txtMontoMoneda.ReadOnly = True
        Me.txtMontoMoneda.Size = New System.Drawing.Size(95, 20)
        Me.txtMontoMoneda.Visible = False
        Me.btnAddPago.Location = New System.Drawing.Point(10, 108)
        Me.btnAddPago.Name = "btnAddPago"
        Me.btnAddPago.Size = New System.Drawing.Size(115, 26)
        Me.btnAddPago.Text = "Agregar pago"
        Me.lblTotalPago.AutoSize = True
        Me.lblTotalPago.Location = New System.Drawing.Point(920, 25)
        Me.lblTotalPago.Name = "lblTotalPago"
        Me.lblTotalPago.Text = "0"
        Me.lblDiferencia.AutoSize = True
        Me.lblDiferencia.Location = New System.Drawing.Point(920, 55)
        Me.lblDiferencia.Name = "lblDiferencia"
        Me.lblFinanciacion.AutoSize = True
        Me.lblFinanciacion.Location = New System.Drawing.Point(920, 85)
        Me.lblFinanciacion.Name = "lblFinanciacion"
        '
        'erpError
        '
        Me.erpError.ContainerControl = Me
        '
        'FrmFacturaCliente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1100, 720)
        Me.Controls.Add(Me.PrincipalPanel)
        Me.Controls.Add(Me.ToolStrip2)
        Me.KeyPreview = True
        Me.Name = "FrmFacturaCliente"
        Me.Text = "Factura de Cliente"
        '
        'Event wiring
        '
        AddHandler Me.btnGuardar.Click, AddressOf Me.tsbGuardar_Click
        AddHandler Me.btnSalir.Click, AddressOf Me.btnSalir_Click
        AddHandler Me.btnBuscarProducto.Click, AddressOf Me.btnBuscarProducto_Click
        AddHandler Me.txtCodigoProducto.KeyPress, AddressOf Me.txtCodigoProducto_KeyPress
        AddHandler Me.btnBuscarServicio.Click, AddressOf Me.btnBuscarServicio_Click
        AddHandler Me.btnPromociones.Click, AddressOf Me.btnPromociones_Click
        AddHandler Me.btnPromoProducto.Click, AddressOf Me.btnPromoProducto_Click
        AddHandler Me.btnEliminarLinea.Click, AddressOf Me.btnEliminarLinea_Click
        AddHandler Me.btnEliminarTodaLinea.Click, AddressOf Me.EliminarTodaLaLineaToolStripMenuItem_Click
        AddHandler Me.btnAgregarDesc.Click, AddressOf Me.btnAgregarDesc_Click
        AddHandler Me.cmsLinea.Opening, AddressOf Me.cmsLinea_Opening
        AddHandler Me.cbxTipo.Validating, AddressOf Me.cbxTipo_Validating
        AddHandler Me.cbxVendedor.Validating, AddressOf Me.cbxVendedor_Validating
        AddHandler Me.dtpFecha.Validating, AddressOf Me.dtpFecha_Validating
        AddHandler Me.txtNroFact.KeyPress, AddressOf Me.txtNroFact_KeyPress
        AddHandler Me.txtNroFact.Leave, AddressOf Me.txtNroFact_Leave
        AddHandler Me.cbxTipo.SelectedIndexChanged, AddressOf Me.cbxTipo_SelectedIndexChanged
        AddHandler Me.dgvLineas.RowsAdded, AddressOf Me.dgvLineas_RowsAdded
        AddHandler Me.dgvLineas.RowsRemoved, AddressOf Me.dgvLineas_RowsRemoved
        AddHandler Me.dgvLineas.DataBindingComplete, AddressOf Me.dgvLineas_DataBindingComplete
        AddHandler Me.dgvLineas.SelectionChanged, AddressOf Me.dgvLineas_SelectionChanged
        AddHandler Me.dgvPago.SelectionChanged, AddressOf Me.dgvPago_SelectionChanged
        AddHandler Me.dgvPago.RowsAdded, AddressOf Me.dgvPago_RowsAdded
        AddHandler Me.dgvPago.RowsRemoved, AddressOf Me.dgvPago_RowsRemoved
        AddHandler Me.btnAgregarPago.Click, AddressOf Me.btnAgregarPago_Click
        AddHandler Me.btnModificarPago.Click, AddressOf Me.btnModificarPago_Click
        AddHandler Me.btnEliminarPago.Click, AddressOf Me.btnEliminarPago_Click
        AddHandler Me.btnVuelto.Click, AddressOf Me.VueltoToolStripMenuItem_Click
        AddHandler Me.btnAnularCupon.Click, AddressOf Me.btnAnularCupon_Click
        AddHandler Me.cmsPagos.Opening, AddressOf Me.cmsPagos_Opening
        AddHandler Me.btnModificarCliente.Click, AddressOf Me.btnModificarCliente_Click
        AddHandler Me.btnBuscarAnticipo.Click, AddressOf Me.btnAgregarAnticipo_Click
        AddHandler Me.foto.Click, AddressOf Me.foto_Click
        AddHandler Me.btnAgregarRedondeo.Click, AddressOf Me.AgregarRedondeoToolStripMenuItem_Click
        AddHandler Me.nudCuotas.ValueChanged, AddressOf Me.nudCuotas_ValueChanged
        AddHandler Me.btnRefinanciacion.Click, AddressOf Me.btnRefinanciacion_Click
        AddHandler Me.dtpFecha.KeyPress, AddressOf Me.dtpFecha_KeyPress
        AddHandler Me.cbxTipo.KeyPress, AddressOf Me.cbxTipo_KeyPress
        AddHandler Me.txtLegajo.KeyPress, AddressOf Me.txtLegajo_KeyPress
        AddHandler Me.cbxDeposito.KeyPress, AddressOf Me.cbxDeposito_KeyPress
        AddHandler Me.nudCuotas.KeyPress, AddressOf Me.nudCuotas_KeyPress
        AddHandler Me.txtMonto.KeyPress, AddressOf Me.txtMonto_KeyPress
        AddHandler Me.cbxFormaPago.KeyPress, AddressOf Me.cbxFormaPago_KeyPress
        AddHandler Me.cbxVendedor.KeyDown, AddressOf Me.cbxVendedor_KeyDown
        AddHandler Me.nudCuotas.Enter, AddressOf Me.nudCuotas_Enter
        AddHandler Me.cbxFormaPago.SelectedIndexChanged, AddressOf Me.cbxFormaPago_SelectedIndexChanged
        AddHandler Me.cbxVendedor.SelectedIndexChanged, AddressOf Me.cbxVendedor_SelectedIndexChanged
        AddHandler Me.btnAddPago.Click, AddressOf Me.btnAddPago_Click
        AddHandler Me.btnUbicacion.Click, AddressOf Me.btnUbicacion_Click
        AddHandler Me.btnVerAgrupacion.Click, AddressOf Me.btnVerAgrupacion_Click
        AddHandler Me.btnBuscarStockActual.Click, AddressOf Me.btnBuscarStockActual_Click
        AddHandler Me.btnModificarPrecio.Click, AddressOf Me.btnModificarPrecio_Click
        AddHandler Me.btnModificarCliente.Validating, AddressOf Me.btnModificarCliente_Validating
        AddHandler Me.dgvPago.DataBindingComplete, AddressOf Me.dgvPago_DataBindingComplete
        ' Mono adds data-bound rows without raising RowsAdded: its handlers run when the binding completes.
        AddHandler Me.dgvLineas.DataBindingComplete, Sub(s, e) If Me.dgvLineas.RowCount > 0 Then Me.dgvLineas_RowsAdded(s, Nothing)
        ' dgvPago (bound through bgsPagos) refills its rows on each reset of the list, after it was bound.
        AddHandler Me.dgvPago.DataSourceChanged, Sub()
                                                     AddHandler Me.bgsPagos.ListChanged, Sub(s, e) If Me.dgvPago.RowCount > 0 Then Me.dgvPago_RowsAdded(Me.dgvPago, Nothing)
                                                 End Sub
        AddHandler Me.dgvLineas.CellDoubleClick, AddressOf Me.dgvLineas_CellDoubleClick
        AddHandler Me.btnDetalleCombo.Click, AddressOf Me.btnDetalleCombo_Click
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.pnlCuotas.ResumeLayout(False)
        Me.pnlCuotas.PerformLayout()
        CType(Me.nudCuotas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.cmsPagos.ResumeLayout(False)
        CType(Me.dgvPago, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxPagos.ResumeLayout(False)
        Me.gbxPagos.PerformLayout()
        CType(Me.foto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsLinea.ResumeLayout(False)
        CType(Me.dgvLineas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxProdPed.ResumeLayout(False)
        Me.gbxLineas.ResumeLayout(False)
        Me.gbxLineas.PerformLayout()
        Me.gbxDatosFactura.ResumeLayout(False)
        Me.gbxDatosFactura.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.PrincipalPanel.ResumeLayout(False)
        CType(Me.erpError, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Private pnlGrilla As System.Windows.Forms.Panel

End Class
