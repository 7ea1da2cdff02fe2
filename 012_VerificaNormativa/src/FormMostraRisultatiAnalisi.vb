' The results palette of this part: 004's form, whose "Apre Report" opens this part's report.
' A double click zooms through 004's ZoomToSegment, which reads the same P1/P2 nodes.
Public Class FormMostraRisultatiAnalisi
    Inherits mirafen.FormMostraRisultatiAnalisi

    Public Sub New()
        ' 004's handler opens mirafen's report: the button leaves it for this part's.
        Dim apri As Button = ButtonOpenReport
        ButtonOpenReport = Nothing
        AddHandler apri.Click, Sub() Process.Start("Notepad.Exe", VerificaNormativa.ReportFileName())
        ' Refresh, table and sections act on mirafen's reports only.
        For Each c As Control In {ButtonRefreshReport, ButtonInsertTable, ComboTratte, Label2}
            c.Visible = False
        Next
    End Sub
End Class
