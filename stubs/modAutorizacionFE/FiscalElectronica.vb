' STAND-IN: replaces the outside electronic-invoice authorization service (CAE) that modFiscal.ClsFiscal.FacturaFiscal
' calls. It gives each authorized voucher the next number of its point of sale and letter (kept in its own table
' fe_numeracion), a 14-digit CAE due in 10 days, and refuses what the real service would refuse (Errmensaje set).
Imports MySql.Data.MySqlClient
Imports modFunciones

Public Class FiscalElectronica

    Private Shared ReadOnly azar As New Random

    ''' <summary>Why the last request was refused; Nothing when it was not.</summary>
    Public Property Errmensaje As String
    Public Property CAE As String = ""
    Public Property VtoCAE As Date

    ''' <summary>Authorizes a voucher and returns the number it gets, or 0 when refused (Errmensaje says why).</summary>
    Public Function Autorizar(cn As MySqlConnection, tr As MySqlTransaction, ptoVta As Integer, letra As String, cuit As String, total As Decimal) As Integer
        CAE = ""
        VtoCAE = Date.MinValue
        Errmensaje = Nothing
        If ptoVta <= 0 Then
            Errmensaje = "Punto de venta inválido."
        ElseIf Not {"A", "B", "C", "M", "E"}.Contains(letra) Then
            Errmensaje = "Tipo de comprobante inválido: " & letra & "."
        ElseIf letra = "A" AndAlso Not CuitValido(cuit) Then
            Errmensaje = "El CUIT del receptor no es válido para un comprobante A."
        ElseIf total <= 0 Then
            Errmensaje = "El importe total del comprobante debe ser mayor que cero."
        End If
        If Errmensaje IsNot Nothing Then Return 0

        Dim nro As Integer
        Using cmd As New MySqlCommand("SELECT ultimo_nro FROM fe_numeracion WHERE pto_vta = ?p AND tipo = ?t FOR UPDATE", cn, tr)
            cmd.Parameters.AddWithValue("?p", ptoVta)
            cmd.Parameters.AddWithValue("?t", letra)
            Dim ultimo = cmd.ExecuteScalar
            Dim nuevo As Boolean = ultimo Is Nothing OrElse IsDBNull(ultimo)
            nro = If(nuevo, 0, Convert.ToInt32(ultimo)) + 1
            cmd.CommandText = If(nuevo, "INSERT INTO fe_numeracion (pto_vta, tipo, ultimo_nro) VALUES (?p, ?t, ?n)",
                                 "UPDATE fe_numeracion SET ultimo_nro = ?n WHERE pto_vta = ?p AND tipo = ?t")
            cmd.Parameters.AddWithValue("?n", nro)
            cmd.ExecuteNonQuery()
        End Using
        SyncLock azar
            CAE = azar.Next(1, 10).ToString & String.Concat(Enumerable.Range(0, 13).Select(Function(i) azar.Next(0, 10).ToString))
        End SyncLock
        VtoCAE = Date.Today.AddDays(10)
        Return nro
    End Function

End Class
