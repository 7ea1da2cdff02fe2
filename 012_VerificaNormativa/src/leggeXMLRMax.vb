Imports System.Xml

Partial Public Class VerificaNormativa

    ''' <summary>
    ''' Returns R' for the road type: the radius paired with the highest speed in its
    ''' MinimumRadiusTable of the alignment's criteria file. An arc with a smaller radius needs a
    ''' transition curve beside it. Returns 0 when the type is not in the file.
    ''' </summary>
    Function leggeXMLRMax(tipo As String) As Double
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(m_Alignment.CriteriaFileName)
        Dim vel As Double = -1
        Dim raggio As Double = 0
        For Each tabella As XmlElement In xmlDoc.GetElementsByTagName("MinimumRadiusTable")
            If tabella.GetAttribute("name") = tipo Then
                For Each riga As XmlElement In tabella.ChildNodes
                    If Convert.ToDouble(riga.GetAttribute("speed")) > vel Then
                        vel = Convert.ToDouble(riga.GetAttribute("speed"))
                        raggio = Convert.ToDouble(riga.GetAttribute("radius"))
                    End If
                Next
                Exit For
            End If
        Next
        Return raggio
    End Function

End Class
