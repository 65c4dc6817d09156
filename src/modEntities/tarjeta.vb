''' <summary>
''' A named card, linked to an account through cuenta_id.
''' </summary>
Public Class tarjeta
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property cuenta_id As Integer

End Class
