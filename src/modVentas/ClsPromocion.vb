Imports modEntities

''' <summary>Checks on the promotions of an invoice.</summary>
Public Class ClsPromocion

    ''' <summary>
    ''' True when the discount is within the maximum percentage set by the parametro
    ''' "PORCENTAJE MAXIMO PROMOCION". tipo "IMPORTE": descuento is an amount over base;
    ''' "PORCENTAJE": descuento is already a percentage. Otherwise tells the user and returns False.
    ''' </summary>
    Public Function ControlarPorcentaje(base As Decimal, descuento As Decimal, tipo As String) As Boolean
        Dim maximo As Decimal
        If Not Decimal.TryParse(parametro.GetValor("PORCENTAJE MAXIMO PROMOCION", "100", "Porcentaje máximo de descuento por promociones sobre el total de una factura"), maximo) Then maximo = 100D

        Dim porcentaje As Decimal
        If If(tipo, "").ToUpper = "PORCENTAJE" Then
            porcentaje = descuento
        ElseIf descuento = 0 Then
            porcentaje = 0
        ElseIf base = 0 Then
            porcentaje = 100
        Else
            porcentaje = Math.Round(descuento * 100 / base, 2)
        End If

        If Math.Abs(porcentaje) <= maximo Then Return True
        MessageBox.Show(String.Format("El descuento por promociones ({0}%) supera el máximo permitido ({1}%).", porcentaje, maximo),
                        "Promociones", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Return False
    End Function

End Class
