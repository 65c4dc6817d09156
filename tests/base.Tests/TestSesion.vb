Imports modEntities
Imports Xunit

Public Class TestSesion

    <Fact>
    Public Sub LaSesionCargaUsuarioYSucursal()
        Sesion.Abrir()
        Assert.Equal(1, ClsVariablesSesion.Instancia.Usuario.id)
        Assert.Equal(1, ClsVariablesSesion.Instancia.Empresa.id)
        Dialogos.ResponderMensajes(DialogResult.Yes)
        Dim r = MessageBox.Show("hola", "t", MessageBoxButtons.YesNo)
        Dialogos.Terminar()
        Assert.Equal(DialogResult.Yes, r)
    End Sub

End Class
