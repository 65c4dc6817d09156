Imports MySql.Data.MySqlClient

''' <summary>A journal entry: one account debited (debe) or credited (haber) for an entity.
''' A customer's current-account instalment is the debit entry on a current-account account (the cuenta of a
''' CTA CTE payment form) with its comprobante and cuota; payments of it are credit entries with the same
''' entidad, cuenta, comprobante and cuota. The instalment's balance is the sum of debe - haber of that group.</summary>
Public Class libro_diario
    Inherits dbTABLAS

    Public Property proceso_id As Integer
    Public Property cuenta_id As Integer
    Public Property entidad_id As Integer
    Public Property moneda_id As Integer
    Public Property fecha As Date
    Public Property vencimiento As Date
    Public Property debe As Decimal
    Public Property haber As Decimal
    Public Property comprobante As String = ""
    Public Property comprobante_item As Integer
    Public Property cuota As Integer
    Public Property cuotas As Integer
    Public Property capital_cix_id As Integer
    Public Property factura_linea_id As Integer
    Public Property conciliado As Boolean
    Public Property observacion As String = ""

    ''' <summary>Post the entries of AsientoContable in batches (set during VentaContable).</summary>
    Public Shared Property AsentarEnLote As Boolean

    Public Sub New()
    End Sub

    ''' <param name="asentar">Kept for the callers' signature; every entry passed is posted.</param>
    Public Sub New(cuenta_id As Integer, debe As Decimal, haber As Decimal, conciliado As Boolean, vencimiento As Date,
                   proceso_id As Integer, entidad_id As Integer, moneda_id As Integer, asentar As Boolean, observacion As String)
        Me.cuenta_id = cuenta_id
        Me.debe = debe
        Me.haber = haber
        Me.conciliado = conciliado
        Me.fecha = ClsVariablesSesion.Instancia.FechaHora
        Me.vencimiento = vencimiento
        Me.proceso_id = proceso_id
        Me.entidad_id = entidad_id
        Me.moneda_id = moneda_id
        Me.observacion = If(observacion, "")
    End Sub

    Private _Cuenta As cuenta
    ''' <summary>The account; Nothing when cuenta_id is 0.</summary>
    Public ReadOnly Property Cuenta As cuenta
        Get
            If cuenta_id = 0 Then Return Nothing
            Return Nav(_Cuenta, cuenta_id)
        End Get
    End Property

    ''' <summary>debe - haber: the amount of a debit entry, or an instalment's balance when the entry
    ''' carries the group's totals (FillListDeudas, FillSaldoCuotaByComprobanteCuota).</summary>
    Public ReadOnly Property v_Importe As Decimal
        Get
            Return debe - haber
        End Get
    End Property

    ''' <summary>haber - debe: the credit amount.</summary>
    Public ReadOnly Property v_ImporteAcreedor As Decimal
        Get
            Return haber - debe
        End Get
    End Property

    Public Sub FillBylibro_diario(id As Integer, cn As MySqlConnection)
        Llenar(id, cn)
    End Sub

    Public Shadows Function Clone() As libro_diario
        Return CType(MyBase.Clone, libro_diario)
    End Function

    ''' <summary>Posts the entries and gives each its id (in one batch insert when AsentarEnLote).</summary>
    Public Shared Sub AsientoContable(lista As List(Of libro_diario), cn As MySqlConnection, tr As MySqlTransaction)
        For Each ld In lista
            If ld.fecha = Date.MinValue Then ld.fecha = ClsVariablesSesion.Instancia.FechaHora
        Next
        If AsentarEnLote Then
            Dim ids = InsertarMultiFila(Of libro_diario)(lista, "libro_diario", EncabezadoInsert("libro_diario"),
                                                         Function(x, suf, cmd) ArmarValoresInsert(x, "libro_diario", suf, cmd), cn, tr, Nothing, 500)
            For i = 0 To lista.Count - 1
                lista(i).id = CInt(ids(i))
                lista(i).EstadoFila = "U"c
            Next
        Else
            For Each ld In lista
                ld.Insert(cn, tr)
            Next
        End If
    End Sub

#Region "Cuotas de cuenta corriente"
    ''' <summary>Accounts of the CTA CTE payment forms: where customers' instalments are posted.</summary>
    Private Const CuentasCtaCte As String = "(SELECT cuenta_id FROM forma_pago WHERE tipo LIKE '%CTA CTE%')"

    ''' <summary>One entry per instalment (entidad, cuenta, comprobante, cuota) matching the condition: its
    ''' first debit entry (first entry when it has none) carrying the group's total debe and haber, so
    ''' v_Importe is the balance.</summary>
    Private Shared Function SaldosPorCuota(condicion As String, tener As String, valores As List(Of Object)) As List(Of libro_diario)
        Dim sql = "SELECT COALESCE(MIN(CASE WHEN debe <> 0 THEN id END), MIN(id)) AS ld_id, SUM(debe) AS sdebe, SUM(haber) AS shaber FROM libro_diario" &
                  " WHERE " & condicion & " GROUP BY entidad_id, cuenta_id, comprobante, cuota HAVING ld_id IS NOT NULL" & tener
        Dim totales As New Dictionary(Of Integer, Decimal())
        Using cmd = Comando(sql, Nothing, Nothing, valores.ToArray)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    totales(Convert.ToInt32(dr("ld_id"))) = {Convert.ToDecimal(dr("sdebe")), Convert.ToDecimal(dr("shaber"))}
                End While
            End Using
        End Using
        Dim lista = ListarPorIds(Of libro_diario)(totales.Keys)
        For Each ld In lista
            ld.debe = totales(ld.id)(0)
            ld.haber = totales(ld.id)(1)
        Next
        Return lista.OrderBy(Function(x) x.vencimiento).ThenBy(Function(x) x.comprobante).ThenBy(Function(x) x.cuota).ToList
    End Function

    ''' <summary>The customer's open instalments (balance above 0; with aFavor its credits instead, balance below
    ''' 0, e.g. a credit note's) on current-account accounts whose entry date is within desde..hasta (a MinValue
    ''' bound is open), leaving out the entries with a blacklisted id.</summary>
    Public Shared Function FillListDeudas(cn As MySqlConnection, desde As Date, hasta As Date, entidad_id As Integer, blacklistIds As List(Of Integer),
                                          Optional aFavor As Boolean = False) As List(Of libro_diario)
        Dim valores As New List(Of Object) From {entidad_id}
        Dim condicion = "entidad_id = ?p0 AND cuenta_id IN " & CuentasCtaCte
        Dim lista = SaldosPorCuota(condicion, " AND SUM(debe) - SUM(haber) " & If(aFavor, "< 0", "> 0"), valores)
        Return lista.FindAll(Function(x) (desde = Date.MinValue OrElse x.fecha.Date >= desde.Date) AndAlso
                                 (hasta = Date.MinValue OrElse x.fecha.Date <= hasta.Date) AndAlso
                                 (blacklistIds Is Nothing OrElse Not blacklistIds.Contains(x.id)))
    End Function

    ''' <summary>The balance of one instalment: a one-entry list (v_Importe = balance), empty when the instalment has no entry.</summary>
    Public Shared Function FillSaldoCuotaByComprobanteCuota(entidad_id As Integer, comprobante As String, cuenta_id As Integer, cuota As Integer) As List(Of libro_diario)
        Return SaldosPorCuota("entidad_id = ?p0 AND comprobante = ?p1 AND cuenta_id = ?p2 AND cuota = ?p3", "", New List(Of Object) From {entidad_id, comprobante, cuenta_id, cuota})
    End Function

    ''' <summary>The entity's entries (as stored), filtered by whatever is given: conciliado (Nothing = both),
    ''' only overdue, comprobante ("" = any), entry dates desde/hasta, accounts, ids left out, cuota (0 = any),
    ''' only debit entries, and whether instalments already settled are included.</summary>
    Public Shared Function FillListByCuotasCliente(cn As MySqlConnection, entidad_id As Integer, conciliado As Boolean?, soloVencidas As Boolean,
                                                   comprobante As String, desde As Date?, hasta As Date?, cuenta_ids As List(Of Integer),
                                                   blacklistIds As List(Of Integer), cuota As Integer, soloDebe As Boolean, incluirSaldadas As Boolean) As List(Of libro_diario)
        Dim valores As New List(Of Object) From {entidad_id}
        Dim w As New List(Of String) From {"entidad_id = ?p0"}
        Dim agregar = Sub(cond As String, valor As Object)
                          w.Add(cond.Replace("?v", "?p" & valores.Count))
                          valores.Add(valor)
                      End Sub
        If conciliado.HasValue Then agregar("conciliado = ?v", conciliado.Value)
        If soloVencidas Then agregar("vencimiento < ?v", ClsMain.FechaHoy)
        If Not String.IsNullOrEmpty(comprobante) Then agregar("comprobante = ?v", comprobante)
        If desde.HasValue Then agregar("fecha >= ?v", desde.Value.Date)
        If hasta.HasValue Then agregar("fecha < ?v", hasta.Value.Date.AddDays(1))
        If cuenta_ids IsNot Nothing AndAlso cuenta_ids.Count > 0 Then w.Add("cuenta_id IN (" & Marcadores(cuenta_ids, valores) & ")")
        If blacklistIds IsNot Nothing AndAlso blacklistIds.Count > 0 Then w.Add("id NOT IN (" & Marcadores(blacklistIds, valores) & ")")
        If cuota > 0 Then agregar("cuota = ?v", cuota)
        If soloDebe Then w.Add("debe <> 0")
        If Not incluirSaldadas Then
            w.Add("(cuenta_id, comprobante, cuota) IN (SELECT cuenta_id, comprobante, cuota FROM libro_diario WHERE entidad_id = ?p0" &
                  " GROUP BY cuenta_id, comprobante, cuota HAVING SUM(debe) - SUM(haber) <> 0)")
        End If
        Return Listar(Of libro_diario)(String.Join(" AND ", w) & " ORDER BY vencimiento, cuota, id", valores.ToArray)
    End Function

    ''' <summary>The entity's entries of these comprobantes, on one account when cuenta_id is given,
    ''' leaving out the ids in excluirIds.</summary>
    Public Shared Function FillListByComprobantes(comprobantes As List(Of String), cn As MySqlConnection, entidad_id As Integer,
                                                  Optional cuenta_id As Integer = 0, Optional excluirIds As List(Of Integer) = Nothing) As List(Of libro_diario)
        If comprobantes Is Nothing OrElse comprobantes.Count = 0 Then Return New List(Of libro_diario)
        Dim valores As New List(Of Object) From {entidad_id, cuenta_id}
        Dim condicion = "entidad_id = ?p0 AND (?p1 = 0 OR cuenta_id = ?p1) AND comprobante IN (" & Marcadores(comprobantes, valores) & ")"
        If excluirIds IsNot Nothing AndAlso excluirIds.Count > 0 Then condicion &= " AND id NOT IN (" & Marcadores(excluirIds, valores) & ")"
        Return Listar(Of libro_diario)(condicion & " ORDER BY id", valores.ToArray)
    End Function
#End Region

End Class
