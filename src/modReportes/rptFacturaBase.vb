Imports modEntities

''' <summary>Base of the invoice reports: writes an invoice's header, lines and total as report lines.</summary>
Public MustInherit Class rptFacturaBase
    Inherits VisorReportes.Reporte

    Protected ReadOnly sesion As ClsVariablesSesion

    Protected Sub New(sesion As ClsVariablesSesion, titulo As String)
        Me.sesion = sesion
        Me.Titulo = titulo
    End Sub

    ''' <summary>
    ''' Appends one invoice block to Lineas without clearing it, so subclasses clear first and may
    ''' add several invoices in a row.
    ''' </summary>
    Protected Sub AgregarFactura(f As factura)
        With Lineas
            .Add(f.tipo_factura & " " & f.tipo & " Nro. " & f.nro_factura & "   Fecha: " & f.fecha.ToString("dd/MM/yyyy"))
            .Add("Cliente: " & f.Entidad.ApeyNom & "   CUIT: " & f.Entidad.cuil & "   IVA: " & f.Entidad.iva)
            .Add("Domicilio: " & f.Entidad.domicilio)
            .Add("")
            .Add(String.Format("{0,10} {1,-40} {2,14} {3,14}", "Cantidad", "Descripción", "Precio", "Subtotal"))
            ' Lines in state "D" are skipped; descriptions are cut to 40 characters to fit their
            ' column.
            For Each l In f.lst_FacturaLinea.Where(Function(x) x.EstadoFila <> "D"c)
                .Add(String.Format("{0,10:N2} {1,-40} {2,14:N2} {3,14:N2}", l.cantidad, Left(l.descripcion, 40), l.precio, l.v_Subtotal))
            Next
            ' Right-aligned in a field of 80 characters.
            .Add(String.Format("{0,80}", "TOTAL: " & f.v_TotalFactura.ToString("N2")))
            ' Observations print only when the adicional imprimir_observaciones is "1" and there
            ' is text.
            If f.getAdicional("imprimir_observaciones") = "1" AndAlso f.observacion <> "" Then .Add("Observaciones: " & f.observacion)
        End With
    End Sub

End Class
