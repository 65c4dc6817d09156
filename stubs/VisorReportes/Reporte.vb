' STAND-IN: replaces the report renderer's report base class. A report here is its title and its data as lines
' of text, which ReportViewer shows.
Public Class Reporte

    Public Property Titulo As String = ""
    Public ReadOnly Property Lineas As New List(Of String)

    ''' <summary>The report as plain text: its title and its lines.</summary>
    Public Overridable Function Texto() As String
        Return Titulo & vbCrLf & New String("="c, Math.Max(Titulo.Length, 1)) & vbCrLf & String.Join(vbCrLf, Lineas)
    End Function

End Class
