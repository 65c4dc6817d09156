Namespace My.Resources

    ''' <summary>
    ''' Typed access to the project's resources (My Project\Resources.resx, embedded as base.Resources).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("base.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property buscar() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("buscar"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ATENCION() As String
            Get
                Return ResourceManager.GetString("ATENCION")
            End Get
        End Property
    End Module
End Namespace
