Public Class FormTratte
    ' Impostato da chi chiama quando il tracciato è più corto di 2000 m (una sola tratta).
    Public trattaUnica As Boolean = False
End Class
