Imports modEntities

''' <summary>The invoices printed on pre-printed paper: one block per invoice.</summary>
Public Class rptFacturaPreImpresoBradeBex
    Inherits rptFacturaBase

    Public Sub New(sesion As ClsVariablesSesion)
        MyBase.New(sesion, "Facturas (papel preimpreso)")
    End Sub

    Public Sub CargarDatos(lista As List(Of factura))
        Lineas.Clear()
        For Each f In lista
            AgregarFactura(f)
            Lineas.Add("")
        Next
    End Sub

End Class
