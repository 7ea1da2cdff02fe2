' Checks one variable-radius alignment sub-entity against limits for each rank named in
' nomiRanghi. It reads the applied cant at the sub-entity's start and end stations from the
' alignment's cant critical stations and pairs each rank, by index, with one speed taken from the
' comma-separated dati string. For each rank it derives the cant change, the change in cant
' insufficiency and several rates from these. It writes each result to the StreamWriter report and
' mirrors it as TreeNodes under nodi. Each value is then compared with a limit that leggeXML reads
' from the file named by ReadObjectXDATA("NE"). Any exception stops the check and adds a STOP node
' instead.
Imports System.Math
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Settings
Imports System.IO

Partial Public Class mirafen
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    ''' <summary>
    ''' pos is shown as pos + 1 and, with subentity, forms the "pos+1.subentity" id used in the
    ''' report, the node key and every check node's Tag. When posIF is "i", RadiusOut is used as the
    ''' displayed radius; any other value uses RadiusIn. dati must hold at least four numbers for
    ''' the A, B, C and P lines, and at least as many as nomiRanghi has ranks.
    ''' </summary>
    Private Sub verificaRanghiClotoide(ByVal pos As Integer, ByVal subentity As Integer, ByVal posIF As String, ByVal oC As AlignmentSubEntitySpiral, ByVal nodi As System.Windows.Forms.TreeNodeCollection, ByVal writer As StreamWriter, ByVal dati As String)
        Try
            ' Length in station units, for example 100 m from station 1200 to 1300. A zero length
            ' makes the Double divisions below give Infinity or NaN rather than throwing.
            Dim Lunghezza As Double = oC.EndStation - oC.StartStation
            Dim Ri As Double = oC.RadiusIn
            Dim Ro As Double = oC.RadiusOut
            Dim Datis As String() = dati.Split(",")

            ' The path returned here is passed to every leggeXML call, so all limits for every
            ' rank come from that one file.
            Dim nePath As String = ReadObjectXDATA("NE")
            Dim VariazioneSopraelevazione As Double = 0
            Dim VariazioneInsufficienzasopraelevazione As Double = 0
            Dim R As Double = 0
            ' Each lookup accepts a critical station within 0.1 of the given station. If either
            ' lookup finds nothing, the header reports a cant change of 0 and a radius of 0.
            Dim critStaIniziale As CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.StartStation, 0.1)
            Dim critStaFinale As CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.EndStation, 0.1)
            If critStaIniziale IsNot Nothing And critStaFinale IsNot Nothing Then
                ' The cant difference is multiplied by 1000 to match the "mm" label. For example,
                ' 0.100 at the start and 0.000 at the end gives 100.
                VariazioneSopraelevazione = Abs(critStaIniziale.AppliedCANT - critStaFinale.AppliedCANT) * 1000
                R = If(posIF = "i", oC.RadiusOut, oC.RadiusIn)
            End If
            writer.WriteLine()
            ' For pos = 2 and subentity = 1, the id printed here is "3.1".
            writer.WriteLine("ID=" & pos + 1 & "." & subentity & " Curva a raggio variabile, da progressiva " & ScriviProgressiva(oC.StartStation) & " a " & ScriviProgressiva(oC.EndStation) & " [Lunghezza=" & Round(Lunghezza, 3) & "m, Raggio=" & Round(R, 3) & "m, Variazione sopraelevazione=" & Round(VariazioneSopraelevazione, 0) & "mm]")
            writer.WriteLine("       > A = " & Round(CDbl(Datis(0)), 2) & "Km/h")
            writer.WriteLine("       > B = " & Round(CDbl(Datis(1)), 2) & "Km/h")
            writer.WriteLine("       > C = " & Round(CDbl(Datis(2)), 2) & "Km/h")
            writer.WriteLine("       > P = " & Round(CDbl(Datis(3)), 2) & "Km/h")
            ' The node key is the bare id, for example "3.1", while the text adds the element
            ' description.
            Dim Nodo As System.Windows.Forms.TreeNode = nodi.Add(Convert.ToString(pos + 1) & "." & subentity, Convert.ToString(pos + 1) & "." & subentity & " - Curva a raggio variabile")

            ' Nodo moves down with each Nodes.Add and back up with Parent. At the start of every
            ' rank iteration it must point at this sub-entity node.
            Nodo = Nodo.Nodes.Add("Progressive")
            Nodo.Nodes.Add("Iniziale = " & ScriviProgressiva(oC.StartStation))
            Nodo.Nodes.Add("Finale = " & ScriviProgressiva(oC.EndStation))
            Nodo.Nodes.Add("A = " & Round(CDbl(Datis(0)), 2) & "Km/h")
            Nodo.Nodes.Add("B = " & Round(CDbl(Datis(1)), 2) & "Km/h")
            Nodo.Nodes.Add("C = " & Round(CDbl(Datis(2)), 2) & "Km/h")
            Nodo.Nodes.Add("P = " & Round(CDbl(Datis(3)), 2) & "Km/h")
            Nodo = Nodo.Parent
            Nodo = Nodo.Nodes.Add("Parametri Geometrici")
            Nodo.Nodes.Add("Lunghezza = " & Round(Lunghezza, 3) & "m")
            Nodo.Nodes.Add("Raggio = " & Round(R, 3) & "m")
            ' Adds the start and end point entries under the "Parametri Geometrici" node and
            ' writes them to the report.
            ScriviPuntoInizialeFinale(oC.StartPoint, oC.EndPoint, Nodo, writer)
            Nodo = Nodo.Parent
            ' i is the index into Datis, so the rank at position i in nomiRanghi is checked with
            ' the speed Datis(i).
            Dim i As Integer = 0
            For Each Rango As String In nomiRanghi
                Nodo = Nodo.Nodes.Add("Rango " & Rango)
                writer.WriteLine("Rango " & Rango)
                ' The string converts to Double implicitly. A missing entry or a non-numeric entry
                ' throws, and the Catch block below handles it.
                Dim vp As Double = Datis(i)
                ' These stations depend only on the sub-entity and not on the rank, so each
                ' iteration finds the same pair as the header lookup.
                Dim critStaI As CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.StartStation, 0.1)
                Dim critStaF As CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.EndStation, 0.1)
                ' Both branches compute the cant change and the insufficiency change the same way.
                ' They differ only in which radius is assigned to R.
                If posIF = "i" Then
                    If critStaI IsNot Nothing And critStaF IsNot Nothing Then
                        VariazioneSopraelevazione = Abs(critStaI.AppliedCANT - critStaF.AppliedCANT) * 1000
                        R = oC.RadiusOut
                        Dim maxSop As Double = critStaI.AppliedCANT
                        Dim RiI As Double = oC.RadiusIn
                        Dim insufficenzaIS_I As Double = 0
                        ' An infinite radius marks a straight end. That end's insufficiency is
                        ' then left at 0 and not computed as minus the cant.
                        If Not Double.IsInfinity(RiI) Then
                            Dim sRiI As Double = critStaI.AppliedCANT * 1000
                            ' Insufficiency is 11.8·v²/R minus the cant in mm. With v = 100, R =
                            ' 1000 and a cant of 0.100, this gives 118 − 100 = 18.
                            insufficenzaIS_I = 11.8 * (vp ^ 2 / RiI) - sRiI
                        End If
                        Dim RoI As Double = oC.RadiusOut
                        Dim insufficenzaIS_II As Double = 0
                        If Not Double.IsInfinity(RoI) Then
                            Dim sRoI As Double = critStaF.AppliedCANT * 1000
                            insufficenzaIS_II = 11.8 * (vp ^ 2 / RoI) - sRoI
                        End If
                        ' ΔI is the absolute difference between the two ends. A spiral from a
                        ' straight (0) to the end above (18) gives ΔI = 18.
                        VariazioneInsufficienzasopraelevazione = Abs(insufficenzaIS_I - insufficenzaIS_II)
                    End If
                Else
                    If critStaI IsNot Nothing And critStaF IsNot Nothing Then
                        VariazioneSopraelevazione = Abs(critStaI.AppliedCANT - critStaF.AppliedCANT) * 1000
                        R = oC.RadiusIn
                        Dim maxSop As Double = critStaI.AppliedCANT
                        Dim RiI As Double = oC.RadiusIn
                        Dim insufficenzaIS_I As Double = 0
                        If Not Double.IsInfinity(RiI) Then
                            Dim sRiI As Double = critStaI.AppliedCANT * 1000
                            insufficenzaIS_I = 11.8 * (vp ^ 2 / RiI) - sRiI
                        End If
                        Dim RoI As Double = oC.RadiusOut
                        Dim insufficenzaIS_II As Double = 0
                        If Not Double.IsInfinity(RoI) Then
                            Dim sRoI As Double = critStaF.AppliedCANT * 1000
                            insufficenzaIS_II = 11.8 * (vp ^ 2 / RoI) - sRoI
                        End If
                        VariazioneInsufficienzasopraelevazione = Abs(insufficenzaIS_I - insufficenzaIS_II)
                    End If
                End If
                Nodo = Nodo.Nodes.Add("Parametri Cinematici")
                writer.WriteLine("Parametri Cinematici")
                Nodo.Nodes.Add("Variazione sopraelevazione ΔD = " & Round(VariazioneSopraelevazione, 0) & "mm")
                writer.WriteLine("       > Variazione sopraelevazione ΔD = " & Round(VariazioneSopraelevazione, 0) & "mm")
                Nodo.Nodes.Add("Variazione dell'insufficienza di sopraelevazione ΔI = " & Round(VariazioneInsufficienzasopraelevazione, 0) & "mm")
                writer.WriteLine("       > Variazione dell'insufficienza di sopraelevazione ΔI = " & Round(VariazioneInsufficienzasopraelevazione, 0) & "mm")
                ' v/3.6 converts km/h to m/s, and dividing by the length gives a rate per second.
                ' With ΔI = 18, v = 100 and L = 100: 18/153 × 100/360 ≈ 0.033, shown as 0.03.
                Dim Contraccolpo As Double = VariazioneInsufficienzasopraelevazione / 153 * vp / (3.6 * Lunghezza)
                Nodo.Nodes.Add("Contraccolpo Ψ = " & Round(Contraccolpo, 2) & "m/s2")
                writer.WriteLine("       > Contraccolpo Ψ = " & Round(Contraccolpo, 2) & "m/s2")
                ' With ΔD = 100, v = 100 and L = 100, this gives 10000/540000 ≈ 0.0185, shown as
                ' 0.02.
                Dim Rollio As Double = VariazioneSopraelevazione * vp / (5400 * Lunghezza)
                Nodo.Nodes.Add("Rollio ω = " & Round(Rollio, 2) & "rad/s")
                writer.WriteLine("       > Rollio ω = " & Round(Rollio, 2) & "rad/s")
                ' With the same inputs this gives 10000/360 = 27.8.
                Dim Sollevamento As Double = VariazioneSopraelevazione * vp / (3.6 * Lunghezza)
                Nodo.Nodes.Add("Velocità sollevamento = " & Round(Sollevamento, 2) & "mm/s")
                writer.WriteLine("       > Velocità sollevamento = " & Round(Sollevamento, 2) & "mm/s")
                ' Cant change per metre of length. With the same inputs this is 100/100 = 1 mm/m,
                ' and it is compared below both with the fixed limit and with the speed-band
                ' limit.
                Dim PendenzaRaccordo As Double = VariazioneSopraelevazione / Lunghezza
                Nodo.Nodes.Add("Pendenza del raccordo dD/dL = " & Round(PendenzaRaccordo, 2) & "mm/m")
                writer.WriteLine("       > Pendenza del raccordo dD/dL = " & Round(PendenzaRaccordo, 2) & "mm/m")
                ' Same formula as Sollevamento, so both lines always report the same value.
                Dim Ddt As Double = VariazioneSopraelevazione * vp / (3.6 * Lunghezza)
                Nodo.Nodes.Add("Rapporto di variazione di sopraelevazione dD/dt = " & Round(Ddt, 2) & "mm/s")
                writer.WriteLine("       > Rapporto di variazione di sopraelevazione dD/dt = " & Round(Ddt, 2) & "mm/s")
                ' With ΔI = 18, v = 100 and L = 100, this gives 1800/360 = 5.
                Dim dIdt As Double = VariazioneInsufficienzasopraelevazione * vp / (3.6 * Lunghezza)
                Nodo.Nodes.Add("Rapporto di variazione dell'insufficienza di sopraelevazione dI/dt = " & Round(dIdt, 2) & "mm/s")
                writer.WriteLine("       > Rapporto di variazione dell'insufficienza di sopraelevazione dI/dt = " & Round(dIdt, 2) & "mm/s")
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Verifica Normativa")
                ' The parent node gets the OK icon here. Nothing later in this method changes it,
                ' even when a check below fails.
                IconaNodo(Nodo, "OK")
                writer.WriteLine("Verifica Normativa")
                ' Per-rank limits come from the VERIFICARANGHI section, keyed by the rank name.
                ' The slope limits come from VERIFICAFERROVIARIA.
                Dim Rapporto_variazione_sopraelevazione_ranghi As Double = leggeXML(nePath, "VERIFICARANGHI", "Rapporto_variazione_sopraelevazione_ranghi", Rango)
                Dim Pendenza_max_raccordo_sopraelevazione As Double = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione", "")
                Dim Pendenza_max_raccordo_sopraelevazione2 As Double = 0
                ' Speed bands: 75 or below uses "v75", above 75 up to 100 uses "v100", and
                ' anything higher uses "v500". For example, 100 falls in "v100" and 100.5 falls in
                ' "v500".
                Select Case vp
                    Case Is <= 75
                        Pendenza_max_raccordo_sopraelevazione2 = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v75")
                    Case Is <= 100
                        Pendenza_max_raccordo_sopraelevazione2 = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v100")
                    Case Else
                        Pendenza_max_raccordo_sopraelevazione2 = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v500")
                End Select
                Dim Rapporto_variazione_insufficienza_sopraelevazione_ranghi As Double = leggeXML(nePath, "VERIFICARANGHI", "Rapporto_variazione_insufficienza_sopraelevazione_ranghi", Rango)
                'Prima Verifica
                Nodo = Nodo.Nodes.Add("Rapporto di variazione della sopraelevazione (lunghezza)")
                ' Every check node carries the "pos+1.subentity" id in Tag.
                Nodo.Tag = pos + 1 & "." & subentity
                ' ^ is applied first, so this is (v·ΔD/3.6)/ratio. With v = 100, ΔD = 100 and a
                ' ratio of 50, the minimum length is 2777.8/50 ≈ 55.6 m. A zero ratio gives
                ' Infinity, or NaN when ΔD is also 0, and either makes the comparison below false.
                Dim LunSopr1 As Double = vp * VariazioneSopraelevazione / 3.6 * Rapporto_variazione_sopraelevazione_ranghi ^ -1
                ' The length checks are lower bounds, so a length exactly equal to the minimum
                ' passes.
                If Lunghezza >= LunSopr1 Then
                    writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione della sopraelevazione OK (lunghezza maggiore di " & Round(LunSopr1, 3) & "m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione della sopraelevazione NON verificato (lunghezza minore di " & Round(LunSopr1, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    ' On failure the check node and a child node repeating the message both get
                    ' STOP. Nodo then returns to the check node, and the next line moves it up to
                    ' "Verifica Normativa".
                    Nodo = Nodo.Nodes.Add("Lunghezza in funzione del rapporto di variazione della sopraelevazione NON verificato (lunghezza minore di " & Round(LunSopr1, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Pendenza del raccordo - valore limite (lunghezza)")
                Nodo.Tag = pos + 1 & "." & subentity
                ' The minimum length is the cant change divided by the maximum slope. For example,
                ' 100/2.25 ≈ 44.4 m.
                Dim LunSopr2 As Double = VariazioneSopraelevazione * Pendenza_max_raccordo_sopraelevazione ^ -1
                If Lunghezza >= LunSopr2 Then
                    writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore limite) OK (lunghezza maggiore di " & Round(LunSopr2, 3) & "m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore limite) NON verificato (lunghezza minore di " & Round(LunSopr2, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Lunghezza in funzione della pendenza del raccordo (valore limite) NON verificato (lunghezza minore di " & Round(LunSopr2, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Pendenza del raccordo - valore raccomandato (lunghezza)")
                Nodo.Tag = pos + 1 & "." & subentity
                ' Same form as the previous check, but it uses the speed-band slope chosen above.
                Dim LunSopr3 As Double = VariazioneSopraelevazione * Pendenza_max_raccordo_sopraelevazione2 ^ -1
                If Lunghezza >= LunSopr3 Then
                    writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore raccomandato) OK (lunghezza maggiore di " & Round(LunSopr3, 3) & "m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore raccomandato) NON verificato (lunghezza minore di " & Round(LunSopr3, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Lunghezza in funzione della pendenza del raccordo (valore raccomandato) NON verificato (lunghezza minore di " & Round(LunSopr3, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Rapporto di variazione dell'insufficienza di sopraelevazione (lunghezza)")
                Nodo.Tag = pos + 1 & "." & subentity
                ' Same form as the first check, with ΔI in place of ΔD. With v = 100 and ΔI = 18,
                ' this gives 500 divided by the rank's ratio.
                Dim LunSopr4 As Double = vp * VariazioneInsufficienzasopraelevazione / 3.6 * Rapporto_variazione_insufficienza_sopraelevazione_ranghi ^ -1
                If Lunghezza >= LunSopr4 Then
                    writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione OK (lunghezza maggiore di " & Round(LunSopr4, 3) & "m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione NON verificato (lunghezza minore di " & Round(LunSopr4, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione NON verificato (lunghezza minore di " & Round(LunSopr4, 3) & "m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Rollio")
                Nodo.Tag = pos + 1 & "." & subentity
                Dim Rollio_ranghi As Double = leggeXML(nePath, "VERIFICARANGHI", "Rollio_ranghi", Rango)
                ' The roll rate and later checks are upper bounds. They pass when the computed
                ' value is less than or equal to the limit.
                If Rollio <= Rollio_ranghi Then
                    writer.WriteLine("       > Rollio OK (minore di " & Round(Rollio_ranghi, 3) & "rad/s)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Rollio NON verificato (maggiore di " & Round(Rollio_ranghi, 3) & "rad/s)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Rollio NON verificato (maggiore di " & Round(Rollio_ranghi, 3) & "rad/s)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore limite")
                Nodo.Tag = pos + 1 & "." & subentity
                ' This slope limit is a fixed 2.25 mm/m and is not read from the XML file.
                Dim PendenzaLimite As Double = 2.25
                If PendenzaRaccordo <= PendenzaLimite Then
                    writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore limite OK (minore di " & Round(PendenzaLimite, 3) & "mm/m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore limite NON verificato (maggiore di " & Round(PendenzaLimite, 3) & "mm/m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore limite NON verificato (maggiore di " & Round(PendenzaLimite, 3) & "mm/m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore raccomandato")
                Nodo.Tag = pos + 1 & "." & subentity
                ' This reads the same key and band as Pendenza_max_raccordo_sopraelevazione2, so
                ' pendRac equals that value.
                Dim pendRac As Double = 0
                Select Case vp
                    Case Is <= 75
                        pendRac = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v75")
                    Case Is <= 100
                        pendRac = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v100")
                    Case Else
                        pendRac = leggeXML(nePath, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v500")
                End Select
                ' For a positive length and limit, this holds exactly when Lunghezza >= LunSopr3,
                ' so it repeats the recommended-slope check in slope form.
                If PendenzaRaccordo <= pendRac Then
                    writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore raccomandato OK (minore di " & Round(pendRac, 3) & "mm/m)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore raccomandato NON verificato (maggiore di " & Round(pendRac, 3) & "mm/m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore raccomandato NON verificato (maggiore di " & Round(pendRac, 3) & "mm/m)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                Nodo = Nodo.Parent
                Nodo = Nodo.Nodes.Add("Contraccolpo")
                Nodo.Tag = pos + 1 & "." & subentity
                ' The jerk limit is read per rank, and the jerk is compared with Contraccolpo
                ' computed from ΔI above.
                Dim Contraccolpo_ranghi As Double = leggeXML(nePath, "VERIFICARANGHI", "Contraccolpo_ranghi", Rango)
                If Contraccolpo <= Contraccolpo_ranghi Then
                    writer.WriteLine("       > Contraccolpo Ψ OK (minore di " & Round(Contraccolpo_ranghi, 3) & "m/s2)")
                    IconaNodo(Nodo, "OK")
                Else
                    writer.WriteLine("       > Contraccolpo Ψ NON verificato (maggiore di " & Round(Contraccolpo_ranghi, 3) & "m/s2)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Nodes.Add("Contraccolpo Ψ NON verificato (maggiore di " & Round(Contraccolpo_ranghi, 3) & "m/s2)")
                    IconaNodoErrore(Nodo, "STOP")
                    Nodo = Nodo.Parent
                End If
                ' Three steps up lead from the jerk check to "Verifica Normativa", then to the
                ' rank node, then back to the sub-entity node for the next rank.
                Nodo = Nodo.Parent
                Nodo = Nodo.Parent
                Nodo = Nodo.Parent
                i += 1
            Next
        Catch ex As Exception
            ' Lines already written and nodes already added stay in place. Any ranks not yet
            ' checked are skipped. The error node is added directly to nodi beside the sub-entity
            ' node, not under it.
            writer.WriteLine("       > Verifica interrotta: " & ex.Message)
            IconaNodoErrore(nodi.Add(Convert.ToString(pos + 1) & "." & subentity & " - Verifica interrotta: " & ex.Message), "STOP")
        End Try

    End Sub

End Class
