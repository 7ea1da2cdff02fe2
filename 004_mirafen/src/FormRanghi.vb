Public Class FormRanghi
    ' Impostato da chi chiama quando il tracciato è più corto di 2000 m: una sola tratta.
    Public trattaUnica As Boolean = False

    Private Sub FormRanghi_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Con una tratta già presente non se ne possono aggiungere altre.
        If trattaUnica AndAlso lstTratte.Rows.Count > 1 Then lstTratte.AllowUserToAddRows = False
    End Sub
End Class
