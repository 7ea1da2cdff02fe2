' Lists each design-speed segment of the current Civil 3D alignment, then runs the per-element
' checks on every alignment entity, writing both to a temporary text file and to the palette's
' TreeView. verificaRanghi first lists each selected segment with its stations, length, speed and
' the four values A, B, C and P read from the segment's XData, and adds a "t"-keyed root node for
' it. Only if at least one segment was listed does it walk the entities in order, work out which
' segments each one spans, and pass the entity, or each of its sub-entities, to
' verificaRanghiRettifilo, verificaRanghiCurva, verificaRanghiClotoide or verificaRanghiClotoideM.
' Those routines receive the same writer, the tree's root node collection and the segment's XData
' string, and each call first looks up the segment's node by key, so the listing must run before
' the entity walk. The result form is prepared before any output and shown only after the file is
' closed.
Imports System
Imports System.Math

Imports System.IO.StringReader
Imports System.IO.StringWriter
Imports System.IO.TextReader
Imports System.IO.TextWriter

Imports System.Collections.ArrayList
Imports System.Collections.Queue
Imports System.Collections.Hashtable

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors


Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common

Imports Autodesk.AECC.Interop.UiLayer

Partial Public Class mirafen
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

#Region "Analisi singola tratta"

    ''' <summary>
    ''' trattaSel is either "Tutte", which processes every segment, or a label "Tratta N" matching
    ''' one segment's SpeedNumber; any other text lists no segment and ends with the "Dati tratta
    ''' non presenti" message. When m_Alignment is Nothing only a message box is shown.
    ''' </summary>
    Public Sub verificaRanghi(Optional ByVal trattaSel As String = "Tutte")
        ' chiama le allineamento in base alla lista dei tracciati disponibili
        If Not (IsNothing(m_Alignment)) Then
            GetCivilObject()
            ' The Using block disposes the transaction on every exit path below, including the
            ' early Exit Sub after a failed file creation and the one in the error handler.
            Using acTrans As Transaction = m_Database.TransactionManager.StartTransaction()
                ' m_Alignment is reopened by its ObjectId inside this transaction, so its entities
                ' and design speeds below are read through it; the transaction is only ever
                ' aborted because nothing is written to the drawing.
                m_Alignment = acTrans.GetObject(m_Alignment.ObjectId, OpenMode.ForRead)

                ' fs is a class field; every run writes to the same file in the temp folder, and
                ' the StreamWriter below overwrites any previous content.
                fs = IO.Path.GetTempPath & "Verifica_Ranghi.txt"

                Dim f_out As IO.StreamWriter
                Try
                    ' If the file cannot be created the method stops here, before the result form
                    ' is prepared or any tree node is added.
                    f_out = New System.IO.StreamWriter(fs)
                Catch ex As System.Exception
                    MsgBox("ERRORE: non riesco a creare il file di output '" & fs & "'", MsgBoxStyle.Critical, "ERRORE")
                    Exit Sub
                End Try

                'scorro la lista delle tratte per mostrare solo quella selezionata dalla combo

                FormRisultatiAnalisi_Prepara()

                ' Declared outside the Try so the error handler can report the zero-based position
                ' of the entity being processed; it stays 0 if the failure happens while segments
                ' are being listed.
                Dim i As Integer = 0

                ' e stampo i risultati ottenuti
                Try

                    f_out.WriteLine()
                    f_out.WriteLine("=============================================")
                    f_out.WriteLine("Analisi del tracciato")
                    f_out.WriteLine("=============================================")
                    f_out.WriteLine("Nome del tracciato: " & m_Alignment.Name)
                    f_out.WriteLine("=============================================")

                    ' Count - 1 is the last order index; with no entities it is -1 and the entity
                    ' loop does not run. Held as Object, so later comparisons with i are
                    ' late-bound.
                    Dim LastItem As Object = m_Alignment.Entities.Count - 1
                    ' Becomes True only when a segment is listed to the end, and the whole entity
                    ' walk depends on it.
                    Dim isSingleSpeed As Boolean = False
                    Dim sTratta As Autodesk.Civil.DatabaseServices.DesignSpeedCollection = m_Alignment.DesignSpeeds
                    Dim n As TreeNode

                    ReadObjectXDATA("T")

                    'stampo i risultati delle tratte
                    For id As Integer = 0 To sTratta.Count - 1
                        ' An exception while listing a segment is swallowed so the remaining
                        ' segments are still listed; a segment that fails here does not set
                        ' isSingleSpeed.
                        Try
                            Dim speed As Autodesk.Civil.DatabaseServices.DesignSpeed = sTratta.Item(id)

                            ' "Tratta " & SpeedNumber is the same text used as the segment node's
                            ' label, so a selection made from those labels matches exactly one
                            ' segment.
                            If trattaSel = "Tutte" Or trattaSel = "Tratta " & speed.SpeedNumber.ToString Then

                                Dim Vtr As Double = sTratta.Item(id).Value
                                Dim FinTr As Double
                                ' A segment ends where the next design speed begins, and the last
                                ' one ends at the alignment's ending station. Example: speeds at
                                ' stations 0, 500 and 1200 on an alignment ending at 1800 give
                                ' segment 2 from 500 to 1200 (700 m) and segment 3 from 1200 to
                                ' 1800 (600 m).
                                If id < sTratta.Count - 1 Then
                                    FinTr = sTratta.Item(id + 1).Station
                                Else
                                    FinTr = m_Alignment.EndingStation
                                End If
                                Dim LunTr As Double = FinTr - speed.Station

                                ' The XData entry "TrattaN" must hold at least four
                                ' comma-separated numbers, read in order as A, B, C and P; fewer
                                ' fields or a value CDbl cannot convert throws, and the Catch
                                ' skips the rest of this segment.
                                Dim testArray() As String = ReadObjectXDATA("Tratta" & speed.SpeedNumber.ToString()).Split(",")
                                ' The key "t" & SpeedNumber is what the entity walk uses with
                                ' IndexOfKey to find this segment again; once added here the node
                                ' stays in the tree even if a later line for this segment fails.
                                n = myPalette.TreeView1.Nodes.Add("t" & speed.SpeedNumber.ToString, "Tratta " & speed.SpeedNumber.ToString)

                                f_out.WriteLine()
                                f_out.WriteLine("Tratta " & speed.SpeedNumber.ToString & ", da progressiva " & ScriviProgressiva(speed.Station) & " a " & ScriviProgressiva(FinTr) & " [Lunghezza=" & Math.Round(LunTr, 3) & "m]")
                                f_out.WriteLine("       > Velocità = " & Math.Round(Vtr, 2))
                                f_out.WriteLine("       > A = " & Math.Round(CDbl(testArray(0)), 2) & "Km/h")
                                f_out.WriteLine("       > B = " & Math.Round(CDbl(testArray(1)), 2) & "Km/h")
                                f_out.WriteLine("       > C = " & Math.Round(CDbl(testArray(2)), 2) & "Km/h")
                                f_out.WriteLine("       > P = " & Math.Round(CDbl(testArray(3)), 2) & "Km/h")

                                ' n moves down into the "Progressive" child, so stations, speed
                                ' and A, B, C, P all become children of that node; n.Parent then
                                ' returns to the segment node so "Parametri Geometrici" is added
                                ' beside "Progressive".
                                n = n.Nodes.Add("Progressive")
                                n.Nodes.Add("Iniziale = " & ScriviProgressiva(speed.Station))
                                n.Nodes.Add("Finale = " & ScriviProgressiva(FinTr))

                                n.Nodes.Add("Velocità = " & Math.Round(Vtr, 2) & "Km/h")
                                n.Nodes.Add("A = " & Math.Round(CDbl(testArray(0)), 2) & "Km/h")
                                n.Nodes.Add("B = " & Math.Round(CDbl(testArray(1)), 2) & "Km/h")
                                n.Nodes.Add("C = " & Math.Round(CDbl(testArray(2)), 2) & "Km/h")
                                n.Nodes.Add("P = " & Math.Round(CDbl(testArray(3)), 2) & "Km/h")

                                n = n.Parent

                                n = n.Nodes.Add("Parametri Geometrici")
                                n.Nodes.Add("Lunghezza = " & Math.Round(LunTr, 3) & "m")

                                isSingleSpeed = True
                            End If
                        Catch ex As System.Exception
                        End Try

                    Next

                    ' Without a listed segment the per-entity checks are skipped entirely, since
                    ' each one needs a segment node and that segment's XData.
                    If isSingleSpeed = True Then

                        ' i = ii converts the Object counter to the Integer that every
                        ' verification routine receives and that the error handler reports.
                        For ii As Object = 0 To LastItem
                            i = ii

                            ' Entities are fetched by order index, so i follows the sequence along
                            ' the alignment rather than creation order.
                            Dim ent As AlignmentEntity = m_Alignment.Entities.GetEntityByOrder(ii)

                            Dim pk As Double = ent(0).StartStation
                            Dim cSpeed As DesignSpeed

                            Try
                                cSpeed = sTratta.GetDesignSpeed(pk)
                                Dim curSpeed As Double = cSpeed.Value
                            Catch

                            End Try

                            ' The numeric cases are EntityType values; each branch casts ent to
                            ' the matching Civil 3D class, and a cast that does not fit throws and
                            ' ends the analysis through the outer Catch.
                            Select Case ent.EntityType
                                Case 257   'retta
                                    Dim eLine As AlignmentLine = ent
#Region "Rettifili"

                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    ' Finds the first and last segment the line overlaps: for each
                                    ' pair of consecutive design speeds j and j+1, a start station
                                    ' inside [station j, station j+1] sets MinSpeed, and the first
                                    ' pair containing the end station sets MaxSpeed and stops.
                                    ' Example with speeds at 0 (1), 500 (2) and 1200 (3): a line
                                    ' from 450 to 800 gives MinSpeed 1 and MaxSpeed 2, so it is
                                    ' checked against both segments.
                                    For j As Integer = 0 To sTratta.Count - 2
                                        If eLine.StartStation >= sTratta.Item(j).Station And eLine.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If eLine.EndStation >= sTratta.Item(j).Station And eLine.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    ' A zero means the station lay in no pair, which happens past
                                    ' the last design-speed station or with fewer than two design
                                    ' speeds; the last segment is then used. Example with the
                                    ' speeds above: a line from 1300 to 1500 gives 3 and 3, one
                                    ' from 400 to 1300 gives 1 and 3.
                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    ' Speed numbers are walked as consecutive integers, so each
                                    ' segment between the first and the last one spanned gets its
                                    ' own check with its own XData.
                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            ' IndexOfKey returns -1 when no "tN" node exists, and
                                            ' indexing the collection with -1 throws, which stops
                                            ' the whole analysis through the outer Catch; the
                                            ' segment listing has to have created this node.
                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            ' This overload takes no part number, unlike the one
                                            ' used below for the tangent inside an S.T.S. group.
                                            verificaRanghiRettifilo(i, eLine, myPalette.TreeView1.Nodes, f_out, ReadObjectXDATA("Tratta" & nSpeed.ToString))
                                        End If
                                    Next
#End Region
                                Case 258   'arco
                                    'scrive una nota trattandosi di una curva circolare
                                    Dim eArc As AlignmentArc = ent
#Region "Curve Circolari"
                                    'Se vado qui, l'arco è una curva circolare
                                    'Me la faccio arrivare come argomento della funzione di analisi

                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    ' Same span search as for lines, with both bounds inclusive,
                                    ' so an arc starting exactly on a design-speed station gets
                                    ' the later segment as MinSpeed. Example: an arc from 500 to
                                    ' 600 sets MinSpeed 1 at j=0, then j=1 overwrites it with 2
                                    ' and sets MaxSpeed 2.
                                    For j As Integer = 0 To sTratta.Count - 2
                                        If eArc.StartStation >= sTratta.Item(j).Station And eArc.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If eArc.EndStation >= sTratta.Item(j).Station And eArc.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            ' The arc is checked once for each segment it spans,
                                            ' each time with that segment's XData string.
                                            verificaRanghiCurva(i, eArc, myPalette.TreeView1.Nodes, f_out, ReadObjectXDATA("Tratta" & nSpeed.ToString))
                                        End If
                                    Next

#End Region
                                Case 259   'clotoide
#Region "Clotoidi"
                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    Dim eSp As AlignmentSCS = Nothing
                                    Dim eSpi As AlignmentSpiral = Nothing

                                    ' The entity is first treated as a standalone AlignmentSpiral;
                                    ' if that cast or its span search throws, the Catch repeats
                                    ' the search with the entity cast to AlignmentSCS. Either way
                                    ' only MinSpeed and MaxSpeed come out of this block.
                                    Try
                                        eSpi = ent
                                        For j As Integer = 0 To sTratta.Count - 2
                                            If eSpi.StartStation >= sTratta.Item(j).Station And eSpi.StartStation <= sTratta.Item(j + 1).Station Then
                                                MinSpeed = sTratta.Item(j).SpeedNumber
                                            End If
                                            If eSpi.EndStation >= sTratta.Item(j).Station And eSpi.EndStation <= sTratta.Item(j + 1).Station Then
                                                MaxSpeed = sTratta.Item(j).SpeedNumber
                                                Exit For
                                            End If
                                        Next
                                    Catch
                                        eSp = ent
                                        For j As Integer = 0 To sTratta.Count - 2
                                            If eSp.StartStation >= sTratta.Item(j).Station And eSp.StartStation <= sTratta.Item(j + 1).Station Then
                                                MinSpeed = sTratta.Item(j).SpeedNumber
                                            End If
                                            If eSp.EndStation >= sTratta.Item(j).Station And eSp.EndStation <= sTratta.Item(j + 1).Station Then
                                                MaxSpeed = sTratta.Item(j).SpeedNumber
                                                Exit For
                                            End If
                                        Next
                                    End Try

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            Dim tratta As String = ReadObjectXDATA("Tratta" & nSpeed.ToString)
                                            'la prima clotoide che incontro in questa tratta non è legata a curve precedenti
                                            If Not (i > 0 AndAlso i < LastItem AndAlso m_Alignment.Entities(i - 1).EntityType = 258 AndAlso m_Alignment.Entities(i + 1).EntityType = 258) Then
                                                If i > 0 AndAlso m_Alignment.Entities(i - 1).EntityType = 258 Then
                                                    verificaRanghiClotoide(i, "f", eSpi, myPalette.TreeView1.Nodes, f_out, tratta)
                                                ElseIf i < LastItem AndAlso m_Alignment.Entities(i + 1).EntityType = 258 Then
                                                    verificaRanghiClotoide(i, "i", eSpi, myPalette.TreeView1.Nodes, f_out, tratta)
                                                End If
                                            End If
                                        End If
                                    Next

#End Region
                                ' Type 260 carries both spirals, 264 only the entry one and 265
                                ' only the exit one, as the type tests below show; the arc is
                                ' always checked.
                                Case 260, 264, 265   'spirale - S.C.S.
                                    'scrive una nota trattandosi di una curva circolare riga scs
                                    Dim eSCS As AlignmentSCS = ent
#Region "Rango SCS"

                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    For j As Integer = 0 To sTratta.Count - 2
                                        If eSCS.StartStation >= sTratta.Item(j).Station And eSCS.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If eSCS.EndStation >= sTratta.Item(j).Station And eSCS.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            Dim tratta As String = ReadObjectXDATA("Tratta" & nSpeed.ToString)

                                            'Se l'entita e' una curva composta (Spirale-arco-spirale), fare la verifica dell'intera entita
                                            Dim spirale As AlignmentSubEntitySpiral
                                            ' coeff numbers the parts in order along the entity.
                                            ' Example: for type 260 the entry spiral is part 1,
                                            ' the arc part 2 and the exit spiral part 3; for type
                                            ' 265 the arc is part 1 and the exit spiral part 2.
                                            Dim coeff As Integer = 1
                                            If ent.EntityType = 260 Or ent.EntityType = 264 Then

                                                spirale = eSCS.SpiralIn
                                                verificaRanghiClotoide(i, coeff, "i", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                                coeff += 1
                                            End If

                                            verificaRanghiCurva(i, coeff, eSCS.Arc, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            If ent.EntityType = 260 Or ent.EntityType = 265 Then

                                                spirale = eSCS.SpiralOut
                                                verificaRanghiClotoide(i, coeff, "f", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            End If

                                        End If
                                    Next
#End Region
                                Case 269   'S.C.S. - S.C.S
#Region "Rango SCSSCS"
                                    ' Six parts are checked in order with coeff 1 to 6: Spiral1
                                    ' and Spiral3 as entry ("i"), Spiral2 and Spiral4 as exit
                                    ' ("f"), and Arc1 and Arc2 with the curve check.
                                    Dim eSCS_SCS As AlignmentSCSSCS = ent

                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    For j As Integer = 0 To sTratta.Count - 2
                                        If eSCS_SCS.StartStation >= sTratta.Item(j).Station And eSCS_SCS.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If eSCS_SCS.EndStation >= sTratta.Item(j).Station And eSCS_SCS.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            Dim tratta As String = ReadObjectXDATA("Tratta" & nSpeed.ToString)

                                            'Se l'entita e' una curva composta (spirale-arco-spirale-spirale-arco-spirale), fare la verifica dell'intera entita
                                            Dim spirale As AlignmentSubEntitySpiral
                                            Dim coeff As Integer = 1

                                            spirale = eSCS_SCS.Spiral1
                                            verificaRanghiClotoide(i, coeff, "i", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            verificaRanghiCurva(i, coeff, eSCS_SCS.Arc1, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            spirale = eSCS_SCS.Spiral2
                                            verificaRanghiClotoide(i, coeff, "f", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            spirale = eSCS_SCS.Spiral3
                                            verificaRanghiClotoide(i, coeff, "i", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            verificaRanghiCurva(i, coeff, eSCS_SCS.Arc2, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1
                                            spirale = eSCS_SCS.Spiral4
                                            verificaRanghiClotoide(i, coeff, "f", spirale, myPalette.TreeView1.Nodes, f_out, tratta)

                                        End If
                                    Next
#End Region
                                Case 268   'S.C.S. - C - S.C.S.
#Region "Rango SCSCS"
                                    ' Five parts numbered 1 to 5; the middle Spiral2 joins Arc1 to
                                    ' Arc2, so it goes to verificaRanghiClotoideM without an entry
                                    ' or exit flag, while Spiral1 is checked as entry and Spiral3
                                    ' as exit.
                                    Dim eSCS_C_SCS As AlignmentSCSCS = ent

                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    For j As Integer = 0 To sTratta.Count - 2
                                        If eSCS_C_SCS.StartStation >= sTratta.Item(j).Station And eSCS_C_SCS.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If eSCS_C_SCS.EndStation >= sTratta.Item(j).Station And eSCS_C_SCS.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            Dim tratta As String = ReadObjectXDATA("Tratta" & nSpeed.ToString)

                                            'Se l'entita e' una curva composta (sclotoide-c-sclotoide), fare la verifica dell'intera entita
                                            Dim spirale As AlignmentSubEntitySpiral
                                            Dim coeff As Integer = 1

                                            spirale = eSCS_C_SCS.Spiral1
                                            verificaRanghiClotoide(i, coeff, "i", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            verificaRanghiCurva(i, coeff, eSCS_C_SCS.Arc1, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            spirale = eSCS_C_SCS.Spiral2
                                            verificaRanghiClotoideM(i, coeff, spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            verificaRanghiCurva(i, coeff, eSCS_C_SCS.Arc2, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            spirale = eSCS_C_SCS.Spiral3
                                            verificaRanghiClotoide(i, coeff, "f", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1
                                        End If
                                    Next


#End Region
                                ' Type 261 has both spirals, 262 only the entry one and 263 only
                                ' the exit one; the tangent between them always gets the line
                                ' check.
                                Case 261, 262, 263 'spirale - S.T.S.
#Region "Sequenza S.T.S."

                                    Dim ents As AlignmentSTS = Nothing

                                    ents = ent
                                    'Se l'entita' e' una curva composta (Spirale - Tangente - Spirale), fare la verifica dell'intera entita'
                                    Dim MinSpeed As Integer = 0
                                    Dim MaxSpeed As Integer = 0

                                    For j As Integer = 0 To sTratta.Count - 2
                                        If ents.StartStation >= sTratta.Item(j).Station And ents.StartStation <= sTratta.Item(j + 1).Station Then
                                            MinSpeed = sTratta.Item(j).SpeedNumber
                                        End If
                                        If ents.EndStation >= sTratta.Item(j).Station And ents.EndStation <= sTratta.Item(j + 1).Station Then
                                            MaxSpeed = sTratta.Item(j).SpeedNumber
                                            Exit For
                                        End If
                                    Next

                                    If MinSpeed = 0 Then MinSpeed = sTratta.Last.SpeedNumber
                                    If MaxSpeed = 0 Then MaxSpeed = sTratta.Last.SpeedNumber

                                    For nSpeed As Integer = MinSpeed To MaxSpeed
                                        If trattaSel = "Tutte" Or trattaSel = "Tratta " & nSpeed.ToString Then

                                            n = myPalette.TreeView1.Nodes(myPalette.TreeView1.Nodes.IndexOfKey("t" & nSpeed.ToString))
                                            Dim tratta As String = ReadObjectXDATA("Tratta" & nSpeed.ToString)
                                            Dim spirale As AlignmentSubEntitySpiral
                                            Dim coeff As Integer = 1

                                            If ent.EntityType = 261 Or ent.EntityType = 262 Then
                                                spirale = ents.SpiralIn
                                                verificaRanghiClotoide(i, coeff, "i", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                                coeff += 1
                                            End If

                                            ' The tangent is numbered after the entry spiral when
                                            ' that exists. Example: for type 263 the tangent is
                                            ' part 1 and the exit spiral part 2.
                                            verificaRanghiRettifilo(i, coeff, ents.Tangent, myPalette.TreeView1.Nodes, f_out, tratta)
                                            coeff += 1

                                            If ent.EntityType = 261 Or ent.EntityType = 263 Then
                                                spirale = ents.SpiralOut
                                                verificaRanghiClotoide(i, coeff, "f", spirale, myPalette.TreeView1.Nodes, f_out, tratta)
                                            End If

                                        End If
                                    Next
#End Region
                                ' Any other entity type is reported without a check: a line in the
                                ' file and a root tree node with its length and its start and end
                                ' points.
                                Case Else
                                    'tutto il resto al momento non gestito
#Region "Casi non gestiti"

                                    'segnalo il tipo di elemento

                                    Dim s As String = " Elemento di tipo non supportato: [" & ent.GetType.ToString & " (" & ent.EntityType & ")]"
                                    f_out.WriteLine()
                                    f_out.WriteLine("ID=" & i + 1 & s)
                                    ' The key and label use i + 1, so these nodes are numbered
                                    ' from 1 while i is zero-based.
                                    n = myPalette.TreeView1.Nodes.Add(Convert.ToString(i + 1), (CType(i + 1 & " -" & s, String)))

                                    'scrivo lunghezza e punti iniziale/finale
                                    Dim eNot As AlignmentCurve = ent

                                    ' Length is the station difference, rounded to three decimals
                                    ' in the tree.
                                    Dim Lun As Double = eNot.EndStation - eNot.StartStation
                                    n = n.Nodes.Add("Parametri Geometrici")
                                    n.Nodes.Add("Lunghezza = " & Math.Round(Lun, 3) & "m")

                                    ' The points are written under the "Parametri Geometrici" node
                                    ' and into the file; n.Parent afterwards returns to the
                                    ' element node.
                                    ScriviPuntoInizialeFinale(eNot.StartPoint, eNot.EndPoint, n, f_out)
                                    'torno su
                                    n = n.Parent()
#End Region
                            End Select

                        Next

                    Else
                        ' Reached when trattaSel matched no segment or every matching segment
                        ' failed to list; the file still holds the header.
                        f_out.WriteLine("Dati tratta non presenti: impossibile procedere")
                        MsgBox("Dati tratta non presenti: impossibile procedere", MsgBoxStyle.Critical, "Verifica normativa")
                    End If

                    ' The writer is closed before the form is shown, so the file is complete when
                    ' FormRisultatiAnalisi_Mostra runs.
                    f_out.Close()

                    FormRisultatiAnalisi_Mostra()

                Catch ex As System.Exception
                    ' Any exception not caught by an inner block, such as a failed node lookup or
                    ' cast, ends the analysis: the message shows the zero-based entity position i,
                    ' the file is closed with whatever was written, and neither the form nor the
                    ' combo is updated.
                    Dim errsys As String = "Errore di sistema - " & ex.Message
                    MsgBox("Segmento[" & i & "] - " & errsys, MsgBoxStyle.Critical, "Verifica normativa")
                    f_out.Close()
                    Exit Sub
                End Try

                'visualizzo comunque l'intero elenco delle tratte nella selezione
                myPalette.ComboTratte.SelectedItem = trattaSel
                ' Aborting is enough because the alignment was only read and nothing in the
                ' drawing changed.
                acTrans.Abort()

            End Using
        Else
            ' Reached when no alignment was chosen before the call.
            MsgBox("Nessun Tracciato Selezionato", MsgBoxStyle.Critical, "Verifica normativa")
        End If

    End Sub
#End Region


End Class
