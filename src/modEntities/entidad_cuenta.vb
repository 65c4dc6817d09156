''' <summary>A bank account of an entity.</summary>
Public Class entidad_cuenta
    Inherits dbTABLAS

    Public Property entidad_id As Integer
    Public Property cbu As String = ""

End Class
