''' <summary>A business process that groups the ledger entries of one operation.</summary>
Public Class proceso
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property comprobante As String = ""
    Public Property fechahora As Date
    Public Property fecha_operacion As Date
    Public Property sucursal_id As Integer
    Public Property usuario_id As Integer
    Public Property observacion As String = ""

    Private _lst_libro_diario As List(Of libro_diario)

    Public Sub New()
    End Sub

    ''' <summary>A new process of the session's user and branch, now; fecha is the operation date
    ''' (today when not given).</summary>
    Public Sub New(nombre As String, comprobante As String, fecha As Date, observacion As String)
        Me.nombre = If(nombre, "")
        Me.comprobante = If(comprobante, "")
        Me.fecha_operacion = If(fecha = Date.MinValue, ClsMain.FechaHoy, fecha)
        Me.observacion = If(observacion, "")
        Me.fechahora = ClsVariablesSesion.Instancia.FechaHora
        Me.sucursal_id = ClsVariablesSesion.Instancia.Sucursal.id
        Me.usuario_id = ClsVariablesSesion.Instancia.Usuario.id
    End Sub

    Public Property lst_libro_diario As List(Of libro_diario)
        Get
            Return Lista(_lst_libro_diario, "proceso_id")
        End Get
        Set(value As List(Of libro_diario))
            _lst_libro_diario = value
        End Set
    End Property

End Class
