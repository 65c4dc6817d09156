Imports modEntities

''' <summary>The program's look: one font and the system colours, grids with alternating rows.</summary>
Public Class ClsEstilo

    ' One font for every styled form: a form's own font could be finalized before a message box it owns.
    Private Shared ReadOnly Fuente As New Font("Microsoft Sans Serif", 8.25F)

    Public Shared Sub AplicarEstilo(frm As Form, sesion As ClsVariablesSesion)
        If frm Is Nothing Then Return
        frm.Font = Fuente
        frm.BackColor = SystemColors.Control
        frm.ForeColor = SystemColors.ControlText
        AplicarAGrillas(frm.Controls)
    End Sub

    Private Shared Sub AplicarAGrillas(controles As Control.ControlCollection)
        For Each c As Control In controles
            Dim dgv = TryCast(c, DataGridView)
            If dgv IsNot Nothing Then
                dgv.BackgroundColor = SystemColors.Window
                dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            End If
            AplicarAGrillas(c.Controls)
        Next
    End Sub

End Class
