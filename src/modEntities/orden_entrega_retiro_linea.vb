Imports MySql.Data.MySqlClient

''' <summary>A pickup of (part of) a delivery order line.</summary>
Public Class orden_entrega_retiro_linea
    Inherits dbTABLAS

    Public Property orden_entrega_linea_id As Integer
    Public Property cantidad As Decimal
    Public Property fechahora As Date
    Public Property anulada As Date

    ''' <summary>
    ''' Shadows hides the base Clone only for calls made through this type; through a dbTABLAS
    ''' reference the base Clone runs. Unlike pago.Clone, id and EstadoFila are kept.
    ''' </summary>
    Public Shadows Function Clone() As orden_entrega_retiro_linea
        Return CType(MyBase.Clone, orden_entrega_retiro_linea)
    End Function

    ''' <summary>
    ''' The line id is bound as ?p0, and no ORDER BY is given, so the database decides the order of
    ''' the pickups.
    ''' </summary>
    Public Shared Function FillListByOrden_entrega_linea(orden_entrega_linea_id As Integer, cn As MySqlConnection) As List(Of orden_entrega_retiro_linea)
        Return Listar(Of orden_entrega_retiro_linea)("orden_entrega_linea_id = ?p0", orden_entrega_linea_id)
    End Function

End Class
