' Punto del piano usato dal test di appartenenza alla zona da evitare.
Public Class SimplePoint
    Public X As Double
    Public Y As Double
End Class
