Imports System.ComponentModel
Imports modEntidad
Imports modEntities
Imports modEntities.dbCOLUMNS
Imports modEntities.factura_linea
Imports modEstilos
Imports modFunciones
Imports modPermisos
Imports modStock
Imports MySql.Data.MySqlClient
Imports Telerik.WinControls.UI

Partial Public Class FrmFacturaCliente

    'Se usa para preasignar numero de factura al ver la pantalla


    Private Sub btnModificarPrecio_Click(sender As Object, e As EventArgs)
        ' AndAlso skips the permission check unless exactly one row is selected.
        If dgvLineas.SelectedRows.Count = 1 AndAlso ClsPermisos.EstaAutorizadoPara(ClsVariablesSesion.Instancia.Usuario,
                                                                       "MODIFICAR_PRECIO_FACTURA",
                                                                       True, "", "Creado dinamicamente, agregar descripcion") Then
            'propiedades seteadas
            SeleccionarLinea()

            Dim ff As New FrmIngresar("Modificar precio de " & Cls.FacturaLinea.descripcion,
                                      "Importe", CStr(Cls.FacturaLinea.precio), "D"c, 0D, True, True)

            ClsEstilo.AplicarEstilo(ff, ClsVariablesSesion.Instancia)
            If ff.ShowDialog() = DialogResult.OK Then
                Dim cantidadAModificar As Decimal = CType(dgvLineas.CurrentRow.Cells(colCantidad.Index).Value, Decimal)
                ' Nothing makes it use the currently selected line.
                Dim tipoNum As String = GetTipoNumericoFacturaLinea(Nothing)
                'Consulta las nuevas cantidades a facturar
                Dim prodStk As New npProductoExistencia With {.producto_id = Cls.FacturaLinea.producto_id,
                                                .deposito_id = Cls.FacturaLinea.deposito_id,
                                                .cantidad = cantidadAModificar}
                Dim cantidad As Decimal = 0

                ' A single unit needs no quantity prompt, since the whole line is repriced.
                If cantidadAModificar <> 1 Then
                    cantidad = ClsProductoExistencia.SolicitarCantidades(prodStk, tipoNum,
                                                                         True, cantidadAModificar, "Indique a qué cantidad aplicar el nuevo importe:")
                Else
                    cantidad = cantidadAModificar
                End If

                ' A zero quantity leaves every line unchanged.
                If cantidad <> 0 Then
                    Dim lstLineasFact As List(Of factura_linea) = CType(dgvLineas.CurrentRow.Cells(colLstLineas.Index).Value,
                                                                     List(Of factura_linea))

                    'Por cada depósito a reemplazar las líneas de factura
                    While cantidad > 0 AndAlso lstLineasFact.Any()
                        'Agarra la primer línea
                        Dim FL = lstLineasFact.First()

                        'divide si la cantidad es mayor al stock que se usará para facturar
                        If FL.cantidad > cantidad Then
                            'sefacturará el mayor, asi que la cantidad original se factura menor primero,
                            'ya que la cantidad menor queda la cantidad original
                            Dim Fnueva = FL.Clone()
                            ' The clone keeps the old price and takes the remainder, while FL
                            ' takes the chosen quantity and gets the new price. For example, a
                            ' 10-unit line with 4 chosen becomes 4 at the new price plus a new
                            ' 6-unit line at the old price.
                            Fnueva.EstadoFila = "N"c
                            'La nueva sera la original - la cantidad a facturar de este deposito
                            Fnueva.cantidad = FL.cantidad - cantidad
                            'La original sera la de la cantidad de este depósito
                            FL.cantidad = cantidad

                            ' The remainder line goes only into the invoice's line list, not into
                            ' lstLineasFact, so this loop never reprices it.
                            Cls.Factura.lst_FacturaLinea.Add(Fnueva)
                        End If
                        ' The dialog returns the entered amount in Tag.
                        FL.precio = CDec(ff.Tag)
                        'Resto la cantidad del producto facturado a la cantidad solicitada
                        cantidad -= FL.cantidad
                        'Ya usé estar línea entonces la quito
                        lstLineasFact.Remove(FL)
                    End While

                    'Actualizar precios
                    ActualizarLineas(False)
                End If
            End If
        End If
    End Sub

    Private Sub btnModificarCliente_Validating(sender As Object, e As CancelEventArgs)
        erpError.SetError(CType(sender, Control), Nothing)

        Dim msg As String = ""

        If Cls.Factura.Cliente.id > 0 Then
            erpError.SetError(btnModificarCliente, Nothing)
        Else
            msg = "Debe indicar un cliente"
            erpError.SetError(btnModificarCliente, msg)
            ' e may be Nothing when the check is called directly.
            If e IsNot Nothing Then
                e.Cancel = True
            End If

        End If

    End Sub

    Private Sub MostrarDatosCliente()
        btnModificarCliente.Enabled = Cls.Factura.Cliente.id > 0

        ' Blocked customers are dropped only on sale invoices. The Validating call below then
        ' flags the missing customer.
        If Cls.Factura.Cliente.id > 0 AndAlso
                Cls.Factura.tipo_factura = "VENTA" AndAlso
                ClsCliente.EstaBloqueado(Cls.Factura.Cliente) Then
            Cls.Factura.entidad_id = 0
            Cls.Factura.Entidad = Nothing
            Cls.Factura.Cliente = Nothing

            btnModificarCliente.Enabled = False
        End If

        ' A fresh CancelEventArgs is passed, so setting Cancel here has no effect beyond showing
        ' the error.
        btnModificarCliente_Validating(btnModificarCliente, New CancelEventArgs)

    End Sub

    Private Sub FrmFacturaCliente_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        abriendoPantalla = False

        ' Preassigned numbers are only needed while the screen opens.
        nroPorTipoAlAbrir.Clear()


        ' Closing is deferred to Shown because the form is already visible by then.
        If (cerrarPantalla) Then Me.Close()
    End Sub

    Private Sub dgvPago_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        If dgvPago.SelectedRows.Count = 1 Then
            ' A default DateTime means the payment has no due date, so the due-date column is
            ' hidden.
            If CObj(CType(dgvPago.CurrentRow.DataBoundItem, pago).v_PrimerVencimiento) = getDefaultValue(GetType(DateTime)) Then
                colVto.Visible = False
            Else
                colVto.Visible = True
            End If
        End If

    End Sub

    Private Sub dgvLineas_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If dgvLineas.SelectedRows.Count = 1 AndAlso
                dgvLineas.CurrentRow.DataBoundItem IsNot Nothing AndAlso
                Cls.FacturaLinea.v_EsCombo Then
            Dim f As New AboutCombo(ClsVariablesSesion.Instancia, Cls.FacturaLinea.Producto_stk.Combo)
            f.Show()

        End If
    End Sub
    Private Sub btnDetalleCombo_Click(sender As Object, e As EventArgs)
        ' Nothing arguments are fine, because the handler only reads the grid and the current
        ' line.
        dgvLineas_CellDoubleClick(Nothing, Nothing)
    End Sub


    Private Function GetTipoNumericoFacturaLinea(Optional fl As factura_linea = Nothing) As String
        If fl Is Nothing Then fl = Cls.FacturaLinea

        Dim UsaDecimales As String = parametro.GetValor("USA DECIMALES CONCEPTO", "0",
                                            "1 = Permite indicar la cantidad en decimales de un concepto en la factura. 0 = No permite cantidad en decimales")

        'Devolveremos en principio el tipo I (Integer) y solo lo cambiaremos si cumple las condiciones
        Dim TipoNum As String = "I"

        'si el servicio " Usa decimales" esta activado se el muestra el "DoubleSpinEditor"
        'Consulta para parám general Usa decimales para facturar.
        'O si la linea de factura tiene asociado un producto no stk, siempre mostramos el DoubleSpinEditor
        'a no ser que parametro servicio.permitir_cantidad_decimal esté en 0.
        If (fl.servicio_id > 0 And fl.servicio_id <> Cls.ServicioSenia.id AndAlso
            CInt(UsaDecimales) > 0) OrElse
           (Not fl.Producto.es_producto_stk AndAlso
            parametro.GetValor("PRODUCTO CANTIDAD CON DECIMALES", "NO",
                               "SI: si es sistema maneja cantidades de productos con decimales, NO: si solo maneja cantidades entera").Equals("SI")) Then

            TipoNum = "D"
        End If
        Return TipoNum
    End Function
End Class
