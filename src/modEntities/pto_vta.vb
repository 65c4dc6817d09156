''' <summary>A point of sale. Its settings are CLAVE=valor pairs in tipos_fact_comprobantes, which is
''' the store of its adicionales (e.g. TIPO_FACTURA=FC,E;IMPRIMIR_OBSERVACIONES=SI).</summary>
Public Class pto_vta
    Inherits dbTABLAS

    Public Property nro As Integer
    Public Property nombre As String = ""
    Public Property sucursal_id As Integer
    Public Property conciliado As Boolean

    Private _ptoVtaFiscal As pto_vta_fiscal

    Public Property tipos_fact_comprobantes As String
        Get
            Return adicionales
        End Get
        Set(value As String)
            adicionales = If(value, "")
        End Set
    End Property

    ''' <summary>Whether the invoice prints its observations.</summary>
    Public ReadOnly Property vObservaciones As Boolean
        Get
            Return hasAdicional("IMPRIMIR_OBSERVACIONES", "SI,S,1,TRUE")
        End Get
    End Property

    ''' <summary>Electronic invoices (TIPO_FACTURA E), authorized by the web service and saved as PDF.</summary>
    Public ReadOnly Property v_FEWebService As Boolean
        Get
            Return hasAdicional("TIPO_FACTURA", "E")
        End Get
    End Property

    ''' <summary>The fiscal settings row of this point of sale; an empty one when it has none.</summary>
    Public Property PtoVtaFiscal As pto_vta_fiscal
        Get
            If _ptoVtaFiscal Is Nothing Then _ptoVtaFiscal = If(If(id > 0, Listar(Of pto_vta_fiscal)("pto_vta_id = ?p0", id).FirstOrDefault, Nothing), New pto_vta_fiscal)
            Return _ptoVtaFiscal
        End Get
        Set(value As pto_vta_fiscal)
            _ptoVtaFiscal = value
        End Set
    End Property

End Class
