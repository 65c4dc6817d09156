' Gives selected sales invoices a new point of sale, then prepares them for printing. Each invoice
' is handled in its own transaction: its prior state is cloned, then its type and taxes are
' recomputed and it gets a new number, from the fiscal electronic service or from the sequence.
' The invoice is saved, its journal entries are moved to the new number, and a log entry is
' written. After all commits, the invoices can have their lines collapsed into one, in memory
' only. ImprimirFacturas then either saves PDFs or shows a pre-printed report.
Imports modEntities
Imports MySql.Data.MySqlClient
Imports modFunciones.FuncBD
Imports modFunciones.FuncUtiles
Imports modRecursos.CurrentImpresionFactura
Imports modEntities.dbTABLAS
Imports modFunciones.FuncPDF
Imports modReportes
Imports modFiscal

Partial Public Class ClsFacturaVta

#Region "IMPRIMIR FACTURA Y ACTUALIZAR PTO VTA"

    ''' <summary>
    ''' A failure rolls back only the current invoice and ends the loop, so earlier invoices stay
    ''' committed. Only the exception message is passed up; the caller does not get the list.
    ''' </summary>
    Public Function ImrimirFacturasActualizarPtoVenta(grilla As DataGridView, NuevoPtoVta As pto_vta, unaSolaLinea As Boolean) As List(Of factura)
        Dim lstSeleccionada As New List(Of factura)
        Try


            For Each dr As DataGridViewRow In grilla.SelectedRows
                lstSeleccionada.Add(CType(dr.DataBoundItem, factura))
            Next

            ' Numbers are zero-padded strings, so within one prefix string order matches numeric
            ' order, and new numbers follow the old sequence.
            For Each f As factura In lstSeleccionada.OrderBy(Function(x) x.nro_factura)
                IniciarTrn()

                Try
                    ' The clone keeps the old number, type, point of sale and date, which the
                    ' journal lookup and the log still need after the fields below change.
                    Dim fAnterior As factura = f.Clone

                    f.pto_vta_id = NuevoPtoVta.id
                    f.tipo = SeleccionarTipoComprobante(f.Entidad)
                    f.setAdicional("imprimir_observaciones", IIf(NuevoPtoVta.vObservaciones, 1, 0))
                    '*** RECALCULO VALOR DE NETO E IMPORTES
                    RecalcularImpuestos(f, False)
                    RecalcularImpuestos(f, True)
                    If NuevoPtoVta.hasAdicional("TIPO_FACTURA", "E") Then
                        'Electronico
                        Dim cae As String = f.getAdicional("fe_cae")
                        ' One invoice that already has a CAE stops the whole run, and the message
                        ' names that invoice.
                        If (cae.Length <> 0) Then
                            Throw New Exception("Alguna de las facturas seleccionadas ya tienen un CAE asignado." & vbCrLf & "Factura Nro.: " & f.nro_factura)
                        Else
                            Dim fiscal = New ClsFiscal
                            ' When no fiscal unit is found, the fiscal object's error message is
                            ' thrown. An error set during FacturaFiscal also aborts, even if a
                            ' number came back.
                            If fiscal.ControlarSiTieneFiscal(NuevoPtoVta.PtoVtaFiscal) Then
                                f.nro_factura = fiscal.FacturaFiscal(f)
                                If fiscal.oFiscalElectronica.Errmensaje IsNot Nothing Then
                                    Throw New Exception(fiscal.oFiscalElectronica.Errmensaje)
                                End If
                            Else
                                Throw New Exception(fiscal.oFiscalElectronica.Errmensaje)
                            End If
                        End If
                    Else
                        'No es electronico
                        f.nro_factura = CerosAIzq(ClsEnumerados.Instancia.lstPtoVta.Find(Function(n) n.id = NuevoPtoVta.id).nro, 4, "0", True) & "-" & CerosAIzq(f.ReturnLastNro(f.sucursal_id, f.tipo, f.conciliado, NuevoPtoVta.id), 8, "0", True)
                    End If

                    f.Update(getConn, gettrn)


                    ' Entries are found by the old number and entity, and renamed inside the same
                    ' transaction, so they keep matching the invoice.
                    Dim lstLibroDiario As List(Of libro_diario) = libro_diario.FillListByComprobantes(New List(Of String) From {fAnterior.nro_factura}, getConn, fAnterior.entidad_id, 0, Nothing)
                    For Each l As libro_diario In lstLibroDiario
                        l.comprobante = f.nro_factura
                        l.Update(getConn, gettrn)
                    Next

                    ' The text shows old and new type and number; the extra fields keep the prior
                    ' point of sale, type, number and date.
                    Dim lg As New log("ACTUALIZAR PTO VTA", NameOf(factura), f.id, "Impresion Factura (" & fAnterior.tipo & ")" & fAnterior.nro_factura & " -> (" & f.tipo & ")" & f.nro_factura)
                    lg.setAdicional("pto_vta_id_anterior", fAnterior.pto_vta_id)
                    lg.setAdicional("tipo_anterior", fAnterior.tipo)
                    lg.setAdicional("nro_anterior", fAnterior.nro_factura)
                    lg.setAdicional("fecha_anterior", fAnterior.fecha)
                    lg.Insert(getConn, gettrn)

                    gettrn.Commit()
                Catch ex As Exception
                    gettrn.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            Next

            '*** SI ES UNA SOLA LINEA VOY A JUNTAR TODAS LAS FACTURAS DE LINEAS EN UNA SOLA
            If unaSolaLinea Then
                ' Each selected invoice is consolidated, in memory. Nothing here writes it to the
                ' database.
                For Each f1 As factura In lstSeleccionada

                    Dim lnUnica As New factura_linea
                    lnUnica.descripcion = parametro.GetValor("Texto_factura_una_linea", "Productos Libros Varios", "Texto que va a la hora de imprimir las facturas consolidando todas las lineas en una sola")
                    lnUnica.cantidad = 1
                    ' Each line counts with its subtotal (price by quantity, less its discount),
                    ' so 2 at 10 and 1 at 5 give 25.
                    lnUnica.precio = f1.lst_FacturaLinea.Sum(Function(x) x.v_Subtotal)
                    ' The line takes the first currency in the list, whatever the invoice's own
                    ' currency.
                    lnUnica.moneda_id = ClsEnumerados.Instancia.lst_Moneda.First.id

                    ' All original lines are replaced by the single line, only on these objects.
                    f1.lst_FacturaLinea.Clear()
                    f1.lst_FacturaLinea.Add(lnUnica)
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' The items are the grid's bound objects, so the grid sees every change made above.
        Return lstSeleccionada
    End Function

    Private Function SeleccionarTipoComprobante(entidad As entidad) As String
        ' First throws if getTipoDeFactura yields no type for this company and customer IVA pair.
        Return factura.getTipoDeFactura(ClsVariablesSesion.Instancia.Empresa.condicion_iva, entidad.iva, False, False, True, True, False).ToList.First
    End Function

    Public Sub ImprimirFacturas(ByVal lstFactura As List(Of factura), ptoVta As pto_vta, pathGuardar As String)
        ' Web-service points save PDFs; the others open the pre-printed report, sorted by number.
        If ptoVta.v_FEWebService Then
            Dim MetodoGuardarPDF = New modVentas.ClsFacturaElectronica
            MetodoGuardarPDF.GuardarPDF(lstFactura, ptoVta)
        Else
            Dim abrirenui As New modReportes.FrmConsultaReports
            Dim rp = New rptFacturaPreImpresoBradeBex(ClsVariablesSesion.Instancia)
            rp.CargarDatos(lstFactura.OrderBy(Function(x) x.nro_factura).ToList)
            abrirenui.ReportViewer1.Report = rp
            abrirenui.ReportViewer1.RefreshReport()
            abrirenui.Show()
        End If
    End Sub

#End Region

End Class
