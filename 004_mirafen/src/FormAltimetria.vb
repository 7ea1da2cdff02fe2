''' <summary>
''' Dialog that sets its result to OK and hides itself only when both combo boxes have a selection
''' and the profile picture is visible, which the profile button sets from selDiagramma's result.
''' </summary>
Public Class FormAltimetria
    '****************BOTTONI E CONTROLLO SUI VALORI INSERITI 
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If cmbTraffico.SelectedItem <> "" And cmbNE.SelectedItem <> "" And pictureBoxProfilo.Visible Then
            DialogResult = DialogResult.OK
            Hide()
        End If
    End Sub
    Private Sub btProfAlt_Click(sender As Object, e As EventArgs) Handles btProfAlt.Click
        Dim ck As New mirafen
        pictureBoxProfilo.Visible = ck.selDiagramma("Altimetria")
    End Sub
End Class
