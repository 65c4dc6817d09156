Imports modEntities

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the program's session as the start does, from the program's own App.config (the tests'
''' config is built from it): its connection string, usuario 1 and sucursal 1.</summary>
Public Module Sesion

    Public Sub Abrir()
        Dim ses = ClsVariablesSesion.Instancia
        If ses.getTrn IsNot Nothing Then ses.getTrn.Rollback()
        If ses.Usuario.id > 0 Then Return
        ses.Iniciar()
    End Sub

    ''' <summary>One value read with the program's own connection.</summary>
    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        Using cmd = dbTABLAS.Comando(sql, Nothing, Nothing, valores)
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>How many rows: "tabla WHERE ...".</summary>
    Public Function Cuenta(sql As String, ParamArray valores() As Object) As Integer
        Return CInt(Valor("SELECT COUNT(*) FROM " & sql, valores))
    End Function

End Module
