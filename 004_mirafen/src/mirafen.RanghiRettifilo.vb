' Checks straight alignment segments against a minimum length that depends on design speed, and
' writes each result both to a text report and to a TreeView branch. A second path reads that
' report back into rows. Minimum lengths come from a verification XML file. leggeConfig finds that
' file through appSettings, and leggeXML looks values up inside it, in the section chosen by the
' "NE" value from ReadObjectXDATA. The check methods share the caller's writer and node
' collection, plus class state m_Editor and nomiRanghi, and selDiagramma stores the picked profile
' in m_Profile. leggeReport depends on the exact line prefixes the checks write ("ID=" and seven
' spaces plus "> "), so changes to either side must match.
Imports System.Math
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices

Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports System.Xml
Imports System.Configuration
Imports Autodesk.Civil.DatabaseServices
Imports System.Reflection
Imports System.IO

Partial Public Class mirafen
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication


#Region "Classi"
    ''' <summary>
    ''' One row of a parsed report. ent holds the entity label from the latest ID= line, tipo the
    ''' latest heading line, rango the latest "Rango" line (only for "R" reports), and val the text
    ''' of the row's own line.
    ''' </summary>
    Public Class datiTabella

        Public Property ent As String
        Public Property tipo As String
        Public Property val As String
        Public Property rango As String
    End Class

#End Region

#Region "VariabiliModulo"

#End Region

#Region "Metodi"
    ''' <summary>
    ''' Checks one straight sub-entity against the minimum length for Vmax; Vmin is only reported,
    ''' never checked. pos is zero-based and printed one-based with the sub-entity index, so pos 2
    ''' and subentity 1 give "3.1", which is also the tree node key. Any exception, including a
    ''' failed XML lookup, becomes an error line in the report, an error node in nodi and a
    ''' command-line message instead of propagating.
    ''' </summary>
    Private Sub verificaRettifilo(pos As Integer, subentity As Integer, oLine As AlignmentSubEntityLine, nodi As TreeNodeCollection, writer As StreamWriter, Vmax As Double, Vmin As Double)
        Try
            'verifica Rettifilo
            Dim progEnd As Double = oLine.EndStation
            Dim progIni As Double = oLine.StartStation
            ' Length measured along the alignment as a station difference, e.g. stations 100.000
            ' to 145.500 give 45.5 m.
            Dim làunghezzaRettifilo As Double = progEnd - progIni

            ' The returned text decides in leggeXML whether the "nuovi" or the "esistenti" section
            ' of the parameter file is read.
            Dim codNE As String = ReadObjectXDATA("NE")
            'esegue verifiche
            writer.WriteLine()
            ' pos + 1 is added before concatenation because + binds tighter than &. The first
            ' comma of this line falls right after "Rettifilo", and leggeReport splits the entity
            ' label from the rest at that comma.
            writer.WriteLine("ID=" & pos + 1 & "." & subentity & " Rettifilo, da progressiva " & ScriviProgressiva(oLine.StartStation) & " a " &
                ScriviProgressiva(oLine.EndStation) & " [Lunghezza=" & Math.Round(làunghezzaRettifilo, 3) & "m]")
            ' Lines starting with seven spaces and "> " are the ones leggeReport collects as value
            ' rows.
            writer.WriteLine("       > Vmax = " & Math.Round(Vmax, 2) & "Km/h")
            writer.WriteLine("       > VMin = " & Math.Round(Vmin, 2) & "Km/h")
            'aggiunge nodo
            Dim newNodo As TreeNode
            ' The tree is built by moving newNodo down with Nodes.Add and back up with Parent, so
            ' the entity node gets the children Progressive, Parametri Geometrici and Verifica
            ' Normativa in that order.
            newNodo = nodi.Add(Convert.ToString(pos + 1) & "." & subentity, Convert.ToString(pos + 1) & "." & subentity & " - Rettifilo")
            newNodo = newNodo.Nodes.Add("Progressive")
            newNodo.Nodes.Add("Iniziale = " & ScriviProgressiva(oLine.StartStation))
            newNodo.Nodes.Add("Finale = " & ScriviProgressiva(oLine.EndStation))
            newNodo.Nodes.Add("Vmax = " & Math.Round(Vmax, 2) & "Km/h")
            newNodo.Nodes.Add("VMin = " & Math.Round(Vmin, 2) & "Km/h")
            ' Climbs back to the entity node so that Parametri Geometrici becomes a sibling of
            ' Progressive rather than its child.
            newNodo = newNodo.Parent
            newNodo = newNodo.Nodes.Add("Parametri Geometrici")

            newNodo.Nodes.Add("Lunghezza = " & Math.Round(làunghezzaRettifilo, 3) & "m")

            ScriviPuntoInizialeFinale(oLine.StartPoint, oLine.EndPoint, newNodo, writer)
            newNodo = newNodo.Parent
            newNodo = newNodo.Nodes.Add("Verifica Normativa")
            ' The Verifica Normativa node is marked OK before the check runs, and this method does
            ' not change its icon when the check fails; only the child nodes get STOP.
            IconaNodo(newNodo, "OK")
            ' This line has no prefix, so leggeReport stores it as tipo for the value rows that
            ' follow.
            writer.WriteLine("Verifica Normativa")
            newNodo = newNodo.Nodes.Add("Lunghezza minima rettifilo")

            'verifica lunghezza minima rettifilo
            Dim lunghezzaMinV As Double = 0
            ' Speed bands: up to and including 70 km/h uses v70 with a 20 m floor, above 70 up to
            ' 200 uses v200, and above 200 uses v500. With a divisor of 2, 60 km/h gives 30 m;
            ' with a divisor of 4 it gives 15 m, which is raised to 20 m. leggeXML returns text
            ' that is converted to Double here, so an empty result throws and the Catch records the
            ' error in the report, the tree and the command line.
            If Vmax <= 70 Then
                lunghezzaMinV = Vmax / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v70")
                If lunghezzaMinV < 20 Then
                    lunghezzaMinV = 20
                End If
            ElseIf Vmax > 70 And Vmax <= 200 Then
                lunghezzaMinV = Vmax / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v200")
            ElseIf Vmax > 200 Then
                lunghezzaMinV = Vmax / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v500")
            End If
            ' A length exactly equal to the minimum passes; for example, 45.5 m against a 30 m
            ' minimum is reported OK.
            If làunghezzaRettifilo >= lunghezzaMinV Then
                writer.WriteLine("       > Lunghezza MIN del rettifilo OK (maggiore di " & lunghezzaMinV & "m a " & Vmax & "Km/h)")
                IconaNodo(newNodo, "OK")
            Else
                writer.WriteLine("       > Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & Vmax & "Km/h)")
                IconaNodoErrore(newNodo, "STOP")
                ' On failure the message is also added as a child of the check node, and Parent
                ' then returns to the check node so the tree depth matches the OK branch.
                newNodo = newNodo.Nodes.Add("Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & Vmax & "Km/h)")
                IconaNodoErrore(newNodo, "STOP")
                newNodo = newNodo.Parent
            End If
        Catch ex As Exception
            ' The report line keeps the same ID form as the normal output so the failing entity
            ' can be traced.
            writer.WriteLine("Errore verifica ID=" & pos + 1 & "." & subentity & ": " & ex.Message)
            IconaNodoErrore(nodi.Add("Errore verifica " & Convert.ToString(pos + 1) & "." & subentity & ": " & ex.Message), "STOP")
            m_Editor.WriteMessage("Errore verifica rettifilo: " & ex.Message & Convert.ToChar(10))
        End Try

    End Sub
    ''' <summary>
    ''' Runs the same minimum-length check for a whole AlignmentLine once per rank in nomiRanghi,
    ''' taking the speeds from dati instead of a single Vmax. dati is comma-separated, and its first
    ''' four values are printed as A, B, C and P. The ID has no sub-entity part, so pos 4 gives "5".
    ''' </summary>
    Private Sub verificaRanghiRettifilo(pos As Integer, oLine As AlignmentLine, nodi As TreeNodeCollection, writer As StreamWriter, dati As String)
        Try
            'verifica Rettifilo
            Dim progEnd As Double = oLine.EndStation
            Dim progIni As Double = oLine.StartStation
            Dim làunghezzaRettifilo As Double = progEnd - progIni

            'ottiene dati
            Dim valori() As String = dati.Split(",")

            Dim codNE As String = ReadObjectXDATA("NE")
            'esegue verifiche
            writer.WriteLine()
            writer.WriteLine("ID=" & pos + 1 & " Rettifilo, da progressiva " & ScriviProgressiva(oLine.StartStation) & " a " &
                ScriviProgressiva(oLine.EndStation) & " [Lunghezza=" & Math.Round(làunghezzaRettifilo, 3) & "m]")
            writer.WriteLine("       > A = " & Math.Round(CDbl(valori(0)), 2) & "Km/h")
            writer.WriteLine("       > B = " & Math.Round(CDbl(valori(1)), 2) & "Km/h")
            writer.WriteLine("       > C = " & Math.Round(CDbl(valori(2)), 2) & "Km/h")
            writer.WriteLine("       > P = " & Math.Round(CDbl(valori(3)), 2) & "Km/h")
            'aggiunge nodo
            Dim newNodo As TreeNode
            newNodo = nodi.Add(Convert.ToString(pos + 1), Convert.ToString(pos + 1) & " - Rettifilo")
            newNodo = newNodo.Nodes.Add("Progressive")
            newNodo.Nodes.Add("Iniziale = " & ScriviProgressiva(oLine.StartStation))
            newNodo.Nodes.Add("Finale = " & ScriviProgressiva(oLine.EndStation))
            newNodo.Nodes.Add("A = " & Math.Round(CDbl(valori(0)), 2) & "Km/h")
            newNodo.Nodes.Add("B = " & Math.Round(CDbl(valori(1)), 2) & "Km/h")
            newNodo.Nodes.Add("C = " & Math.Round(CDbl(valori(2)), 2) & "Km/h")
            newNodo.Nodes.Add("P = " & Math.Round(CDbl(valori(3)), 2) & "Km/h")

            newNodo = newNodo.Parent
            newNodo = newNodo.Nodes.Add("Parametri Geometrici")

            newNodo.Nodes.Add("Lunghezza = " & Math.Round(làunghezzaRettifilo, 3) & "m")

            ScriviPuntoInizialeFinale(oLine.StartPoint, oLine.EndPoint, newNodo, writer)
            newNodo = newNodo.Parent

            '--------------------------------RANGHI
            Dim i As Integer = 0
            ' Ranks are paired with values by position, so the first rank name uses the value
            ' printed as A. If nomiRanghi has more entries than valori, the extra index throws and
            ' the Catch reports it, while ranks already checked stay in the report and tree.
            For Each r As String In nomiRanghi
                ' Each rank adds three levels under the entity node: Rango, then Verifica
                ' Normativa, then Lunghezza minima rettifilo.
                newNodo = newNodo.Nodes.Add("Rango " & r)
                ' leggeReport, when called with tipoReport "R", treats lines starting with "Rango"
                ' as the rank for the rows that follow.
                writer.WriteLine("Rango " & r)
                Dim val As Double = CDbl(valori(i))
                newNodo = newNodo.Nodes.Add("Verifica Normativa")
                IconaNodo(newNodo, "OK")
                writer.WriteLine("Verifica Normativa")
                newNodo = newNodo.Nodes.Add("Lunghezza minima rettifilo")

                'verifica lunghezza minima rettifilo
                Dim lunghezzaMinV As Double = 0
                ' Uses the same speed bands and 20 m floor as verificaRettifilo, applied to this
                ' rank's speed; the division converts leggeXML's text to Double.
                If val <= 70 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v70")
                    If lunghezzaMinV < 20 Then
                        lunghezzaMinV = 20
                    End If
                ElseIf val > 70 And val <= 200 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v200")
                ElseIf val > 200 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v500")
                End If
                If làunghezzaRettifilo >= lunghezzaMinV Then
                    writer.WriteLine("       > Lunghezza MIN del rettifilo OK (maggiore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodo(newNodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodoErrore(newNodo, "STOP")
                    newNodo = newNodo.Nodes.Add("Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodoErrore(newNodo, "STOP")
                    newNodo = newNodo.Parent
                End If
                ' These three Parent steps undo the three levels added for this rank (check,
                ' Verifica Normativa, Rango) and return to the entity node, so the next rank
                ' becomes a sibling. The failure branch has already climbed out of its extra
                ' message level.
                newNodo = newNodo.Parent
                newNodo = newNodo.Parent
                newNodo = newNodo.Parent
                i += 1
            Next

        Catch ex As Exception
            writer.WriteLine("Errore verifica ID=" & pos + 1 & ": " & ex.Message)
            IconaNodoErrore(nodi.Add("Errore verifica " & Convert.ToString(pos + 1) & ": " & ex.Message), "STOP")
            m_Editor.WriteMessage("Errore verifica ranghi rettifilo: " & ex.Message & Convert.ToChar(10))
        End Try

    End Sub
    ''' <summary>
    ''' Overload for an alignment sub-entity. It behaves like the AlignmentLine version, but IDs and
    ''' node keys take the "pos+1.subentity" form used by verificaRettifilo.
    ''' </summary>
    Private Sub verificaRanghiRettifilo(pos As Integer, subentity As Integer, oLine As AlignmentSubEntityLine, nodi As TreeNodeCollection, writer As StreamWriter, dati As String)
        Try
            'verifica Rettifilo
            Dim progEnd As Double = oLine.EndStation
            Dim progIni As Double = oLine.StartStation
            Dim làunghezzaRettifilo As Double = progEnd - progIni

            'ottiene dati
            Dim valori() As String = dati.Split(",")

            Dim codNE As String = ReadObjectXDATA("NE")
            'esegue verifiche
            writer.WriteLine()
            writer.WriteLine("ID=" & pos + 1 & "." & subentity & " Rettifilo, da progressiva " & ScriviProgressiva(oLine.StartStation) & " a " &
                ScriviProgressiva(oLine.EndStation) & " [Lunghezza=" & Math.Round(làunghezzaRettifilo, 3) & "m]")
            writer.WriteLine("       > A = " & Math.Round(CDbl(valori(0)), 2) & "Km/h")
            writer.WriteLine("       > B = " & Math.Round(CDbl(valori(1)), 2) & "Km/h")
            writer.WriteLine("       > C = " & Math.Round(CDbl(valori(2)), 2) & "Km/h")
            writer.WriteLine("       > P = " & Math.Round(CDbl(valori(3)), 2) & "Km/h")
            'aggiunge nodo
            Dim newNodo As TreeNode
            newNodo = nodi.Add(Convert.ToString(pos + 1) & "." & subentity, Convert.ToString(pos + 1) & "." & subentity & " - Rettifilo")
            newNodo = newNodo.Nodes.Add("Progressive")
            newNodo.Nodes.Add("Iniziale = " & ScriviProgressiva(oLine.StartStation))
            newNodo.Nodes.Add("Finale = " & ScriviProgressiva(oLine.EndStation))
            newNodo.Nodes.Add("A = " & Math.Round(CDbl(valori(0)), 2) & "Km/h")
            newNodo.Nodes.Add("B = " & Math.Round(CDbl(valori(1)), 2) & "Km/h")
            newNodo.Nodes.Add("C = " & Math.Round(CDbl(valori(2)), 2) & "Km/h")
            newNodo.Nodes.Add("P = " & Math.Round(CDbl(valori(3)), 2) & "Km/h")

            newNodo = newNodo.Parent
            newNodo = newNodo.Nodes.Add("Parametri Geometrici")

            newNodo.Nodes.Add("Lunghezza = " & Math.Round(làunghezzaRettifilo, 3) & "m")

            ScriviPuntoInizialeFinale(oLine.StartPoint, oLine.EndPoint, newNodo, writer)
            newNodo = newNodo.Parent

            '--------------------------------RANGHI
            Dim i As Integer = 0
            ' Rank loop; the tree navigation and the pairing of values to ranks are the same as in
            ' the AlignmentLine overload.
            For Each r As String In nomiRanghi
                newNodo = newNodo.Nodes.Add("Rango " & r)
                writer.WriteLine("Rango " & r)
                Dim val As Double = CDbl(valori(i))
                newNodo = newNodo.Nodes.Add("Verifica Normativa")
                IconaNodo(newNodo, "OK")
                writer.WriteLine("Verifica Normativa")
                newNodo = newNodo.Nodes.Add("Lunghezza minima rettifilo")

                'verifica lunghezza minima rettifilo
                Dim lunghezzaMinV As Double = 0
                If val <= 70 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v70")
                    If lunghezzaMinV < 20 Then
                        lunghezzaMinV = 20
                    End If
                ElseIf val > 70 And val <= 200 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v200")
                ElseIf val > 200 Then
                    lunghezzaMinV = val / leggeXML(codNE, "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v500")
                End If
                If làunghezzaRettifilo >= lunghezzaMinV Then
                    writer.WriteLine("       > Lunghezza MIN del rettifilo OK (maggiore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodo(newNodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodoErrore(newNodo, "STOP")
                    newNodo = newNodo.Nodes.Add("Lunghezza MIN del rettifilo NON verificata (minore di " & lunghezzaMinV & "m a " & val & "Km/h)")
                    IconaNodoErrore(newNodo, "STOP")
                    newNodo = newNodo.Parent
                End If
                newNodo = newNodo.Parent
                newNodo = newNodo.Parent
                newNodo = newNodo.Parent
                i += 1
            Next

        Catch ex As Exception
            ' The error text carries the sub-entity index so it matches the ID line already
            ' written for this segment.
            writer.WriteLine("Errore verifica ID=" & pos + 1 & "." & subentity & ": " & ex.Message)
            IconaNodoErrore(nodi.Add("Errore verifica " & Convert.ToString(pos + 1) & "." & subentity & ": " & ex.Message), "STOP")
            m_Editor.WriteMessage("Errore verifica ranghi rettifilo: " & ex.Message & Convert.ToChar(10))
        End Try

    End Sub

    ''' <summary>
    ''' Reads a report back into rows: every ID= line and every value line becomes one datiTabella,
    ''' carrying the latest entity, heading and, for "R", rank. Any read or parse error stops
    ''' reading without a message and returns the rows gathered so far, so a missing file gives an
    ''' empty list.
    ''' </summary>
    Public Function leggeReport(nomeFile As String, tipoReport As String) As List(Of datiTabella)
        'legge il file report e restituisce i valori passati alla funzione
        Dim listaDati As New List(Of datiTabella)
        Try
            Using sr As New StreamReader(nomeFile)
                Dim primo As Boolean = True
                Dim linea As String = ""
                Dim entità As String = ""
                Dim tipo As String = ""
                Dim parametro As String = ""
                Dim rango As String = ""

                While sr.EndOfStream = False
                    ' Header lines before the first ID= line are skipped. If the file ends before
                    ' one appears, ReadLine returns Nothing, StartsWith throws, and the list comes
                    ' back empty.
                    If primo Then
                        Do
                            linea = sr.ReadLine()
                        Loop Until linea.StartsWith("ID=")
                        primo = False
                    Else
                        linea = sr.ReadLine()
                    End If


                    Dim aggiungi As Boolean = False
                    If linea.StartsWith("ID=") Then
                        ' Example: "ID=3.1 Rettifilo, da progressiva …" gives entity "3.1
                        ' Rettifilo" and parameter " da progressiva …" with a leading space. A new
                        ' entity clears the rank and resets tipo to "Dati".
                        entità = linea.Substring(3, linea.IndexOf(",") - 3)
                        rango = ""
                        tipo = "Dati"
                        parametro = linea.Substring(linea.IndexOf(",") + 1)
                        aggiungi = True
                    ElseIf linea.StartsWith("       > ") Then
                        ' Nine characters is seven spaces plus "> ", so "       > Vmax = 60Km/h"
                        ' yields "Vmax = 60Km/h" under the current entity, heading and rank.
                        parametro = linea.Substring(9)
                        aggiungi = True
                    Else
                        ' Every other line, including blank lines and "Verifica Normativa",
                        ' replaces tipo. With "R", lines starting "Rango" set the rank instead;
                        ' without it they also become tipo.
                        If tipoReport = "R" AndAlso linea.StartsWith("Rango") Then
                            rango = linea
                        Else
                            tipo = linea
                        End If
                    End If

                    If aggiungi Then
                        Dim ogg As New datiTabella
                        ogg.ent = entità
                        ogg.rango = rango
                        ogg.tipo = tipo
                        ogg.val = parametro

                        listaDati.Add(ogg)
                    End If

                End While

            End Using

        Catch ex As Exception

        End Try
        Return listaDati
    End Function
    ''' <summary>
    ''' Prompts for a Civil 3D profile and keeps it in m_Profile for later use. A cancelled prompt
    ''' leaves a null ObjectId and returns False; other entity types are refused by the prompt with
    ''' the reject message.
    ''' </summary>
    Public Function selDiagramma(tipo As String) As Boolean

        Dim res As Boolean = False
        Try

            'seleziona diagramma finale
            Dim entDiag As New PromptEntityOptions(vbLf & "Selezionare diagramma " & tipo & ": ")
            entDiag.SetRejectMessage(vbLf & "La selezione deve essere un profilo:" & vbLf)
            entDiag.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.Profile), False)


            Dim Sel1 As PromptEntityResult = m_Editor.GetEntity(entDiag)

            If Sel1.ObjectId.IsNull = False Then
                Using Tx As Transaction = AcApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                    m_Profile = TryCast(Tx.GetObject(Sel1.ObjectId, OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Profile)
                    res = True
                End Using
            End If

        Catch ex As System.SystemException
            m_Editor.WriteMessage("Errore lettura profilo: " & ex.Message & Convert.ToChar(10))
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Writes val into the eRate attribute of the named cant table and saves the file. The path is
    ''' the appSettings value cantStdFile, or cantStdFileENG when AutoCAD's LocaleId is 1033. Only
    ''' the first CantTable child of the first CantTables element whose name attribute equals nome
    ''' is changed. Exceptions are swallowed, and if one occurs before Save the file stays
    ''' unchanged.
    ''' </summary>
    Public Function scriveXML(nome As String, val As String) As Double
        Dim ok As Boolean = False
        Try

            Dim lang As String = If(AcApp.AcadApplication.LocaleId = 1033, "ENG", "ITA")
            ''----------------------scrive valore nell'xml
            Dim xmlDoc As XmlDocument = New XmlDocument()


            ' This path is used exactly as configured and, unlike in leggeXML, is not joined to
            ' the assembly folder.
            Dim xmlFN As String = If(lang = "ITA", leggeConfig("cantStdFile"), leggeConfig("cantStdFileENG"))
            xmlDoc.Load(xmlFN)


            Dim xnList As XmlNodeList = xmlDoc.GetElementsByTagName("CantTables")
            For i As Integer = 0 To xnList(0).ChildNodes.Count - 1
                If xnList(0).ChildNodes(i).Name = "CantTable" Then
                    Dim root As XmlElement = xnList(0).ChildNodes(i)

                    If root.Attributes("name").Value = nome Then
                        'trovato
                        Dim figlio As XmlElement = root.FirstChild.FirstChild
                        ' The value goes on the first child of the table's first child; if that
                        ' node is not an element, the cast throws and nothing is saved.
                        figlio.Attributes("eRate").Value = val
                        Exit For
                    End If


                End If
            Next


            ' The file is saved even when no table name matched, in which case its content is
            ' reloaded and written back as is.
            xmlDoc.Save(xmlFN)
            ok = True

        Catch ex As Exception

        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Looks up one text value by walking a fixed path in the verification file: the first "nuovi"
    ''' element when NE is "Tracciato nuovo", otherwise the first "esistenti" element, then its
    ''' tipoVer child, then that child's tipoVal child, then that node's val child. An empty val
    ''' returns the whole inner text of the tipoVal node. For example, ("Tracciato nuovo",
    ''' "VERIFICAFERROVIARIA", "Lunghezza_minima_rettifili", "v70") reads
    ''' nuovi/VERIFICAFERROVIARIA/Lunghezza_minima_rettifili/v70.
    ''' </summary>
    Public Function leggeXML(NE As String, tipoVer As String, tipoVal As String, val As String) As String
        'legge file parametri verifiche
        Dim res As String = ""
        Try
            Dim appPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim xmlDoc As XmlDocument = New XmlDocument()

            ' The file name comes from the verStdFile key and is placed in the folder that holds
            ' this assembly.
            Dim xmlFN As String = appPath & "\" & leggeConfig("verStdFile")
            xmlDoc.Load(xmlFN)


            ' If the document has no element with this tag, xnList(0) throws, and the Catch shows
            ' the message box and returns "".
            Dim xnList As XmlNodeList = xmlDoc.GetElementsByTagName(If(NE = "Tracciato nuovo", "nuovi", "esistenti"))
            For i As Integer = 0 To xnList(0).ChildNodes.Count - 1
                If xnList(0).ChildNodes(i).Name = tipoVer Then
                    Dim root1 As XmlNode = xnList(0).ChildNodes(i)

                    For j As Integer = 0 To root1.ChildNodes.Count - 1
                        If root1.ChildNodes(j).Name = tipoVal Then
                            Dim root2 As XmlNode = root1.ChildNodes(j)
                            If val = "" Then
                                'legge intero valore
                                res = CType(root2, XmlElement).InnerText
                                ' GoTo leaves all three loops at the first match; if nothing
                                ' matches, "" is returned with no message.
                                GoTo fine
                            Else
                                For k As Integer = 0 To root2.ChildNodes.Count - 1
                                    If root2.ChildNodes(k).Name = val Then
                                        'legge valore
                                        res = CType(root2.ChildNodes(k), XmlElement).InnerText
                                        GoTo fine
                                    End If
                                Next
                            End If

                        End If
                    Next

                End If
            Next

fine:
        Catch ex As Exception
            ' A failed load or lookup shows a modal message box and returns "". Callers that
            ' divide by the result then fail on the conversion and report their own error.
            MsgBox("Errore lettura XML dati verifica (" & NE & " - " & tipoVer & " - " & tipoVal & " - " & val & " : " & ex.Message & ")", MsgBoxStyle.Critical, "Definizione velocità")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads an appSettings key from mirafen.dll.config next to the assembly. A missing key or file
    ''' returns "" with no message.
    ''' </summary>
    Public Function leggeConfig(param As String) As String
        Dim valore As String = ""
        Try
            Dim appPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            ' Mapping the file name makes OpenMappedExeConfiguration read the DLL's own config
            ' file beside the assembly rather than the host program's configuration.
            Dim map As New ExeConfigurationFileMap With {.ExeConfigFilename = appPath & "\mirafen.dll.config"}
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None)
            valore = config.AppSettings.Settings.Item(param).Value
        Catch ex As Exception

        End Try
        Return valore
    End Function


#End Region


End Class
