Imports modEntities

''' <summary>Sales settings read from their parametro rows (created with their default on first read).</summary>
Public Class cfg_Configuracion

    ''' <summary>True when a credit note asks the reason for each returned stock unit.</summary>
    Public Shared ReadOnly Property Param_INDICAR_MOTIVO_DEVOLUCION_NOTA_DE_CREDITO As Boolean
        Get
            Dim valor As String = parametro.GetValor("INDICAR MOTIVO DEVOLUCION NOTA DE CREDITO", "NO",
                                                     "SI: en una nota de crédito se pide el motivo de devolución de cada producto de stock. NO: no se pide")
            Return {"SI", "1", "TRUE"}.Contains(valor.Trim.ToUpper)
        End Get
    End Property

End Class
