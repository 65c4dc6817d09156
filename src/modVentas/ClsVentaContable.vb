Imports modEntities

''' <summary>The journal entries (libro_diario) of a sale or credit note.</summary>
Public Class ClsVentaContable

    Friend Const ParamCuentaVentas As String = "CUENTA CONTABLE VENTAS"
    Friend Const ParamCuentaIva As String = "CUENTA CONTABLE IVA DEBITO FISCAL"
    Friend Const ParamCuentaIntereses As String = "CUENTA CONTABLE INTERESES FINANCIACION"

    ''' <summary>
    ''' Posts, through libro_diario.AsientoContable (which honours libro_diario.AsentarEnLote), the
    ''' entries of the payments of f made in currency m, in that currency:
    ''' - debe: each payment on its payment form's account (a card payment on its card's account when
    '''   it has one); a current-account payment split per instalment (cuota, cuotas, due date), the
    '''   first taking PrimerCuota and the others v_importe_cuota, as ClsGestionCliente.PagoContable
    '''   does; in currency 1 also each applied advance (line with a ledger entry) on that entry's
    '''   account and capital account (capital_cix_id), for its net amount;
    ''' - haber: the financing interest of the current-account payments, the VAT of the lines (only for a
    '''   conciliated invoice; the share of these payments), and the sale for the rest, on the accounts
    '''   named by the parametros CUENTA CONTABLE INTERESES FINANCIACION / IVA DEBITO FISCAL / VENTAS;
    '''   in currency 1 the advances sold apart, with the capital account APORTE MERCANTIL POR CUENTA DE TERCERO.
    ''' Amounts are signed: a credit note (negative prices and payments) and a negative payment (change)
    ''' go to the other side, so a credit note reverses a sale. Debe total = haber total. Every entry
    ''' carries the invoice's number (comprobante), id (comprobante_item), entidad and conciliado, under
    ''' proceso (f.proceso_id when Nothing). Nothing is posted when the currency has nothing to post.
    ''' </summary>
    Public Shared Sub VentaContable(f As factura, m As moneda, sesion As ClsVariablesSesion, Optional proceso As proceso = Nothing)
        Dim procesoId = If(proceso IsNot Nothing AndAlso proceso.id > 0, proceso.id, f.proceso_id)
        Dim monedaId = If(m.id = 0, 1, m.id)
        Dim vencimiento = If(f.fecha = Date.MinValue, ClsMain.FechaHoy, f.fecha.Date)
        Dim asientos As New List(Of libro_diario)
        Dim chequesAsentados As New List(Of KeyValuePair(Of pago, libro_diario))

        ' An entry of a signed amount on its natural side (debe or haber); a negative amount goes to the other.
        Dim asentar = Function(cuenta_id As Integer, importe As Decimal, enDebe As Boolean, venc As Date) As libro_diario
                          Dim aDebe = (importe >= 0) = enDebe
                          Dim ld As New libro_diario(cuenta_id, If(aDebe, Math.Abs(importe), 0D), If(aDebe, 0D, Math.Abs(importe)), f.conciliado,
                                                     venc, procesoId, f.entidad_id, monedaId, True, "")
                          ld.comprobante = f.nro_factura
                          ld.comprobante_item = f.id
                          If importe <> 0 Then asientos.Add(ld)
                          Return ld
                      End Function

        Dim pagosValidos = f.lst_Pago.Where(Function(p) Not p.anulado).ToList
        Dim pagos = pagosValidos.Where(Function(p) MonedaDePago(p) = monedaId).ToList
        Dim lineas = f.lst_FacturaLinea.Where(Function(l) l.EstadoFila <> "D"c).ToList
        Dim anticipos = lineas.Where(Function(l) l.v_LibroDiario.id > 0).ToList

        ' Debe: payments and applied advances.
        Dim totalDebe As Decimal = 0, intereses As Decimal = 0
        For Each p In pagos
            Dim tipo = p.Forma_pago.tipo.ToLower
            Dim cuenta = CuentaDePago(p)
            If tipo.Contains("cta cte") Then
                Dim cuotas = Math.Max(1, p.PagoCtaCte.cuotas)
                Dim primerVto = If(p.PagoCtaCte.vencimiento = Date.MinValue, vencimiento, p.PagoCtaCte.vencimiento)
                For i = 1 To cuotas
                    Dim importe = m.CotizarDePeso(If(i = 1, p.PrimerCuota, p.v_importe_cuota))
                    Dim ld = asentar(cuenta, importe, True, primerVto.AddMonths(i - 1))
                    ld.cuota = i
                    ld.cuotas = cuotas
                    totalDebe += importe
                Next
                intereses += m.CotizarDePeso(p.v_total) - m.CotizarDePeso(p.ImportePesos)
            Else
                Dim importe = m.CotizarDePeso(p.ImportePesos)
                Dim venc = vencimiento
                If tipo.Contains("tarjeta") Then
                    venc = p.PagoTarjeta.FechadeCobro
                ElseIf tipo.Contains("cheque") AndAlso p.ChequeMovimiento.Cheque.vencimiento <> Date.MinValue Then
                    venc = p.ChequeMovimiento.Cheque.vencimiento
                End If
                Dim ld = asentar(cuenta, importe, True, venc)
                If tipo.Contains("tarjeta") Then ld.cuotas = p.PagoTarjeta.cuotas
                If tipo.Contains("cheque") Then chequesAsentados.Add(New KeyValuePair(Of pago, libro_diario)(p, ld))
                totalDebe += importe
            End If
        Next
        Dim anticiposPesos As Decimal = 0
        If monedaId = 1 Then
            For Each l In anticipos
                Dim neto = -(l.v_Subtotal - l.vImporteIva)
                Dim ld = asentar(l.v_LibroDiario.cuenta_id, neto, True, vencimiento)
                ld.comprobante = l.v_LibroDiario.comprobante
                ld.cuota = l.v_LibroDiario.cuota
                ld.capital_cix_id = l.v_LibroDiario.capital_cix_id
                anticiposPesos += neto
                totalDebe += neto
            Next
        End If
        If asientos.Count = 0 Then Return

        ' Haber: interest, VAT (this currency's share) and the sale for the rest.
        asentar(CuentaParametro(ParamCuentaIntereses), intereses, False, vencimiento)
        Dim iva As Decimal = 0
        If f.conciliado Then
            Dim basePesos = pagosValidos.Sum(Function(p) p.ImportePesos) + anticipos.Sum(Function(l) -(l.v_Subtotal - l.vImporteIva))
            Dim estaPesos = pagos.Sum(Function(p) p.ImportePesos) + anticiposPesos
            Dim parte As Decimal = If(basePesos = 0, If(monedaId = 1, 1D, 0D), estaPesos / basePesos)
            iva = m.CotizarDePeso(Math.Round(lineas.Sum(Function(l) l.vImporteIva) * parte, 2))
            asentar(CuentaParametro(ParamCuentaIva), iva, False, vencimiento)
        End If
        ' An advance sold (a line of the SERVICIO SENA service) is credited apart, on the capital account
        ' that DlgAnticiposCliente offers it by.
        Dim sena = parametro.GetValor("SERVICIO SENA")
        Dim senas = lineas.Where(Function(l) monedaId = 1 AndAlso l.servicio_id > 0 AndAlso CStr(l.servicio_id) = sena AndAlso l.precio > 0 AndAlso l.v_LibroDiario.id = 0).Sum(Function(l) l.v_Subtotal - l.vImporteIva)
        If senas <> 0 Then asentar(CuentaParametro(ParamCuentaVentas), senas, False, vencimiento).capital_cix_id = cix_Cuenta.GetIdCuenta(parametro.GetValor("APORTE MERCANTIL POR CUENTA DE TERCERO"))
        asentar(CuentaParametro(ParamCuentaVentas), totalDebe - intereses - iva - senas, False, vencimiento)

        libro_diario.AsientoContable(asientos, sesion.getConn, sesion.getTrn)

        ' A cheque's movement points at the entry of its payment (as ClsGestionCliente.PagoContable does).
        For Each par In chequesAsentados
            With par.Key.ChequeMovimiento
                .LibroDiario = par.Value
                .libro_diario_id = par.Value.id
                If .id > 0 Then .Update(sesion.getConn, sesion.getTrn)
            End With
        Next
    End Sub

    Private Shared Function MonedaDePago(p As pago) As Integer
        Return If(p.Forma_pago.moneda_id = 0, 1, p.Forma_pago.moneda_id)
    End Function

    ''' <summary>The account of a payment: its card's account for a card payment that has one, else its
    ''' payment form's.</summary>
    Friend Shared Function CuentaDePago(p As pago) As Integer
        If p.Forma_pago.tipo.ToLower.Contains("tarjeta") Then
            Dim cuenta = p.PagoTarjeta.Tarjeta_Cobro.Tarjeta.cuenta_id
            If cuenta > 0 Then Return cuenta
        End If
        Return p.Forma_pago.cuenta_id
    End Function

    ''' <summary>The account id an account parametro holds (0 when not set; created with "0").</summary>
    Friend Shared Function CuentaParametro(nombre As String) As Integer
        Dim id As Integer
        Integer.TryParse(parametro.GetValor(nombre, "0", "Id de la cuenta contable (tabla cuenta) para el asiento de las ventas"), id)
        Return id
    End Function

End Class
