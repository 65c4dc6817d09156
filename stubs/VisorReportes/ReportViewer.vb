' STAND-IN: replaces the report renderer's viewer control. It shows the report's data as text.
Public Class ReportViewer
    Inherits UserControl

    Private ReadOnly txtReporte As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                                                     .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9)}

    Public Property Report As Reporte

    Public Sub New()
        Controls.Add(txtReporte)
    End Sub

    ''' <summary>Shows the report's current data.</summary>
    Public Sub RefreshReport()
        txtReporte.Text = If(Report Is Nothing, "", Report.Texto)
    End Sub

End Class
