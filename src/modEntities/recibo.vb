Imports MySql.Data.MySqlClient

''' <summary>A receipt. nro_recibo is "pppp-nnnnnnnn" (point of sale, number).</summary>
Public Class recibo
    Inherits dbTABLAS

    Public Property nro_recibo As String = ""
    Public Property fechahora As Date
    Public Property proceso_id As Integer
    Public Property cliente_id As Integer
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property pto_vta_id As Integer
    Public Property tipo As String = ""
    Public Property tipo_recibo As String = ""
    Public Property conciliado As Boolean
    Public Property observaciones As String = ""

    Private _lst_ReciboLinea As List(Of recibo_linea)
    Private _lst_Pago As List(Of pago)

    Public Property lst_ReciboLinea As List(Of recibo_linea)
        Get
            Return Lista(_lst_ReciboLinea, "recibo_id")
        End Get
        Set(value As List(Of recibo_linea))
            _lst_ReciboLinea = value
        End Set
    End Property

    Public Property lst_Pago As List(Of pago)
        Get
            Return Lista(_lst_Pago, "recibo_id")
        End Get
        Set(value As List(Of pago))
            _lst_Pago = value
        End Set
    End Property

    ''' <summary>What the receipt collected: its payments in pesos.</summary>
    Public ReadOnly Property v_total As Decimal
        Get
            Return lst_Pago.Sum(Function(p) p.ImportePesos)
        End Get
    End Property

    ''' <summary>The next receipt number of this receipt's point of sale (the part after the "-").</summary>
    Public Function ReturnLastNro() As Integer
        Using cmd = Comando("SELECT IFNULL(MAX(CAST(SUBSTRING_INDEX(nro_recibo, '-', -1) AS UNSIGNED)), 0) FROM recibo WHERE pto_vta_id = ?p0", Nothing, Nothing, pto_vta_id)
            Return CInt(cmd.ExecuteScalar) + 1
        End Using
    End Function

    ''' <summary>The client's receipts (all clients when entidad_id is 0) dated from desde to hasta, inclusive.</summary>
    Public Shared Function FillListByFilter(cn As MySqlConnection, desde As Date, hasta As Date, entidad_id As Integer) As List(Of recibo)
        Return Listar(Of recibo)("fechahora >= ?p0 AND fechahora < ?p1 AND (?p2 = 0 OR cliente_id = ?p2) ORDER BY fechahora, id",
                                 desde.Date, hasta.Date.AddDays(1), entidad_id)
    End Function

End Class
