Imports modEntities
Imports modFunciones
''' <summary>
''' A list of stock units. Three uses:
''' - New(True, 0, False): a non-modal viewer, filled with CargarListaProductoStk.
''' - New(lista, False): pick which of the units to remove. OK → Tag = List(Of producto_stk).
''' - New(lista, cantidad, False): pick the units to take, at most cantidad; ProductosStkSeleccionarPorDefecto
'''   pre-checks some. OK → Tag = List(Of producto_stk).
''' </summary>
Public Class DlgProductoStkDetalle
    Inherits Form

    Private ReadOnly lblTitulo As New Label
    Private WithEvents dgvProductos As New DataGridView
    Private WithEvents btnAceptar As New Button
    Private WithEvents btnCancelar As New Button
    Private ReadOnly colSel As New DataGridViewCheckBoxColumn With {.HeaderText = "Sel", .Width = 40}

    Private _lista As New List(Of producto_stk)
    Private ReadOnly _seleccionar As Boolean
    ''' <summary>The most units that may be picked; 0 = no limit.</summary>
    Private ReadOnly _cantidad As Decimal

    ''' <summary>Viewer: shows the units given to CargarListaProductoStk.</summary>
    Public Sub New(soloVer As Boolean, cantidad As Integer, agrupar As Boolean)
        _seleccionar = False
        Armar("Unidades de stock de la línea")
    End Sub

    ''' <summary>Pick which of these units to remove.</summary>
    Public Sub New(lista As List(Of producto_stk), agrupar As Boolean)
        _seleccionar = True
        Armar("Seleccione las unidades a quitar")
        CargarListaProductoStk(lista, agrupar)
    End Sub

    ''' <summary>Pick which of these available units to take; cantidad is how many are expected.</summary>
    Public Sub New(lista As List(Of producto_stk), cantidad As Object, agrupar As Boolean)
        _seleccionar = True
        If cantidad IsNot Nothing AndAlso IsNumeric(cantidad) Then _cantidad = CDec(cantidad)
        Armar("Seleccione las unidades a facturar" & If(_cantidad > 0, " (" & _cantidad.ToString("0.##") & ")", ""))
        CargarListaProductoStk(lista, agrupar)
    End Sub

    Private Sub Armar(titulo As String)
        Text = If(_seleccionar, "Selección de unidades de stock", "Unidades de stock")
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(640, 360)
        MinimizeBox = False
        If Not _seleccionar Then TopMost = True

        lblTitulo.SetBounds(10, 8, 620, 20)
        lblTitulo.Text = titulo
        With dgvProductos
            .SetBounds(10, 32, 620, 280)
            If _seleccionar Then .Columns.Add(colSel)
            .Columns.Add("id", "ID")
            .Columns.Add("codigo", "Código")
            .Columns.Add("descripcion", "Descripción")
            .Columns.Add("deposito", "Depósito")
            .Columns.Add("disponible", "Disponible")
            .Columns("descripcion").FillWeight = 250
        End With
        ArmarGrillaSeleccion(dgvProductos, colSel)
        btnAceptar.SetBounds(474, 324, 75, 26)
        btnAceptar.Text = If(_seleccionar, "Aceptar", "Cerrar")
        btnCancelar.SetBounds(555, 324, 75, 26)
        btnCancelar.Text = "Cancelar"
        btnCancelar.Visible = _seleccionar
        btnAceptar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancelar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({lblTitulo, dgvProductos, btnAceptar, btnCancelar})
        If _seleccionar Then
            AcceptButton = btnAceptar
            CancelButton = btnCancelar
        Else
            CancelButton = btnAceptar
        End If
    End Sub

    ''' <summary>Shows these units (Nothing clears the list).</summary>
    Public Sub CargarListaProductoStk(lista As List(Of producto_stk), agrupar As Boolean)
        _lista = If(lista, New List(Of producto_stk))
        dgvProductos.Rows.Clear()
        For Each ps In _lista
            Dim valores As New List(Of Object)
            If _seleccionar Then valores.Add(False)
            valores.AddRange({ps.id, ps.cod_bar, ps.descripcion, ps.vUltimoDeposito.nombre, ps.disponible.ToString("0.##")})
            Dim i = dgvProductos.Rows.Add(valores.ToArray)
            dgvProductos.Rows(i).Tag = ps
        Next
    End Sub

    ''' <summary>Checks the units of the list (matched by id) that are shown.</summary>
    Public Sub ProductosStkSeleccionarPorDefecto(lista As List(Of producto_stk))
        If lista Is Nothing OrElse Not _seleccionar Then Return
        Dim ids = lista.Where(Function(p) p IsNot Nothing).Select(Function(p) p.id).ToList
        For Each fila As DataGridViewRow In dgvProductos.Rows
            If ids.Contains(DirectCast(fila.Tag, producto_stk).id) Then fila.Cells(colSel.Index).Value = True
        Next
    End Sub

    Private Sub btnAceptar_Click(sender As Object, e As EventArgs) Handles btnAceptar.Click
        If Not _seleccionar Then
            Close()
            Return
        End If
        dgvProductos.EndEdit()
        Dim sel = FilasMarcadas(Of producto_stk)(dgvProductos, colSel)
        If sel.Count = 0 Then
            MessageBox.Show("Seleccione al menos una unidad.", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _cantidad > 0 AndAlso sel.Count > _cantidad Then
            MessageBox.Show("Seleccionó " & sel.Count & " unidades; como máximo puede seleccionar " & _cantidad.ToString("0.##") & ".", "Atención", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Tag = sel
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
