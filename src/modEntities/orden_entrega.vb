''' <summary>A delivery order.</summary>
Public Class orden_entrega
    Inherits dbTABLAS

    Public Property entidad_id As Integer
    Public Property nro_factura As String = ""
    Public Property usuario_id As Integer
    Public Property nro_orden As String = ""
    Public Property sucursal_id As Integer
    Public Property fechahora As Date
    Public Property fecha_entrega As Date
    Public Property tipo As String = ""
    Public Property estado As String = ""
    Public Property anulada As Date
    Public Property cerrada As Boolean

    Private _Entidad As entidad
    Public Property Entidad As entidad
        Get
            Return Nav(_Entidad, entidad_id)
        End Get
        Set(value As entidad)
            _Entidad = value
        End Set
    End Property

    Private _Usuario As usuario
    Public Property Usuario As usuario
        Get
            Return Nav(_Usuario, usuario_id)
        End Get
        Set(value As usuario)
            _Usuario = value
        End Set
    End Property

    Private _lstOrdenEntregaLinea As List(Of orden_entrega_linea)
    Public Property lstOrdenEntregaLinea As List(Of orden_entrega_linea)
        Get
            ' Loads the lines only on first access, then points each one's Orden_entrega at this
            ' instance, so lines and order share one object.
            If _lstOrdenEntregaLinea Is Nothing Then
                ' The loop below relies on Lista filling _lstOrdenEntregaLinea through its
                ' argument; the return value is not used.
                Lista(_lstOrdenEntregaLinea, "orden_entrega_id")
                For Each l In _lstOrdenEntregaLinea
                    l.Orden_entrega = Me
                Next
            End If
            Return _lstOrdenEntregaLinea
        End Get
        Set(value As List(Of orden_entrega_linea))
            ' A list assigned here skips the back-link loop, so its lines keep whatever
            ' Orden_entrega they already had.
            _lstOrdenEntregaLinea = value
        End Set
    End Property

    ''' <summary>The number for a new delivery order of the session's branch: the highest number after the "-" plus one.</summary>
    Public Shared Function ReturnLastNro() As Integer
        ' Takes the text after the last "-" of each order number of the session's branch, casts it
        ' to an unsigned number and adds one, e.g. 3-0007 and 3-0012 give 13; a branch with no
        ' orders gives 1.
        Using cmd = Comando("SELECT IFNULL(MAX(CAST(SUBSTRING_INDEX(nro_orden, '-', -1) AS UNSIGNED)), 0) + 1 FROM orden_entrega WHERE sucursal_id = ?p0",
                            Nothing, Nothing, ClsVariablesSesion.Instancia.Sucursal.id)
            Return Convert.ToInt32(cmd.ExecuteScalar)
        End Using
    End Function

    Public ReadOnly Property vEstaAnulada As Boolean
        Get
            ' Date.MinValue in anulada means not cancelled; any other date marks the order as
            ' cancelled.
            Return anulada <> Date.MinValue
        End Get
    End Property

End Class
