''' <summary>A line of a repair order (orden.lst_OrdenLinea).</summary>
Public Class orden_linea
    Inherits dbTABLAS

    Public Property orden_id As Integer
    Public Property comunicacion_linea_id As Integer
    ''' <summary>
    ''' Defaults to "" so a new line never has Nothing here.
    ''' </summary>
    Public Property descripcion As String = ""
    Public Property precio As Decimal

    Private _Comunicacion_Linea As comunicacion_linea
    ''' <summary>
    ''' The setter only caches the object; comunicacion_linea_id is not copied from it, so the
    ''' stored key stays whatever that field holds.
    ''' </summary>
    Public Property Comunicacion_Linea As comunicacion_linea
        Get
            Return Nav(_Comunicacion_Linea, comunicacion_linea_id)
        End Get
        Set(value As comunicacion_linea)
            _Comunicacion_Linea = value
        End Set
    End Property

End Class
