''' <summary>Shows a report in its viewer.</summary>
Public Class FrmConsultaReports
    Inherits Form

    ''' <summary>
    ''' Public so callers can hand it a report; it fills the whole client area.
    ''' </summary>
    Public ReadOnly ReportViewer1 As New VisorReportes.ReportViewer With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Reporte"
        ClientSize = New Size(800, 600)
        Controls.Add(ReportViewer1)
    End Sub

End Class
