' Displays the results of an alignment check as a tree of findings, with an explanation box and
' buttons that rerun the check, open the text report or build a table from it. The caller sets
' tipoReport to "F", "A" or "R" before use, and every button, right-click and combo change
' dispatches on it. Each action creates a new mirafen instance and calls the routine that matches
' the report type. Selection highlighting is painted by hand, so BeforeSelect and AfterSelect work
' as a pair.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
<System.Runtime.Versioning.SupportedOSPlatform("windows")>
Public Class FormMostraRisultatiAnalisi
    Public tvFull As TreeView = Nothing
    ''' <summary>
    ''' Report type code: "F", "A" or "R". With any other value, refresh and right-click do nothing
    ''' and the table title stays empty.
    ''' </summary>
    Public tipoReport As String

    Private Sub FormMostraRisultatiAnalisi_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Paints the newly selected node with a dark blue background and white text.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        e.Node.BackColor = Color.FromArgb(10, 36, 106)
        e.Node.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Restores the previous node to black on white before the new selection is painted, so only
    ''' one node at a time keeps the highlight.
    ''' </summary>
    Private Sub TreeView1_BeforeSelect(sender As Object, e As TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect
        If TreeView1.SelectedNode IsNot Nothing Then
            TreeView1.SelectedNode.BackColor = Color.White
            TreeView1.SelectedNode.ForeColor = Color.Black
        End If
    End Sub

    Private Sub TreeView1_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        mirafen.ZoomToSegment(e.Node)
    End Sub

    Public Shared Function GetRTFfile(RTFName As String) As Stream
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks from the given node up through its ancestors, matching each node's text
    ''' case-insensitively against known rule titles to choose an explanation file. The first seven
    ''' titles stop the walk at the nearest match. The last four do not, so a matching ancestor
    ''' higher up replaces the choice: a node "Allargamento in curva" under "Lunghezza minima
    ''' rettifilo" ends with Rettilineo_L_Min.rtf.
    ''' </summary>
    Private Sub AggiornaRTBox(nodo As TreeNode)
        Dim pNodo As TreeNode
        pNodo = nodo
        Dim str As Stream = Nothing
        ' The body runs before the test, so nodo must not be Nothing.
        Do
            Select Case pNodo.Text.ToUpper
                Case "Lunghezza minima rettifilo".ToUpper
                    str = GetRTFfile("Rettilineo_L_Min.rtf")
                    Exit Do
                Case "Lunghezza massima rettifilo".ToUpper
                    str = GetRTFfile("Rettilineo_L_Max.rtf")
                    Exit Do
                Case "Relazione rettifilo <-> curve".ToUpper
                    str = GetRTFfile("Relazione_rettifilo_curve.rtf")
                    Exit Do
                Case "Sviluppo minimo curva".ToUpper
                    str = GetRTFfile("Sviluppo_minimo_curva.rtf")
                    Exit Do
                Case "Raggio minimo curva".ToUpper
                    str = GetRTFfile("Raggio_minimo_curva.rtf")
                    Exit Do
                Case "Limitazione del contraccolpo".ToUpper
                    str = GetRTFfile("Limitazione_contraccolpo.rtf")
                    Exit Do
                Case "Criterio Ottico".ToUpper
                    str = GetRTFfile("Criterio_Ottico.rtf")
                    Exit Do
                Case "Campo di utilizzazione clotoidi".ToUpper
                    str = GetRTFfile("Campo_utilizzazione_clotoidi.rtf")
                Case "Allargamento in curva".ToUpper
                    str = GetRTFfile("Allargamento_in_Curva.rtf")
                Case "Limitazione del rollio".ToUpper
                    str = GetRTFfile("Criterio_Limitazione_Rollio.rtf")
                Case "Rettilineo non seguito da una curva a raggio variabile".ToUpper,
                    "Curva circolare non seguita da una curva a raggio variabile".ToUpper
                    str = GetRTFfile("Necessita_clotoidi.rtf")
            End Select
            pNodo = pNodo.Parent

        Loop Until pNodo Is Nothing

        If str IsNot Nothing Then
            RichTextBox1.LoadFile(str, RichTextBoxStreamType.RichText)
            ' Assigning Text replaces the loaded rich text with plain text, so the node title, a
            ' "---" line and the explanation are shown without formatting.
            RichTextBox1.Text = nodo.Text & vbCrLf & "---" & vbCrLf & vbCrLf & RichTextBox1.Text
        Else
            ' A single space clears the previous explanation when no file matched.
            RichTextBox1.Text = " "
        End If
    End Sub

    Private Sub ButtonOpenReport_Click(sender As Object, e As EventArgs) Handles ButtonOpenReport.Click
        Process.Start("Notepad.Exe", mirafen.ReportFileName())
    End Sub

    ''' <summary>
    ''' Reruns the check that produced this report; "R" also passes the section chosen in
    ''' ComboTratte.
    ''' </summary>
    Private Sub ButtonRefreshReport_Click(sender As Object, e As EventArgs) Handles ButtonRefreshReport.Click
        Dim verifica As New mirafen
        Select Case tipoReport
            Case "F"
                verifica.verificaFerroviaria()
            Case "A"
                verifica.verificaAltimetrica()
            Case "R"
                verifica.verificaRanghi(ComboTratte.SelectedItem)
        End Select
    End Sub

    Private Sub TreeView1_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseClick
        ' Only a right-click acts. The node is selected first, so the highlight handlers mark it
        ' before any edit routine receives its Tag.
        If e.Button = MouseButtons.Right Then
            Dim verifica As New mirafen
            TreeView1.SelectedNode = e.Node
            Select Case tipoReport
                Case "F"
                    If e.Node.Text = "Raggio minimo" Or e.Node.Text = "Lunghezza minima curva" Then
                        verifica.modificaRaggio(e.Node.Tag)
                    ElseIf e.Node.Text.StartsWith("Rapporto di variazione") Or e.Node.Text.StartsWith("Pendenza del raccordo") Then
                        verifica.modificaLunghezza(e.Node.Tag)
                    End If
                Case "A"
                    If e.Node.Text = "Raggio minimo" Or e.Node.Text = "Lunghezza minima raccordo altimetrico circolare (20m)" Then
                        verifica.modificaRaggioAltimetria(e.Node.Tag)
                    End If
            End Select

        End If
    End Sub

    Private Sub ComboTratte_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboTratte.SelectedIndexChanged
        ' A new section choice reruns the check only for the "R" report.
        If tipoReport = "R" Then
            Dim verifica As New mirafen
            verifica.verificaRanghi(ComboTratte.SelectedItem)
        End If
    End Sub

    Private Sub ButtonInsertTable_Click(sender As Object, e As EventArgs) Handles ButtonInsertTable.Click
        Dim titolo As String = ""
        If tipoReport = "F" Then
            titolo = "Verifica Planimetrica"
        ElseIf tipoReport = "A" Then
            titolo = "Verifica Altimetrica"
        ElseIf tipoReport = "R" Then
            titolo = "Verifica Ranghi"
        End If
        Dim verifica As New mirafen
        ' Reads the report file back into table rows for the current type, then builds the table
        ' from the type's title and the route name typed in TextBoxNomeTracciato.
        Dim tv As List(Of mirafen.datiTabella) = verifica.leggeReport(mirafen.ReportFileName(), tipoReport)
        verifica.creaTabella(titolo, TextBoxNomeTracciato.Text, tipoReport, tv)
    End Sub
End Class
