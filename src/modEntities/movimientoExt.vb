Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient

''' <summary>Extension on the connection: the movements of a batch of stock units.</summary>
Public Module movimientoExt

    <Extension>
    Public Function getLstMovimientoPorProducto_stk_id(cn As MySqlConnection, ids As List(Of Integer)) As List(Of movimiento)
        Return movimiento.FillListByProductoStkIds(ids, cn)
    End Function

End Module
