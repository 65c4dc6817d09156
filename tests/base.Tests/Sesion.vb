Imports modEntities

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens the program's session on the test database (db/schema.sql and db/datos.sql loaded),
''' as the start does: usuario 1, sucursal 1.</summary>
Public Module Sesion

    Public Sub Abrir()
        Dim ses = ClsVariablesSesion.Instancia
        If ses.getTrn IsNot Nothing Then ses.getTrn.Rollback()
        If ses.Usuario.id > 0 Then Return
        ses.CadenaConexion = "server=127.0.0.1;database=erp;uid=erp;pwd=erp;SslMode=None;CharSet=utf8mb4"
        ses.Iniciar(1, 1)
    End Sub

    ''' <summary>One value read with the program's own connection.</summary>
    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        Using cmd = dbTABLAS.Comando(sql, Nothing, Nothing, valores)
            Return cmd.ExecuteScalar
        End Using
    End Function

End Module
