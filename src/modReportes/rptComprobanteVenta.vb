Imports modEntities

''' <summary>The sale voucher of a saved invoice or credit note: branch, invoice, seller and payments.</summary>
Public Class rptComprobanteVenta
    Inherits rptFacturaBase

    Public Sub New(sesion As ClsVariablesSesion)
        MyBase.New(sesion, "Comprobante de venta")
    End Sub

    Public Sub CargarDatos(f As factura)
        Lineas.Clear()
        Lineas.Add(sesion.Empresa.nombre & " - " & sesion.Sucursal.nombre)
        AgregarFactura(f)
        Lineas.Add("Vendedor: " & f.Usuario.ApeyNom)
        Lineas.Add("Pagos:")
        For Each p In f.lst_Pago
            Lineas.Add(String.Format("  {0,-40} {1,14:N2}", p.NombreFormaPago, p.importe))
        Next
    End Sub

End Class
