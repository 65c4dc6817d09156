''' <summary>
''' The pick lists of the dialogs: a read-only grid of whole rows where only the check column is editable and
''' each row keeps its object in Tag.
''' </summary>
Public Module FuncGrilla

    ''' <summary>Sets up the grid once its columns are added; a ticked box is committed at once.</summary>
    Public Sub ArmarGrillaSeleccion(dgv As DataGridView, colSel As DataGridViewColumn)
        With dgv
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            For Each c As DataGridViewColumn In .Columns
                c.ReadOnly = c IsNot colSel
            Next
        End With
        AddHandler dgv.CurrentCellDirtyStateChanged, Sub() If dgv.IsCurrentCellDirty Then dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>The objects of the ticked rows.</summary>
    Public Function FilasMarcadas(Of T)(dgv As DataGridView, colSel As DataGridViewColumn) As List(Of T)
        Return (From fila As DataGridViewRow In dgv.Rows
                Where CBool(If(fila.Cells(colSel.Index).Value, False))
                Select DirectCast(fila.Tag, T)).ToList
    End Function

End Module
