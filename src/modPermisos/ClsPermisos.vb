Imports modEntities

''' <summary>Opens forms inside the program's main window and checks the user's permissions.</summary>
Public Module ClsPermisos

    ''' <summary>Prepares the form and returns it, never showing it. With comoModal False the form becomes an MDI
    ''' child of the open MDI parent, if there is one.</summary>
    Public Function loadForm(frm As Form, comoModal As Boolean) As Form
        If Not comoModal Then
            Dim padre = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.IsMdiContainer AndAlso f IsNot frm)
            If padre IsNot Nothing Then frm.MdiParent = padre
        End If
        Return frm
    End Function

    ''' <summary>Prepares a form that is shown modal: it stays a top-level form.</summary>
    Public Function loadMForm(frm As Form) As Form
        Return loadForm(frm, True)
    End Function

    ''' <summary>True when one of the user's roles holds the permission. A permission not yet known is created
    ''' with its description and granted to nobody. mostrarMsg tells the user when it is denied; x is not used.</summary>
    Public Function EstaAutorizadoPara(usuario As usuario, permiso As String, mostrarMsg As Boolean, x As String, descripcion As String) As Boolean
        Dim p = dbTABLAS.Listar(Of permiso)("nombre = ?p0", permiso).FirstOrDefault
        Dim autorizado As Boolean = False
        If p Is Nothing Then
            p = New permiso With {.nombre = permiso, .descripcion = If(descripcion, "")}
            p.Insert(Nothing, Nothing)
        ElseIf usuario IsNot Nothing AndAlso usuario.id > 0 Then
            Dim roles = usuario.lst_UsuarioRol.Select(Function(ur) ur.rol_id).ToList
            autorizado = dbTABLAS.Listar(Of rol_permiso)("permiso_id = ?p0", p.id).Exists(Function(rp) roles.Contains(rp.rol_id))
        End If
        If Not autorizado AndAlso mostrarMsg Then
            MessageBox.Show("No está autorizado para: " & permiso & ".", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return autorizado
    End Function

End Module
