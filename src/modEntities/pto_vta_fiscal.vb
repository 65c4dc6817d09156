''' <summary>The fiscal settings of a point of sale (fiscal printer model, or the electronic service).</summary>
Public Class pto_vta_fiscal
    Inherits dbTABLAS

    Public Property pto_vta_id As Integer
    Public Property modelo As String = ""

End Class
