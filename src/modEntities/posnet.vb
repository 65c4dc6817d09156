''' <summary>A card terminal; element of ClsEnumerados.lst_Posnet.</summary>
Public Class posnet
    Inherits dbTABLAS

    Public Property nombre As String = ""

End Class
