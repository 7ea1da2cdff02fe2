Imports System.Diagnostics
Imports System.IO
Imports NUnit.Framework

' Each test runs the host program in a new process, as Civil 3D would run the plug-in: Host.exe
' opens a drawing, loads VerificaNormativa.dll and reads commands, and the answers to its prompts
' and dialogs, from its input. The report goes to the process's temporary folder.
Public Class VerificaNormativaTests
    ''' <summary>
    ''' Folder the test assembly runs from; Host.exe, VerificaNormativa.dll and drawings/strada.json
    ''' are all looked up here.
    ''' </summary>
    Private ReadOnly Dir As String = TestContext.CurrentContext.TestDirectory
    Private tmp As String

    ''' <summary>
    ''' Runs before each test, so every test gets its own folder under a GUID name and no test can
    ''' read a report or drawing left by another.
    ''' </summary>
    <SetUp>
    Public Sub MakeTemp()
        ' The trailing "/" lets the rest of the class append file names with & alone; the same
        ' folder is passed to the host as TMPDIR.
        tmp = Path.Combine(Path.GetTempPath(), "vn-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(tmp)
    End Sub

    <TearDown>
    Public Sub Clean()
        ' Deletes recursively, removing the report, the edited drawing and any saved copy.
        Directory.Delete(tmp, True)
    End Sub

    ''' <summary>
    ''' Read again on each access, so it shows the report of the latest run; it throws if no run has
    ''' written it.
    ''' </summary>
    Private ReadOnly Property Report As String
        Get
            Return File.ReadAllText(tmp & "Verifica_Normativa.txt")
        End Get
    End Property

    ''' <summary>The example drawing, its text changed from one string to another.</summary>
    Private Function Drawing(Optional from As String = Nothing, Optional into As String = Nothing) As String
        ' Each call starts again from the unchanged example, so edits never pile up between calls.
        ' String.Replace changes every occurrence, and leaves the text as it is when from is not
        ' found.
        Dim text As String = File.ReadAllText(Path.Combine(Dir, "drawings", "strada.json"))
        If from IsNot Nothing Then text = text.Replace(from, into)
        File.WriteAllText(tmp & "drawing.json", text)
        Return tmp & "drawing.json"
    End Function

    ''' <summary>
    ''' Each script string is one input line. After the last line, stdin is closed so the host sees
    ''' end of input. The whole of stdout is read before WaitForExit, so a full pipe cannot block
    ''' the child.
    ''' </summary>
    Private Function Run(drawingFile As String, ParamArray script As String()) As String
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" ""{2}""", Path.Combine(Dir, "Host.exe"), drawingFile, Path.Combine(Dir, "VerificaNormativa.dll"))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Under mono, Path.GetTempPath in the child follows TMPDIR, which sends
        ' Verifica_Normativa.txt into tmp.
        start.EnvironmentVariables("TMPDIR") = tmp
        ' The stub folder is placed first in PATH, so opening the report reaches the stub, which
        ' prints "[Notepad] " and the path. The ":" separator follows the Unix convention.
        start.EnvironmentVariables("PATH") = Path.GetFullPath(Path.Combine(Dir, "../../../../stubs/Notepad")) & ":" & start.EnvironmentVariables("PATH")
        Using host As Process = Process.Start(start)
            host.StandardInput.Write(String.Join(vbLf, script) & vbLf)
            host.StandardInput.Close()
            Dim output As String = host.StandardOutput.ReadToEnd()
            host.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>
    ''' Answers for a single run: start the command, choose road type C in the dialog, type speed 80
    ''' and confirm.
    ''' </summary>
    Private Shared ReadOnly TipoC As String() = {"VerificaNormativa", "ComboTipoStrada=Cat. C (Extraurbana Secondaria)", "TB_speed=80", "OK"}

    ''' <summary>
    ''' The second run answers only OK. PALETTE tree prints the tree, and SAVE writes the drawing,
    ''' whose T= and V= entries show the XData that was stored.
    ''' </summary>
    <Test>
    Public Sub CommandChecksEveryEntityWritesReportXDataAndTree()
        ' The second run takes road type and speed from the XData the first one wrote.
        Dim output As String = Run(Drawing(), TipoC.Concat({"VerificaNormativa", "OK", "PALETTE tree", "SAVE " & tmp & "saved.json"}).ToArray())

        StringAssert.Contains("Selezionato il tipo di strada 'Cat. C (Extraurbana Secondaria)'", Report)
        ' Dotted IDs such as 2.1 to 2.3 are the sub-entities of one group entity.
        For Each entita In {"ID=1 Rettifilo", "ID=2.1 Curva a raggio variabile", "ID=2.2 Curva circolare", "ID=2.3 Curva a raggio variabile", "ID=7 Rettifilo, da progressiva 1+000.05", "ID=8 Curva circolare, da progressiva 1+060.05 a 1+160.05"}
            StringAssert.Contains(entita, Report)
        Next
        StringAssert.Contains("8 - Curva circolare [WARNING]", output)
        StringAssert.Contains("""T=Cat. C (Extraurbana Secondaria)""", File.ReadAllText(tmp & "saved.json"))
        StringAssert.Contains("""V=80""", File.ReadAllText(tmp & "saved.json"))
    End Sub

    <Test>
    Public Sub SeveralAlignmentsAreChosenInTheDialog()
        ' Replacing the opening of the objects array puts Rampa in front of the example alignment.
        ' The drawing then holds two alignments, which makes the selection dialog appear.
        Dim rampa As String = """objects"": [ { ""type"": ""Alignment"", ""name"": ""Rampa"", ""criteriaFileName"": ""Data/IT_DM-Strade_05.11.2001.xml"", ""entities"": [ { ""type"": ""Line"", ""length"": 50 } ] },"
        ' The command is already issued before the alignment dialog, so TipoC.Skip(1) answers only
        ' the road-type dialog.
        Dim output As String = Run(Drawing("""objects"": [", rampa), {"VerificaNormativa", "ComboTracciato=Rampa", "OK"}.Concat(TipoC.Skip(1)).ToArray())

        StringAssert.Contains("(FormSelezioneTracciato)", output)
        StringAssert.Contains("Nome del tracciato: Rampa", Report)
        StringAssert.DoesNotContain("ID=2", Report)
    End Sub

    <Test>
    Public Sub PaletteZoomsToSegmentAndOpensReport()
        ' Double-clicking entity 8 zooms the view to it. VIEW prints the view size, and the button
        ' opens the report through the stub.
        Dim output As String = Run(Drawing(), TipoC.Concat({"PALETTE dblclick 8", "VIEW", "PALETTE click ButtonOpenReport"}).ToArray())

        ' Entity 8 runs from (1988.869,2155.327) to (2087.333,2165.233).
        StringAssert.Contains("width 98.465, height 9.906", output)
        StringAssert.Contains("[Notepad] " & tmp & "Verifica_Normativa.txt", output)
        StringAssert.Contains("Nome del tracciato: Strada Esempio", output)
    End Sub

    <Test>
    Public Sub ReportAppliesTheRulesOfTheStandard()
        Run(Drawing(), TipoC)

        ' Several numbers follow from the speeds: 75 km/h ÷ 3.6 × 2.5 s = 52.083 m, 22 × 100 =
        ' 2200 m, and 45/200 = 0.225.
        For Each regola In {
            "Lunghezza MIN del rettifilo non raggiunta (115m MIN a 90Km/h)",
            "Lunghezza MAX del rettifilo OK (minore di 22*V=2200m con V=100Km/h)",
            "minore di 400m per rettilineo di lunghezza maggiore di 300m  (R=250, L=300)",
            "maggiore della lunghezza del rettifilo (R=250 > L=150.05)",
            "Sviluppo della curva OK (maggiore di 52.083m - spazio percorso in 2.5s a 75Km/h)",
            "Raggio MIN della curva OK (R=200m maggiore di R_min=118m",
            "Necessario allargamento in curva: raggio R = 200 < 45/0.2 = 225; E = 0.225",
            "Limitazione rollio verificata: A = 122.474 >= 108.653",
            "Limitazione contraccolpo *NON* verificata: A = 122.474 < 194.411",
            "Criterio ottico verificato: A = 154.919 compreso in tra 100 e 300",
            "A1/A2 = 122.474/122.474 = 1 conpreso tra 2/3 e 3/2"}
            StringAssert.Contains(regola, Report)
        Next
        ' Arc 8, the last entity, has a tangent before it and nothing after it.
        Assert.Greater(Report.IndexOf("**NO** > Curva circolare non preceduta/seguita"), Report.IndexOf("ID=8 Curva circolare"))
    End Sub

    <Test>
    Public Sub AnElementWithoutADesignSpeedOfItsOwnTakesTheOneInForce()
        ' Removing the 75 km/h station at 1060.05 leaves 90 km/h in force for arc 8, which gives
        ' 90 ÷ 3.6 × 2.5 = 62.5 m.
        Run(Drawing(", { ""station"": 1060.05, ""value"": 75 }", ""), TipoC)

        ' Arc 8 lies past the last design speed, 90 km/h from 1+000.05.
        StringAssert.Contains("Sviluppo della curva OK (maggiore di 62.5m - spazio percorso in 2.5s a 90Km/h)", Report.Substring(Report.IndexOf("ID=8")))
    End Sub

    <Test>
    Public Sub SpiralBetweenArcsOfFallingRadiusPassesTheRollCheck()
        ' Giving the spiral an exit radius as well makes it join an arc of 300 to one of 200.
        Run(Drawing("""radiusIn"": 300 }", """radiusIn"": 300, ""radiusOut"": 200 }"), TipoC)

        StringAssert.Contains("Limitazione rollio verificata: A = 219.089 >= 122.474", Report)
    End Sub

    <Test>
    Public Sub SpiralFollowedByASpiralCurveIsComparedWithItsEntrySpiral()
        ' The 60 m tangent becomes a spiral and arc group. With the clothoid relation A² = R·L,
        ' its entry spiral has A = √(60 × 200) = 109.545.
        Run(Drawing("{ ""type"": ""Line"", ""length"": 60 }", "{ ""type"": ""SpiralCurve"", ""clockwise"": true, ""subEntities"": [ { ""type"": ""Spiral"", ""length"": 60, ""radiusOut"": 200 }, { ""type"": ""Arc"", ""radius"": 200, ""length"": 100 } ] }"), TipoC)

        StringAssert.Contains("Campo di utilizzo clotoidi verificato: A1/A2 = 154.919/109.545", Report)
    End Sub

    <Test>
    Public Sub ReverseCurveOfTwoSpiralArcSpiralsIsChecked()
        ' Arc 8 becomes spiral, arc, spiral turning left, then the same turning right.
        Dim spirali As String = "{ ""type"": ""Spiral"", ""length"": 60, ""radiusOut"": 250 }, { ""type"": ""Arc"", ""radius"": 250, ""length"": 100 }, { ""type"": ""Spiral"", ""length"": 60, ""radiusIn"": 250 }"
        ' The second half copies the first, with "clockwise": true added inside each object's
        ' closing brace, so the two halves turn opposite ways.
        Run(Drawing("{ ""type"": ""Arc"", ""radius"": 200, ""length"": 100, ""clockwise"": true }", "{ ""type"": ""SpiralCurveSpiralSpiralCurveSpiral"", ""subEntities"": [ " & spirali & ", " & spirali.Replace("}", ", ""clockwise"": true }") & " ] }"), TipoC)

        StringAssert.Contains("Rapporto parametro A flesso OK", Report)
    End Sub

    <Test>
    Public Sub SpeedThatIsNotANumberLeavesTheReportFreeForTheNextRun()
        ' "ottanta" is not a number. The extra OK closes the message that follows, and TipoC then
        ' runs the command again, which can pass only if that run writes the report.
        Run(Drawing(), {"VerificaNormativa", "ComboTipoStrada=Cat. C (Extraurbana Secondaria)", "TB_speed=ottanta", "OK", "OK"}.Concat(TipoC).ToArray())

        ' The first run stops at the speed; the second one writes the report again.
        StringAssert.Contains("ID=8 Curva circolare", Report)
    End Sub

    <Test>
    Public Sub RoadTypeAndSpeedProfileSetTheLimits()
        ' Arguments go in one by one through the ParamArray. "click btSelVel" and "Diagramma
        ' Velocita" choose a speed profile in place of the typed 90.
        Run(Drawing(), "VerificaNormativa", "ComboTipoStrada=Cat. A (Autostrada Extraurbana)", "TB_speed=90", "click btSelVel", "Diagramma Velocita", "OK")

        StringAssert.Contains("Raggio della curva inferiore al minimo (R=300m minore di R_min=339m", Report)
        ' 70 km/h ÷ 3.6 × 2.5 s = 48.611 m, so the speed here comes from the profile.
        StringAssert.Contains("Sviluppo della curva OK (maggiore di 48.611m - spazio percorso in 2.5s a 70Km/h)", Report)
    End Sub

    <Test>
    Public Sub ErrorPathsStopBeforeTheCheck()
        File.WriteAllText(tmp & "vuoto.json", "{ ""objects"": [] }")
        StringAssert.Contains("Non è presente nessun tracciato da analizzare!", Run(tmp & "vuoto.json", "VerificaNormativa", "OK"))
        ' Naming a criteria file other than the one expected must stop the command with error 110.
        StringAssert.Contains("ERRORE [110]", Run(Drawing("IT_DM-Strade_05.11.2001.xml", "Altro.xml"), "VerificaNormativa", "OK"))
        ' productVersion is inserted ahead of regApps. No answers follow, because the command
        ' stops at the version check.
        StringAssert.Contains("Versione di C3D non supportata", Run(Drawing("""regApps""", """productVersion"": 7.5, ""regApps"""), "VerificaNormativa"))
        ' CANCEL closes the dialog, OK dismisses the message, and LIST shows the alignment, which
        ' must carry no XData.
        Dim annullato As String = Run(Drawing(), "VerificaNormativa", "CANCEL", "OK", "LIST Strada Esempio")
        StringAssert.Contains("Procedura di analisi annullata", annullato)
        StringAssert.DoesNotContain("XData", annullato)
    End Sub
End Class
