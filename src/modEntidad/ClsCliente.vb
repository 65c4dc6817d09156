Imports modEntities

''' <summary>Customer checks used by the sales screens.</summary>
Public Class ClsCliente

    ''' <summary>True when the customer is blocked for sales; the user is told why.</summary>
    Public Shared Function EstaBloqueado(c As cliente) As Boolean
        If c Is Nothing OrElse Not c.bloqueado Then Return False
        MessageBox.Show("El cliente " & c.AyN & " está bloqueado para ventas." &
                        If(c.motivo_bloqueo <> "", vbCrLf & "Motivo: " & c.motivo_bloqueo, ""),
                        "Cliente bloqueado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return True
    End Function

End Class
