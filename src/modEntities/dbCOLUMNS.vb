Public Class dbCOLUMNS

    ''' <summary>The default value of a type: Nothing for reference types, the zero value otherwise.</summary>
    Public Shared Function getDefaultValue(t As Type) As Object
        If t IsNot Nothing AndAlso t.IsValueType Then Return Activator.CreateInstance(t)
        Return Nothing
    End Function

End Class
