Imports MySql.Data.MySqlClient
Imports modEntities
Imports modFunciones
Imports modAutorizacionFE

''' <summary>Fiscal side of a sale: the fiscal lot of conciliated type T invoices, and the electronic
''' authorization (CAE) of an invoice.</summary>
Public Class ClsFiscal
    Inherits ClsMain

    Private _fiscalLote As fiscal_lote
    Private _oFiscalElectronica As FiscalElectronica

    Public Property FiscalLote As fiscal_lote
        Get
            If _fiscalLote Is Nothing Then _fiscalLote = New fiscal_lote
            Return _fiscalLote
        End Get
        Set(value As fiscal_lote)
            _fiscalLote = value
        End Set
    End Property

    ''' <summary>The authorization service; its Errmensaje is Nothing when the last step had no error.</summary>
    Public ReadOnly Property oFiscalElectronica As FiscalElectronica
        Get
            If _oFiscalElectronica Is Nothing Then _oFiscalElectronica = New FiscalElectronica
            Return _oFiscalElectronica
        End Get
    End Property

    ''' <summary>Inserts the fiscal lot (when it has no id yet), which sets FiscalLote.id.</summary>
    Public Sub PersistirLote(cn As MySqlConnection, tr As MySqlTransaction)
        If FiscalLote.id = 0 Then FiscalLote.Insert(cn, tr)
    End Sub

    ''' <summary>True when the point of sale has its electronic configuration; otherwise Errmensaje says so.</summary>
    Public Function ControlarSiTieneFiscal(ptoVtaFiscal As pto_vta_fiscal) As Boolean
        oFiscalElectronica.Errmensaje = Nothing
        If ptoVtaFiscal Is Nothing OrElse ptoVtaFiscal.id = 0 Then
            oFiscalElectronica.Errmensaje = "El punto de venta no tiene su configuración de factura electrónica (pto_vta_fiscal)."
            Return False
        End If
        Return True
    End Function

    ''' <summary>Asks the authorization of the invoice and returns its new number (pppp-nnnnnnnn), keeping the CAE
    ''' and its due date in the invoice's adicionales (fe_cae, fe_vto_cae). When refused, Errmensaje says why
    ''' and the number returned is the invoice's own.</summary>
    Public Function FacturaFiscal(f As factura) As String
        Dim nroPtoVta As Integer = f.Pto_vta.nro
        Dim nro = oFiscalElectronica.Autorizar(getConn, gettrn, nroPtoVta, f.tipo, f.Entidad.cuil, f.v_TotalFactura)
        If oFiscalElectronica.Errmensaje IsNot Nothing Then Return f.nro_factura
        f.setAdicional("fe_cae", oFiscalElectronica.CAE)
        f.setAdicional("fe_vto_cae", oFiscalElectronica.VtoCAE.ToString("yyyy-MM-dd"))
        Return CerosAIzq(nroPtoVta, 4) & "-" & CerosAIzq(nro, 8)
    End Function

End Class
