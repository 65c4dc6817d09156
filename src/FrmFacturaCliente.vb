Imports System.ComponentModel
Imports modEntidad.Facturacion
Imports modEntities
Imports modEntities.ClsEnumerados
Imports modStock.DlgProductoStkDetalle
Imports modTesoreria

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmFacturaCliente
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Dispose may run from an explicit Dispose call, from Close on a form shown modelessly, or
        ' from the finalizer. A form shown with ShowDialog is only hidden when it closes, so its
        ' caller must call Dispose for this method to run with disposing True.
        Try
            ' When disposing is False the call comes from the finalizer, so managed objects such
            ' as the component container must not be touched. The Nothing check covers a form
            ' whose container was never created.
            If disposing AndAlso components IsNot Nothing Then
                ' Container.Dispose disposes every component that was added to it and then empties
                ' it. The form's child controls are released separately, by the base Dispose call
                ' in the Finally block.
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base form still releases its handle even if disposing
            ' the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Controls are WithEvents so that Handles clauses can attach to them. They are Friend, so any
    ''' code in the same assembly can reach them.
    ''' </summary>
    Friend WithEvents gbxLineas As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new object to one of them detaches its
    ''' Handles-clause handlers from the old object and attaches them to the new one. Assigning
    ''' Nothing leaves those handlers with no source.
    ''' </summary>
    Friend WithEvents dgvLineas As System.Windows.Forms.DataGridView
    Friend WithEvents btnBuscarProducto As System.Windows.Forms.Button
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtCodigoProducto As System.Windows.Forms.TextBox
    Friend WithEvents gbxProdPed As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cbxTipo As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblSuc As System.Windows.Forms.Label
    Friend WithEvents txtNroFact As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents gbxDatosFactura As System.Windows.Forms.GroupBox
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnSalir As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents PrincipalPanel As System.Windows.Forms.Panel
    Friend WithEvents lblTotalFactura As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents cmsLinea As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnEliminarLinea As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dtpFecha As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtObservacion As System.Windows.Forms.TextBox
    Friend WithEvents gbxPagos As System.Windows.Forms.GroupBox
    Friend WithEvents dgvPago As System.Windows.Forms.DataGridView
    Friend WithEvents lblDiferencia As System.Windows.Forms.Label
    Friend WithEvents lblTotalPago As System.Windows.Forms.Label
    Friend WithEvents cmsPagos As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnAgregarPago As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnModificarPago As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnEliminarPago As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents erpError As System.Windows.Forms.ErrorProvider
    Friend WithEvents btnPromociones As System.Windows.Forms.Button
    ''' <summary>
    ''' From here on, types are written without the System.Windows.Forms qualifier. Both spellings
    ''' name the same types, so mixing them changes nothing at run time.
    ''' </summary>
    Friend WithEvents btnPromoProducto As ToolStripMenuItem
    Friend WithEvents lblPromocion As Label
    Friend WithEvents lblTitulo As Label
    Friend WithEvents btnGuardar As ToolStripButton
    Friend WithEvents btnAgregarDesc As ToolStripMenuItem
    Friend WithEvents cbxVendedor As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnVuelto As ToolStripMenuItem
    Friend WithEvents lblFinanciacion As Label
    Friend WithEvents btnAnularCupon As ToolStripMenuItem
    Friend WithEvents btnBuscarServicio As Button
    Friend WithEvents btnBuscarAnticipo As ToolStripMenuItem
    Friend WithEvents foto As PictureBox
    Friend WithEvents btnAgregarRedondeo As ToolStripMenuItem
    Friend WithEvents lblCantProductos As Label
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents lblTotalCuotas As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents txtLegajo As TextBox
    Friend WithEvents btnRefinanciacion As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents cbxDeposito As ComboBox
    Friend WithEvents btnModificarCliente As Button
    Friend WithEvents cbxFormaPago As ComboBox
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnModificarPrecio As ToolStripMenuItem
    ''' <summary>
    ''' Holding columns as fields lets code reach a column through the field itself, for example
    ''' through its Index or Name. Code does not have to repeat the column's name as a string or
    ''' depend on its position in the grid.
    ''' </summary>
    Friend WithEvents formapagoDataGridView As DataGridViewTextBoxColumn
    Friend WithEvents ImportePesos As DataGridViewTextBoxColumn
    Friend WithEvents colVto As DataGridViewTextBoxColumn
    Friend WithEvents importeDataGridView As DataGridViewTextBoxColumn
    Friend WithEvents loteDataGridView As DataGridViewTextBoxColumn
    Friend WithEvents cuponDataGridView As DataGridViewTextBoxColumn
    Friend WithEvents Conciliado As DataGridViewTextBoxColumn
    Friend WithEvents btnEliminarTodaLinea As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents lblError As Label
    Friend WithEvents btnDetalleCombo As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents btnUbicacion As Button
    Friend WithEvents pnlCuotas As Panel
    Friend WithEvents btnAddPago As Button
    Friend WithEvents nudCuotas As NumericUpDown
    Friend WithEvents Label11 As Label
    Friend WithEvents txtMonto As TextBox
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents btnVerAgrupacion As ToolStripMenuItem
    Friend WithEvents btnBuscarStockActual As ToolStripMenuItem
    Friend WithEvents ucBuscador As modTesoreria.GridFinder
    Friend WithEvents txtMontoMoneda As TextBox
    Friend WithEvents lblImporteMoneda As Label
    Friend WithEvents lblImporte As Label
    Friend WithEvents chkRetiroPosterior As CheckBox
    ''' <summary>
    ''' Cells in a DataGridViewTextBoxColumn are edited in a TextBox. When the column's ValueType is
    ''' not String, the grid parses the typed text, and it raises DataError when the text cannot be
    ''' converted.
    ''' </summary>
    Friend WithEvents colCantidad As DataGridViewTextBoxColumn
    Friend WithEvents codBarra As DataGridViewTextBoxColumn
    Friend WithEvents colProdStkIds As DataGridViewTextBoxColumn
    Friend WithEvents descripcion As DataGridViewTextBoxColumn
    Friend WithEvents Precio As DataGridViewTextBoxColumn
    Friend WithEvents bonificacion As DataGridViewTextBoxColumn
    Friend WithEvents IVA As DataGridViewTextBoxColumn
    Friend WithEvents SubTotal As DataGridViewTextBoxColumn
    Friend WithEvents coldeposito As DataGridViewTextBoxColumn
    Friend WithEvents colDepositoOriginal As DataGridViewTextBoxColumn
    Friend WithEvents producto_id As DataGridViewTextBoxColumn
    Friend WithEvents trabajo_orden_id As DataGridViewTextBoxColumn
    Friend WithEvents promocion_linea_id As DataGridViewTextBoxColumn
    Friend WithEvents producto As DataGridViewTextBoxColumn
    Friend WithEvents v_deposito_id As DataGridViewTextBoxColumn
    Friend WithEvents colLstLineas As DataGridViewTextBoxColumn

    ''' <summary>
    ''' This field is Private, unlike the Friend controls above, so only members of this class can
    ''' read or change it. As a Decimal it holds exact values up to about ±7.9×10^28 and throws
    ''' OverflowException past that range rather than dropping digits.
    ''' </summary>
    Private Diferencia As Decimal

    ''' <summary>
    ''' These totals are Decimal so that sums of money stay exact in base ten. For example, 0.1 +
    ''' 0.2 gives exactly 0.3, where Double would not. Each starts at 0 until it is assigned.
    ''' </summary>
    Private TotalPedido As Decimal
    ''' <summary>
    ''' Decimal keeps the scale of its operands, so 1.50D + 1.0D gives 2.50, which prints as "2.50".
    ''' Comparisons ignore scale, so 2.5D = 2.50D is True.
    ''' </summary>
    Private TotalPago As Decimal
    Private TotalIntereses As Decimal
    ''' <summary>
    ''' Math.Round on a Decimal rounds halves to the even digit by default, so Math.Round(2.345D, 2)
    ''' gives 2.34 and Math.Round(2.355D, 2) gives 2.36. MidpointRounding.AwayFromZero must be
    ''' passed to always round halves up in size.
    ''' </summary>
    Private Total As Decimal
    Private TotalPromo As Decimal
    ''' <summary>
    ''' Decimal division is exact only when the quotient ends. For example, 100D / 3D gives 33.333…
    ''' cut off at 28 or 29 significant digits, so adding three such parts gives 99.999… rather than
    ''' 100.
    ''' </summary>
    Private TotalPromoEsp As Decimal

End Class
