''' <summary>A product category; rubro_padre_id links it to its parent (0 = top level).</summary>
Public Class rubro
    Inherits dbTABLAS

    Public Property nombre As String = ""
    Public Property rubro_padre_id As Integer

    ''' <summary>The categories under this one, at any depth, from ClsEnumerados.lst_Rubro.</summary>
    Public ReadOnly Property v_lst_Hijos As List(Of rubro)
        Get
            Dim todos = ClsEnumerados.Instancia.lst_Rubro
            Dim hijos = todos.FindAll(Function(r) r.rubro_padre_id = id AndAlso r.id <> id)
            For i = 0 To hijos.Count - 1
                hijos.AddRange(hijos(i).v_lst_Hijos.Where(Function(h) Not hijos.Contains(h)))
            Next
            Return hijos
        End Get
    End Property

End Class
