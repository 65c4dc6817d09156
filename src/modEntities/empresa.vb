''' <summary>
''' A company record with its name and IVA condition, reached through the session branch's Empresa.
''' </summary>
Public Class empresa
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property condicion_iva As String = ""

End Class
