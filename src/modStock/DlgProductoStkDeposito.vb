Imports modEntities
Imports modFunciones
''' <summary>
''' Searches the stock units in stock in a depot by id, code or description, leaving out the units that are
''' already on the invoice, and the products without stock control (es_producto_stk 0) by code or description,
''' each as a unit of cantidad 0 carrying the product; lets the user pick several. OK → Tag = List(Of producto_stk).
''' </summary>
Public Class DlgProductoStkDeposito
    Inherits Form

    Private Const MaxFilas As Integer = 200

    Private ReadOnly lblBuscar As New Label
    Private WithEvents txtBuscar As New TextBox
    Private WithEvents btnBuscar As New Button
    Private ReadOnly lblDeposito As New Label
    Private WithEvents dgvProductos As New DataGridView
    Private WithEvents btnAceptar As New Button
    Private WithEvents btnCancelar As New Button
    Private ReadOnly colSel As New DataGridViewCheckBoxColumn With {.HeaderText = "Sel", .Width = 40}

    Private ReadOnly _deposito_id As Integer
    Private ReadOnly _excluir As New HashSet(Of Integer)

    ''' <param name="buscados">Units already found (shown first instead of a search when there are any).</param>
    ''' <param name="texto">The text to search at start.</param>
    ''' <param name="excluir">Units already on the invoice: never offered.</param>
    ''' <param name="deposito">The depot (a deposito, or its id) whose stock is searched; Nothing = any depot.</param>
    Public Sub New(buscados As List(Of producto_stk), b2 As Boolean, texto As String, b4 As Boolean, excluir As List(Of producto_stk),
                   deposito As Object, b7 As Boolean, b8 As Boolean, b9 As Boolean, b10 As Boolean, b11 As Boolean,
                   n12 As Integer, o13 As Object, esId As Boolean, b15 As Boolean, o16 As Object, n17 As Integer,
                   b18 As Boolean, b19 As Boolean, o20 As Object, b21 As Boolean, o22 As Object)
        _deposito_id = ClsProductoStkExt.IdDeposito(deposito)
        If excluir IsNot Nothing Then
            For Each ps In excluir.Where(Function(x) x IsNot Nothing AndAlso x.id > 0)
                _excluir.Add(ps.id)
            Next
        End If

        Armar(If(TypeOf deposito Is deposito, DirectCast(deposito, deposito).nombre, ""))
        txtBuscar.Text = If(texto, "").Trim

        Dim iniciales = If(buscados, New List(Of producto_stk)).Where(Function(x) x IsNot Nothing AndAlso x.id > 0 AndAlso Not _excluir.Contains(x.id)).ToList
        If iniciales.Count > 0 Then
            Mostrar(iniciales)
        ElseIf txtBuscar.Text <> "" Then
            Buscar(False)
        End If
    End Sub

    Private Sub Armar(nombreDeposito As String)
        Text = "Buscar productos en stock"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(700, 420)
        MinimizeBox = False

        lblBuscar.SetBounds(10, 12, 110, 20)
        lblBuscar.Text = "ID, código o texto:"
        txtBuscar.SetBounds(122, 9, 300, 22)
        btnBuscar.SetBounds(428, 8, 75, 24)
        btnBuscar.Text = "Buscar"
        lblDeposito.SetBounds(510, 12, 180, 20)
        lblDeposito.Text = If(nombreDeposito = "", "Todos los depósitos", "Depósito: " & nombreDeposito)
        With dgvProductos
            .SetBounds(10, 40, 680, 332)
            .Columns.Add(colSel)
            .Columns.Add("id", "ID")
            .Columns.Add("codigo", "Código")
            .Columns.Add("descripcion", "Descripción")
            .Columns.Add("precio", "Precio")
            .Columns("descripcion").FillWeight = 250
        End With
        ArmarGrillaSeleccion(dgvProductos, colSel)
        btnAceptar.SetBounds(534, 384, 75, 26)
        btnAceptar.Text = "Aceptar"
        btnCancelar.SetBounds(615, 384, 75, 26)
        btnCancelar.Text = "Cancelar"
        btnAceptar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancelar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({lblBuscar, txtBuscar, btnBuscar, lblDeposito, dgvProductos, btnAceptar, btnCancelar})
        CancelButton = btnCancelar
    End Sub

    ''' <summary>The units in stock in the depot whose id is the text, or whose code or description holds every
    ''' word of it, then the products without stock control that match, at their sale price; at most
    ''' MaxFilas units.</summary>
    Private Sub Buscar(avisar As Boolean)
        Dim texto = txtBuscar.Text.Trim
        Dim palabras = texto.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim valores As New List(Of Object)
        Dim condiciones As New List(Of String)
        For Each p In palabras
            condiciones.Add("(p.descripcion LIKE ?p" & valores.Count & " OR p.cod_bar LIKE ?p" & valores.Count & ")")
            valores.Add("%" & p & "%")
        Next
        Dim where = If(condiciones.Count > 0, "(" & String.Join(" AND ", condiciones) & ")", "1=1")
        Dim idBuscado As Integer
        If Integer.TryParse(texto, idBuscado) AndAlso idBuscado > 0 Then
            where = "(ps.id = ?p" & valores.Count & " OR " & where & ")"
            valores.Add(idBuscado)
        End If

        ' Candidates first (not sold), then only those in stock in the depot.
        Dim ids As New List(Of Integer)
        Using cmd = dbTABLAS.Comando("SELECT ps.id FROM producto_stk ps JOIN producto p ON p.id = ps.producto_id WHERE NOT ps.vendido AND " & where &
                                     " ORDER BY ps.id LIMIT 5000", Nothing, Nothing, valores.ToArray)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    Dim id = Convert.ToInt32(dr(0))
                    If Not _excluir.Contains(id) Then ids.Add(id)
                End While
            End Using
        End Using
        Dim enStock = producto_stk.IdsEnStock(ids, _deposito_id).Take(MaxFilas).ToList
        Dim lista = dbTABLAS.ListarPorIds(Of producto_stk)(enStock)

        ' The products of the units, read at once.
        Dim productos = dbTABLAS.ListarPorIds(Of producto)(lista.Select(Function(x) x.producto_id)).ToDictionary(Function(x) x.id)
        For Each ps In lista
            Dim prod As producto = Nothing
            If productos.TryGetValue(ps.producto_id, prod) Then ps.Producto = prod
        Next
        If condiciones.Count > 0 Then
            lista.AddRange(dbTABLAS.Listar(Of producto)("id IN (SELECT p.id FROM producto p WHERE NOT p.es_producto_stk AND " & String.Join(" AND ", condiciones) &
                                                        ")", valores.ToArray).Select(Function(p) New producto_stk With {.Producto = p, .precio = p.ObtenerPrecioVtaCliente(p.lstProductoCalculo, Nothing)}))
        End If
        Mostrar(lista.OrderBy(Function(x) x.descripcion).ThenBy(Function(x) x.id).ToList)
        If lista.Count = 0 AndAlso avisar Then
            MessageBox.Show("No se encontraron productos en stock para """ & texto & """.", "Buscar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub Mostrar(lista As List(Of producto_stk))
        dgvProductos.Rows.Clear()
        For Each ps In lista
            Dim i = dgvProductos.Rows.Add(lista.Count = 1, ps.id, ps.cod_bar, ps.descripcion, ps.precio.ToString("N2"))
            dgvProductos.Rows(i).Tag = ps
        Next
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        Buscar(True)
    End Sub

    Private Sub txtBuscar_KeyDown(sender As Object, e As KeyEventArgs) Handles txtBuscar.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Buscar(True)
        End If
    End Sub

    ''' <summary>A double click on a row takes just that unit.</summary>
    Private Sub dgvProductos_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvProductos.CellDoubleClick
        If e.RowIndex < 0 OrElse e.ColumnIndex = colSel.Index Then Return
        Tag = New List(Of producto_stk) From {DirectCast(dgvProductos.Rows(e.RowIndex).Tag, producto_stk)}
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        dgvProductos.EndEdit()
        Dim sel = FilasMarcadas(Of producto_stk)(dgvProductos, colSel)
        If sel.Count = 0 Then
            MessageBox.Show("Seleccione al menos un producto.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Tag = sel
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
