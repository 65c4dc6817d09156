''' <summary>
''' A communication state row that holds only a name, mapped by dbTABLAS.
''' </summary>
Public Class comunicacion_estado
    Inherits dbTABLAS

    Public Property nombre As String = ""

End Class
