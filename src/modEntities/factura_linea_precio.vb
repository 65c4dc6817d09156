Imports MySql.Data.MySqlClient

''' <summary>A price record of an invoice line.</summary>
Public Class factura_linea_precio
    Inherits dbTABLAS

    ''' <summary>
    ''' The invoice line this price belongs to; GetByfactLineaID selects by this column.
    ''' </summary>
    Public Property factura_linea_id As Integer

    Public Shared Function GetByfactLineaID(ids As List(Of Integer), cn As MySqlConnection) As List(Of factura_linea_precio)
        ' Matches on factura_linea_id rather than id, so one call covers many invoice lines.
        Return ListarPorIds(Of factura_linea_precio)(ids, "factura_linea_id")
    End Function

End Class
