' Checks one variable-radius alignment element, read from the spiral `oC` of the alignment in
' `m_Alignment`, against railway cant limits for the norm named in the object's "NE" XDATA. It
' reads the applied cant at the critical stations at the element's start and end, then uses those
' values, the radii and the speed Vmax to derive the cant change ΔD and the cant deficiency change
' ΔI. The kinematic quantities are built from ΔD and ΔI. Each value goes both to the report writer
' and to a new node under the given tree collection, keyed by the entry ID pos+1.subentity. Seven
' norm checks follow, each adding an OK or STOP child under "Verifica Normativa", with an extra
' child spelling out any failure.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports Autodesk.AutoCAD.PlottingServices
Imports Microsoft.VisualBasic.FileIO
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Settings
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlTypes

Partial Public Class mirafen
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication


    ''' <summary>
    ''' posIF only chooses which radius is reported: "i" reports RadiusOut and any other value
    ''' reports RadiusIn, while ΔD, ΔI and every check are computed the same way in both cases. Vmin
    ''' is only printed and never enters a formula or a check.
    ''' </summary>
    Private Sub verificaClotoide(pos As Integer, subentity As Integer, posIF As String, oC As Autodesk.Civil.DatabaseServices.AlignmentSubEntitySpiral, ByVal nodi As System.Windows.Forms.TreeNodeCollection, writer As IO.StreamWriter, Vmax As Double, Vmin As Double)

        ' Any exception ends the method, and its message is written to the report and the tree.
        ' Report lines and tree nodes already written stay, so an entry can appear cut short.
        Try

            ' A zero length makes the kinematic quotients below Infinity or NaN rather than
            ' throwing, and such values then fail their <= limit checks.
            Dim lunghezzaentita As Double = oC.EndStation - oC.StartStation
            Dim raggioinentita As Double = oC.RadiusIn
            Dim raggiooutentita As Double = oC.RadiusOut
            ' This norm name is the first key of every leggeXML lookup below, so all limits come
            ' from the same norm.
            Dim NormativaUtilizzata As String = ReadObjectXDATA("NE")

            ' These stay 0 when either critical station is missing. With nonzero XML limits, all
            ' minimum lengths then come out as 0, so the length checks pass.
            Dim VariazioneSopraelevazioneMillimetri As Double = 0
            Dim VariazioneInsufficienzaSopraelevazione As Double = 0
            Dim raggio As Double = 0

            ' Critical stations are looked up at the element's start and end stations with a 0.1
            ' tolerance. A Nothing result for either one skips the cant calculation.
            Dim SistemaCrit As Autodesk.Civil.DatabaseServices.CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.StartStation, 0.1)
            Dim SistemaCrit2 As Autodesk.Civil.DatabaseServices.CANTCriticalStation = m_Alignment.CANTCriticalStaitons.GetCriticalStationAt(oC.EndStation, 0.1)
            ' Both branches compute ΔD and ΔI identically and differ only in the radius chosen for
            ' the report.
            If posIF = "i" Then
                If SistemaCrit IsNot Nothing And SistemaCrit2 IsNot Nothing Then
                    ' Applied cant is multiplied by 1000 so the report shows millimetres. For
                    ' example, cant 0.1 at the start and 0 at the end gives ΔD = 100 mm.
                    VariazioneSopraelevazioneMillimetri = Math.Abs(SistemaCrit.AppliedCANT - SistemaCrit2.AppliedCANT) * 1000
                    raggio = oC.RadiusOut
                    Dim sop As Double = SistemaCrit.AppliedCANT
                    Dim r As Double = oC.RadiusIn
                    Dim curvatura As Double = 0
                    ' An infinite radius end (straight track) leaves its deficiency at 0 instead
                    ' of subtracting cant. With Vmax 100, r 1000 and cant 0.1, the deficiency is
                    ' 11.8·10000/1000 − 100 = 18.
                    If Not (Double.IsInfinity(r)) Then
                        Dim insufficienzaSopraelevaz As Double = sop * 1000
                        curvatura = 11.8 * ((Vmax ^ 2) / r) - insufficienzaSopraelevaz
                    End If

                    Dim r2 As Double = oC.RadiusOut
                    Dim curvatura2 As Double = 0
                    If Not (Double.IsInfinity(r2)) Then
                        Dim insufficienzaSopraelevaz2 As Double = SistemaCrit2.AppliedCANT * 1000
                        curvatura2 = 11.8 * ((Vmax ^ 2) / r2) - insufficienzaSopraelevaz2
                    End If
                    ' The deficiency change is taken unsigned. With 18 at one end and an infinite
                    ' radius at the other, ΔI = 18.
                    VariazioneInsufficienzaSopraelevazione = Math.Abs(curvatura - curvatura2)
                End If
            Else
                If SistemaCrit IsNot Nothing And SistemaCrit2 IsNot Nothing Then
                    VariazioneSopraelevazioneMillimetri = Math.Abs(SistemaCrit.AppliedCANT - SistemaCrit2.AppliedCANT) * 1000
                    raggio = oC.RadiusIn
                    Dim sop As Double = SistemaCrit.AppliedCANT
                    Dim r As Double = oC.RadiusIn
                    Dim curvatura As Double = 0
                    If Not (Double.IsInfinity(r)) Then
                        Dim insufficienzaSopraelevaz As Double = SistemaCrit.AppliedCANT * 1000
                        curvatura = 11.8 * ((Vmax ^ 2) / r) - insufficienzaSopraelevaz
                    End If

                    Dim r2 As Double = oC.RadiusOut
                    Dim curvatura2 As Double = 0
                    If Not (Double.IsInfinity(r2)) Then
                        Dim insufficienzaSopraelevaz2 As Double = SistemaCrit2.AppliedCANT * 1000
                        curvatura2 = 11.8 * ((Vmax ^ 2) / r2) - insufficienzaSopraelevaz2
                    End If
                    VariazioneInsufficienzaSopraelevazione = Math.Abs(curvatura - curvatura2)
                End If
            End If

            writer.WriteLine()
            ' The entry ID joins pos+1 and subentity, so pos 0 and subentity 2 print as "1.2". The
            ' same string is the tree key and each check node's Tag.
            writer.WriteLine("ID=" & pos + 1 & "." & subentity & " Curva a raggio variabile, da progressiva " & ScriviProgressiva(oC.StartStation) & " a " & ScriviProgressiva(oC.EndStation) & " [Lunghezza=" & Math.Round(lunghezzaentita, 3) & "m, Raggio=" & Math.Round(raggio, 3) & "m, Variazione sopraelevazione=" & Math.Round(VariazioneSopraelevazioneMillimetri, 0) & "mm]")
            writer.WriteLine("       > VMax = " & Math.Round(Vmax, 2) & "Km/h")
            writer.WriteLine("       > VMin = " & Math.Round(Vmin, 2) & "Km/h")

            ' st walks down with Nodes.Add and back up with Parent. Each section must return to
            ' this entry node before the next section is added, or later sections nest under the
            ' wrong parent.
            Dim st As System.Windows.Forms.TreeNode = nodi.Add(Convert.ToString(pos + 1) & "." & subentity, Convert.ToString(pos + 1) & "." & subentity & " - Curva a raggio variabile")
            ' The stations and speeds go to the tree here. The report already carries them in the
            ' header lines above.
            st = st.Nodes.Add("Progressive")
            st.Nodes.Add("Iniziale = " & ScriviProgressiva(oC.StartStation))
            st.Nodes.Add("Finale = " & ScriviProgressiva(oC.EndStation))
            st.Nodes.Add("VMax = " & Math.Round(Vmax, 2) & "Km/h")
            st.Nodes.Add("VMin = " & Math.Round(Vmin, 2) & "Km/h")

            st = st.Parent
            st = st.Nodes.Add("Parametri Geometrici")
            st.Nodes.Add("Lunghezza = " & Math.Round(lunghezzaentita, 3) & "m")
            st.Nodes.Add("Raggio = " & Math.Round(raggio, 3) & "m")
            ' The start and end points are passed together with the current section node and the
            ' writer.
            ScriviPuntoInizialeFinale(oC.StartPoint, oC.EndPoint, st, writer)

            st = st.Parent
            st = st.Nodes.Add("Parametri Cinematici")
            ' Every kinematic value below is added to the tree and also written under this report
            ' heading.
            writer.WriteLine("Parametri Cinematici")
            st.Nodes.Add("Variazione sopraelevazione ΔD = " & Math.Round(VariazioneSopraelevazioneMillimetri, 0) & "mm")
            writer.WriteLine("       > Variazione sopraelevazione ΔD = " & Math.Round(VariazioneSopraelevazioneMillimetri, 0) & "mm")
            st.Nodes.Add("Variazione dell'insufficienza di sopraelevazione ΔI = " & Math.Round(VariazioneInsufficienzaSopraelevazione, 0) & "mm")
            writer.WriteLine("       > Variazione dell'insufficienza di sopraelevazione ΔI = " & Math.Round(VariazioneInsufficienzaSopraelevazione, 0) & "mm")
            ' Vmax/3.6 turns km/h into m/s. With ΔI 18, Vmax 100 and length 100, this gives 18/153
            ' · 100/360 ≈ 0.03.
            Dim contraccolpo As Double = VariazioneInsufficienzaSopraelevazione / 153 * Vmax / (3.6 * lunghezzaentita)
            st.Nodes.Add("Contraccolpo Ψ = " & Math.Round(contraccolpo, 2) & "m/s2")
            writer.WriteLine("       > Contraccolpo Ψ = " & Math.Round(contraccolpo, 2) & "m/s2")
            ' With ΔD 100, Vmax 100 and length 100, rollio = 10000/540000 ≈ 0.019.
            Dim rollio As Double = (VariazioneSopraelevazioneMillimetri * Vmax) / (5400 * lunghezzaentita)
            st.Nodes.Add("Rollio ω = " & Math.Round(rollio, 2) & "rad/s")
            writer.WriteLine("       > Rollio ω = " & Math.Round(rollio, 2) & "rad/s")
            ' With the same inputs this gives 12000/360 ≈ 33.3, as dD/dt below.
            Dim velocitasollevamento As Double = (VariazioneSopraelevazioneMillimetri * Vmax) / (3.6 * lunghezzaentita)
            st.Nodes.Add("Velocità sollevamento = " & Math.Round(velocitasollevamento, 2) & "mm/s")
            writer.WriteLine("       > Velocità sollevamento = " & Math.Round(velocitasollevamento, 2) & "mm/s")
            ' Millimetres of cant change per metre of length: with ΔD 100 over 100 m, this is 1
            ' mm/m.
            Dim pendenzaraccordo As Double = VariazioneSopraelevazioneMillimetri / lunghezzaentita
            st.Nodes.Add("Pendenza del raccordo dD/dL = " & Math.Round(pendenzaraccordo, 2) & "mm/m")
            writer.WriteLine("       > Pendenza del raccordo dD/dL = " & Math.Round(pendenzaraccordo, 2) & "mm/m")
            ' This is the same expression as velocitasollevamento, so both lines always print the
            ' same number.
            Dim raprapsopra As Double = (VariazioneSopraelevazioneMillimetri * Vmax / (3.6 * lunghezzaentita))
            st.Nodes.Add("Rapporto di variazione di sopraelevazione dD/dt = " & Math.Round(raprapsopra, 2) & "mm/s")
            writer.WriteLine("       > Rapporto di variazione di sopraelevazione dD/dt = " & Math.Round(raprapsopra, 2) & "mm/s")
            ' With ΔI 18, Vmax 100 and length 100, this gives 1800/360 = 5 mm/s.
            Dim raprapinsop As Double = (VariazioneInsufficienzaSopraelevazione * Vmax / (3.6 * lunghezzaentita))
            st.Nodes.Add("Rapporto di variazione dell'insufficienza di sopraelevazione dI/dt = " & Math.Round(raprapinsop, 2) & "mm/s")
            writer.WriteLine("       > Rapporto di variazione dell'insufficienza di sopraelevazione dI/dt = " & Math.Round(raprapinsop, 2) & "mm/s")

            st = st.Parent
            st = st.Nodes.Add("Verifica Normativa")
            ' The section node is marked OK first, and no line in this method sets its icon again
            ' after any check below fails.
            IconaNodo(st, "OK")
            writer.WriteLine("Verifica Normativa")


            Dim RapportoVariazioneSopraelevazione As Double = 0

            ' The bracket boundary is inclusive, so Vmax exactly 200 reads the "v200" value and
            ' anything higher reads "v500".
            If Vmax <= 200 Then
                RapportoVariazioneSopraelevazione = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rapporto_variazione_sopraelevazione", "v200")
            Else
                RapportoVariazioneSopraelevazione = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rapporto_variazione_sopraelevazione", "v500")
            End If

            Dim PendenzaMaxRaccordoSopraelevazione As Double = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione", "")

            Dim PendenzaMaxRaccordoSopraelevazione2 As Double = 0
            ' Select Case takes the first matching case: Vmax 75 reads "v75", Vmax 90 reads "v100"
            ' and Vmax 150 reads "v500".
            Select Case Vmax
                Case Is <= 75
                    PendenzaMaxRaccordoSopraelevazione2 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v75")
                Case Is <= 100
                    PendenzaMaxRaccordoSopraelevazione2 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v100")
                Case Else
                    PendenzaMaxRaccordoSopraelevazione2 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v500")
            End Select

            Dim RapVariazDiInsuffSopraelev As Double = 0

            If Vmax <= 200 Then
                RapVariazDiInsuffSopraelev = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rapporto_variazione_insufficienza_sopraelevazione", "v200")
            Else
                RapVariazDiInsuffSopraelev = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rapporto_variazione_insufficienza_sopraelevazione", "v500")
            End If



            ' Every check repeats one pattern: add a node tagged with the entry ID, compare, and
            ' on failure mark the node STOP and add a marked detail child. Two Parent steps then
            ' return to "Verifica Normativa".
            st = st.Nodes.Add("Rapporto di variazione della sopraelevazione (lunghezza)")
            st.Tag = pos + 1 & "." & subentity
            ' The ^ operator binds first, so this is Vmax·ΔD/(3.6·limit). With Vmax 100, ΔD 100
            ' and limit 50, the minimum is 2777.8/50 ≈ 55.556 m. A length equal to the minimum
            ' passes.
            Dim LunghezzaVerifica1 As Double = Vmax * VariazioneSopraelevazioneMillimetri / 3.6 * RapportoVariazioneSopraelevazione ^ -1
            If lunghezzaentita >= LunghezzaVerifica1 Then
                writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione della sopraelevazione OK (lunghezza maggiore di " & Math.Round(LunghezzaVerifica1, 3) & "m)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione della sopraelevazione NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica1, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Lunghezza in funzione del rapporto di variazione della sopraelevazione NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica1, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent

            st = st.Nodes.Add("Pendenza del raccordo - valore limite (lunghezza)")
            st.Tag = pos + 1 & "." & subentity
            ' The minimum length is ΔD divided by the limit slope: ΔD 100 with limit 2 needs at
            ' least 50 m.
            Dim LunghezzaVerifica2 As Double = VariazioneSopraelevazioneMillimetri * PendenzaMaxRaccordoSopraelevazione ^ -1
            If lunghezzaentita >= LunghezzaVerifica2 Then
                writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore limite) OK (lunghezza maggiore di " & Math.Round(LunghezzaVerifica2, 3) & "m)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore limite) NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica2, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Lunghezza in funzione della pendenza del raccordo (valore limite) NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica2, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent


            st = st.Nodes.Add("Pendenza del raccordo - valore raccomandato (lunghezza)")
            st.Tag = pos + 1 & "." & subentity
            ' Same rule as the limit check above, but using the recommended slope picked by the
            ' speed bracket.
            Dim LunghezzaVerifica3 As Double = VariazioneSopraelevazioneMillimetri * PendenzaMaxRaccordoSopraelevazione2 ^ -1
            If lunghezzaentita >= LunghezzaVerifica3 Then
                writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore raccomandato) OK (lunghezza maggiore di " & Math.Round(LunghezzaVerifica3, 3) & "m)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Lunghezza in funzione della pendenza del raccordo (valore raccomandato) NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica3, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Lunghezza in funzione della pendenza del raccordo (valore raccomandato) NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica3, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent


            st = st.Nodes.Add("Rapporto di variazione dell'insufficienza di sopraelevazione (lunghezza)")
            st.Tag = pos + 1 & "." & subentity
            ' The deficiency counterpart of the first check: ΔI 18 at Vmax 100 with limit 5 needs
            ' 1800/3.6/5 = 100 m.
            Dim LunghezzaVerifica4 As Double = Vmax * VariazioneInsufficienzaSopraelevazione / 3.6 * RapVariazDiInsuffSopraelev ^ -1
            If lunghezzaentita >= LunghezzaVerifica4 Then
                writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione OK (lunghezza maggiore di " & Math.Round(LunghezzaVerifica4, 3) & "m)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica4, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Lunghezza in funzione del rapporto di variazione dell'insufficienza di sopraelevazione NON verificato (lunghezza minore di " & Math.Round(LunghezzaVerifica4, 3) & "m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent

            st = st.Nodes.Add("Rollio")
            st.Tag = pos + 1 & "." & subentity
            Dim RollioNorma As Double = 0
            If Vmax <= 200 Then
                RollioNorma = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rollio", "v200")
            Else
                RollioNorma = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Rollio", "v500")
            End If

            ' Rollio is compared directly with the norm value, and a value equal to the limit
            ' passes.
            If rollio <= RollioNorma Then
                writer.WriteLine("       > Rollio OK (minore di " & Math.Round(RollioNorma, 3) & "rad/s)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Rollio NON verificato (maggiore di " & Math.Round(RollioNorma, 3) & "rad/s)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Rollio NON verificato (maggiore di " & Math.Round(RollioNorma, 3) & "rad/s)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent

            st = st.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore limite")
            st.Tag = pos + 1 & "." & subentity
            ' This limit is the XML value of the selected norm, the same one used at 144.
            Dim RollioNorma2 As Double = PendenzaMaxRaccordoSopraelevazione
            ' For a positive length and limit, ΔD/L ≤ P holds exactly when L ≥ ΔD/P, so this check
            ' gives the same outcome as the limit-slope length check.
            If pendenzaraccordo <= RollioNorma2 Then
                writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore limite OK (minore di " & Math.Round(RollioNorma2, 3) & "mm/m)")
                IconaNodo(st, "OK")

            Else
                writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore limite NON verificato (maggiore di " & Math.Round(RollioNorma2, 3) & "mm/m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore limite NON verificato (maggiore di " & Math.Round(RollioNorma2, 3) & "mm/m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent


            st = st.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore raccomandato")
            st.Tag = pos + 1 & "." & subentity
            Dim RollioNorma3 As Double = 0
            ' This reads the same key with the same speed brackets as
            ' PendenzaMaxRaccordoSopraelevazione2, so it mirrors the recommended-slope length
            ' check.
            Select Case Vmax
                Case Is <= 75
                    RollioNorma3 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v75")
                Case Is <= 100
                    RollioNorma3 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v100")
                Case Else
                    RollioNorma3 = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Pendenza_max_raccordo_sopraelevazione2", "v500")
            End Select

            If pendenzaraccordo <= RollioNorma3 Then
                writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore raccomandato OK (minore di " & Math.Round(RollioNorma3, 3) & "mm/m)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Pendenza del raccordo di sopraelevazione - valore raccomandato NON verificato (maggiore di " & Math.Round(RollioNorma3, 3) & "mm/m)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Pendenza del raccordo di sopraelevazione - valore raccomandato NON verificato (maggiore di " & Math.Round(RollioNorma3, 3) & "mm/m)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent

            st = st.Nodes.Add("Contraccolpo")
            st.Tag = pos + 1 & "." & subentity
            Dim ContraccoNorma As Double = 0
            If Vmax <= 200 Then
                ContraccoNorma = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Contraccolpo", "v200")

            Else
                ContraccoNorma = leggeXML(NormativaUtilizzata, "VERIFICAFERROVIARIA", "Contraccolpo", "v500")
            End If

            ' Contraccolpo is compared with the norm value for its speed bracket, and equality
            ' passes.
            If contraccolpo <= ContraccoNorma Then
                writer.WriteLine("       > Contraccolpo Ψ OK (minore di " & Math.Round(ContraccoNorma, 3) & "m/s2)")
                IconaNodo(st, "OK")
            Else
                writer.WriteLine("       > Contraccolpo Ψ NON verificato (maggiore di " & Math.Round(ContraccoNorma, 3) & "m/s2)")
                IconaNodoErrore(st, "STOP")
                st = st.Nodes.Add("Contraccolpo Ψ NON verificato (maggiore di " & Math.Round(ContraccoNorma, 3) & "m/s2)")
                IconaNodoErrore(st, "STOP")
                st = st.Parent
            End If
            st = st.Parent

        Catch ex As Exception
            ' The exception message is appended to the report after whatever lines were already
            ' written.
            writer.WriteLine("       > Verifica interrotta: " & ex.Message)
            ' This node is added by text only, without a key, next to any partial entry node
            ' already created for the same ID.
            IconaNodoErrore(nodi.Add(Convert.ToString(pos + 1) & "." & subentity & " - Verifica interrotta: " & ex.Message), "STOP")
        End Try


    End Sub

End Class
