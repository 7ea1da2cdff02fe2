Public Class FormSelezioneTracciato
    ' Aggiunge il nome del tracciato all'elenco; chi chiama sceglie il tracciato dal testo della combo.
    Public Sub FormPopulateCombo(tracciato As Autodesk.Civil.DatabaseServices.Alignment)
        ComboTracciato.Items.Add(tracciato.Name)
    End Sub
End Class
