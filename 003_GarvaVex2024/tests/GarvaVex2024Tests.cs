using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using NUnit.Framework;

namespace GarvaVex2024.Tests
{
    // Each test runs the host program in a new process, as Civil 3D would run the plug-in: Host.exe
    // opens a drawing, loads GarvaVex2024.dll (NETLOAD) and reads commands, and the answers to its
    // prompts and dialogs, from its input.
    public class GarvaVex2024Tests
    {
        private readonly string dir = TestContext.CurrentContext.TestDirectory;
        private string tmp;
        private string lang;

        [SetUp]
        public void MakeTemp()
        {
            tmp = Path.Combine(Path.GetTempPath(), "gv-" + Guid.NewGuid().ToString("N")) + "/";
            lang = null;
            Directory.CreateDirectory(tmp);
        }

        [TearDown]
        public void Clean() => Directory.Delete(tmp, true);

        /// <summary>The example drawing, its text changed from one string to another.</summary>
        private string Drawing(string from = null, string into = null)
        {
            string text = File.ReadAllText(Path.Combine(dir, "drawings", "strada.json"));
            if (from != null)
                text = text.Replace(from, into);
            File.WriteAllText(tmp + "drawing.json", text);
            return tmp + "drawing.json";
        }

        private string Run(string drawing, params string[] script)
        {
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(dir, "Host.exe")}\" \"{drawing}\" \"{Path.Combine(dir, "GarvaVex2024.dll")}\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            if (lang != null)
                start.EnvironmentVariables["LANG"] = lang;
            using (Process host = Process.Start(start))
            {
                host.StandardInput.Write(string.Join("\n", script) + "\n");
                host.StandardInput.Close();
                string output = host.StandardOutput.ReadToEnd();
                host.WaitForExit();
                return output;
            }
        }

        private const string Rampa = "\"objects\": [ { \"type\": \"Alignment\", \"name\": \"Rampa\", \"criteriaFileName\": \"Data/IT_DM-Strade_05.11.2001.xml\", \"entities\": [ { \"type\": \"Line\", \"length\": 50 } ] },";
        private static readonly string[] ClasseC = { "roadclassCombo=Cat. C (Extraurbana Secondaria)" };
        private static readonly string[] Velocita = { "DiagrammaVelocita", ClasseC[0], "velocitaCheckBox=true", "click button1", "100,100" };

        /// <summary>The critical stations of the superelevation curves that LIST prints, in order.</summary>
        private static string Critical(string output)
        {
            string[] lines = output.Substring(output.IndexOf("SuperelevationCurves:")).Split('\n').Select(l => l.Trim()).ToArray();
            return string.Join(" ", lines.Where((l, i) => l.StartsWith("Station = ") && i + 1 < lines.Length && lines[i + 1].StartsWith("StationType")).Select(l => l.Substring(10)));
        }

        [Test]
        public void VerificaSopraelevazioneCapsTransitionsAt25m()
        {
            string output = Run(Drawing(), "VerificaSopraelevazione", "OK", "LIST Strada Esempio");

            StringAssert.Contains("[Verifica Sopraelevazione] Sopraelevazione verificata correttamente", output);
            // In: 280 -> LevelCrown 320 -> 305, ReverseCrown 370 -> 330; Out: 680 -> LevelCrown 640 -> 655, ReverseCrown 590 -> 630.
            Assert.AreEqual("280 305 330 630 655 680", Critical(output));
        }

        [Test]
        public void DiagrammaVelocitaBuildsProfilesViewsAndClass()
        {
            string output = Run(Drawing(), "DiagrammaVelocita", ClasseC[0], "recalculateCheckBox=true", "velocitaCheckBox=true", "VpCheckBox=true", "raggiCheckBox=true", "click button1", "100,100", "LIST ProfileView", "SAVE " + tmp + "saved.json");

            string saved = File.ReadAllText(tmp + "saved.json");
            foreach (string name in new[] { "Strada Esempio - raggi curvatura", "Strada Esempio - velocità progetto", "Strada Esempio - velocità" })
                StringAssert.Contains("\"name\": \"" + name + "\"", saved);
            StringAssert.Contains("\"T=Cat. C (Extraurbana Secondaria)\"", saved);
            // Braking from 100 to 65.9 km/h at 0.8 m/s² ends where the arc starts (380), so it starts 272.6 before.
            StringAssert.Contains("\"station\": 107.42005", saved);
            StringAssert.Contains("Name = Diagramma raggi curvatura - Strada Esempio", output);
            StringAssert.Contains("Name = Diagramma velocità - Strada Esempio", output);
            StringAssert.DoesNotContain("Errore creazione vista profilo", output);
            StringAssert.Contains("Location = (100,100,0)", output);
        }

        [Test]
        public void DiagrammaVelocitaRatesTheMinimumRadiusAndSignsSpirals()
        {
            // The left arc at the class minimum radius (118) gets its speed; the right-hand spiral-arc-spiral plots above the axis throughout.
            string output = Run(Drawing("\"radius\": 150, \"length\": 150", "\"radius\": 118, \"length\": 150"), "DiagrammaVelocita", ClasseC[0], "VpCheckBox=true", "raggiCheckBox=true", "click button1", "100,100", "LIST Strada Esempio", "LIST Strada Esempio - raggi curvatura");
            StringAssert.Contains("Station = 960\n      Value = 59.971993", output);
            Assert.AreEqual(0, output.Split('\n').Count(l => l.Trim() == "Elevation = -6.666667"));
        }

        [Test]
        public void DiagrammaVelocitaRatesAnUrbanArcFasterThanItsFrictionTable()
        {
            // Cat. D's friction table stops at 80 km/h; radius 250 gives 81.7 km/h on the first pass.
            string output = Run(Drawing("\"radius\": 150, \"length\": 150", "\"radius\": 250, \"length\": 150"), "DiagrammaVelocita", "roadclassCombo=Cat. D (Urbana Scorrimento)", "VpCheckBox=true", "click button1", "100,100", "LIST Strada Esempio");
            StringAssert.Contains("Value = 81.654761", output);
        }

        [Test]
        public void DiagrammaVelocitaBrakesBetweenArcsWithoutAStep()
        {
            // Arcs R150 and R118 700 m apart: the ramp down from VpMax ends where the braking to the second arc starts, at 65.9 km/h.
            string output = Run(Drawing("\"length\": 80, \"radiusIn\": 150 } ] },\n        { \"type\": \"Line\", \"length\": 300 },\n        { \"type\": \"Arc\", \"radius\": 150, \"length\": 150 },",
                "\"length\": 350, \"radiusIn\": 150 } ] },\n        { \"type\": \"SpiralCurveSpiral\", \"subEntities\": [ { \"type\": \"Spiral\", \"length\": 350, \"radiusOut\": 118 }, { \"type\": \"Arc\", \"radius\": 118, \"length\": 150 }, { \"type\": \"Spiral\", \"length\": 80, \"radiusIn\": 118 } ] },"),
                "DiagrammaVelocita", ClasseC[0], "recalculateCheckBox=true", "velocitaCheckBox=true", "click button1", "100,100", "LIST Strada Esempio - velocità");
            StringAssert.Contains("StartStation = 971.195988\n      EndStation = 1243.775933\n      Length = 272.579946\n      StartElevation = 100\n      EndElevation = 65.937715", output);
        }

        [Test]
        public void DiagrammaVelocitaAsksBeforeALongAlignment()
        {
            // Over 15 km: refused, no dialog; accepted, the dialog opens.
            string output = Run(Drawing("{ \"type\": \"Line\", \"length\": 300 },", "{ \"type\": \"Line\", \"length\": 15000 },"), "DiagrammaVelocita", "CANCEL", "DiagrammaVelocita", "OK", "click button2");
            Assert.AreEqual(2, output.Split('\n').Count(l => l.StartsWith("[Attenzione!]")));
            Assert.AreEqual(1, output.Split('\n').Count(l => l.StartsWith("[Diagramma Velocità] (FormDiagrammaVelocita)")));
        }

        [Test]
        public void QuoteSezioniTablesTheChosenCodes()
        {
            string output = Run(Drawing(), "QuoteSezioni", "lstCodici[0,1]=true", "click button1", "100,500", "LIST Table");

            StringAssert.Contains("Position = (100,500,0)", output);
            StringAssert.Contains("Row 2: 0+100 | Top | 8", output);
            StringAssert.Contains("Row 3: 0+200 | Top | 8", output);
        }

        [Test]
        public void AllargamentoCurvaDrawsWidenedEdges()
        {
            string output = Run(Drawing(), "AllargamentoCurva", ClasseC[0], "click button1", "OK", "LIST Polyline3d");

            StringAssert.Contains("Allargamento in curva calcolato correttamente", output);
            // Inner edge and both outer edges, for the spiral-arc-spiral and the line-arc-line curve.
            foreach (string layer in new[] { "CKITA-CIGLIO-INT", "CKITA-CIGLIO-EST-DX", "CKITA-CIGLIO-EST-SX" })
                Assert.AreEqual(2, output.Split('\n').Count(l => l.Trim() == "Layer = " + layer), layer);
        }

        [Test]
        public void VerificaAltimetricaShowsEveryEntityInThePalette()
        {
            string output = Run(Drawing(), Velocita.Concat(new[] { "VerificaAltimetrica", "click btProfAlt", "Profilo Esempio", "click btDiagramma", "Strada Esempio - velocità", "click button1", "PALETTE tree" }).ToArray());

            // The crest of radius 4000 at 400 is short of the 13186 m that passing needs at 75.9 km/h.
            StringAssert.Contains("Tracciato [DOC]\n1 - Livelletta [OK]\n2 - Raccordo [KO]\n3 - Livelletta [OK]\n4 - Raccordo [OK]\n5 - Livelletta [OK]", output);
        }

        [Test]
        public void DiagrammaVisibilitaWritesStopDataAndView()
        {
            // The outbound report cut at 0+260, inside the stretch where its sight falls short.
            File.WriteAllLines(tmp + "andata.txt", File.ReadAllLines(Path.Combine(dir, "drawings", "andata.txt")).Take(16));
            string output = Run(Drawing(), Velocita.Concat(new[] { "DiagrammaVisibilita", "click btDiagramma", "Strada Esempio - velocità", "click btProfAlt", "Profilo Esempio",
                "txtAndata=" + tmp + "andata.txt", "txtRitorno=" + Path.Combine(dir, "drawings", "ritorno.txt"), "txtArresto=" + tmp + "arresto.txt",
                "ckAllarg=true", "click button1", "100,300", "100,500", "SAVE " + tmp + "saved.json", "LIST Polyline3d" }).ToArray());

            // One view per direction; the available and required distances as profiles; a stopping distance per report station.
            StringAssert.Contains("Corsia DX1 (punto basso/sinistra)100,300\nVista profilo creata!", output);
            StringAssert.Contains("Corsia SX1 (punto basso/sinistra)100,500\nVista profilo creata!", output);
            // The widening outline where the outbound sight falls short (100 to the report's end at 260), and the return's of one sight line each.
            StringAssert.Contains("Polilinea allargamento Visibilità DX creata", output);
            StringAssert.Contains("Polilinea allargamento Visibilità SX creata", output);
            // The outbound outline bends at the crossing with its last sight line too.
            StringAssert.Contains(" (1277.32304068248,1997.42180091037,0) (1368.21915013789,1993.73202943253,0)", output);
            foreach (string name in new[] { "DX1 - Visibilità effettiva", "DX1 - Visibilità richiesta", "SX1 - Visibilità effettiva", "SX1 - Visibilità richiesta" })
                StringAssert.Contains("\"name\": \"Strada Esempio - Visibilità - Arresto - " + name + "\"", File.ReadAllText(tmp + "saved.json"));
            string[] arresto = File.ReadAllLines(tmp + "arresto.txt");
            Assert.AreEqual(new[] { "ANDATA", "RITORNO" }, arresto.Where(l => !char.IsDigit(l[0])).ToArray());
            Assert.AreEqual(2 + 14 + 71, arresto.Length);
        }

        [Test]
        public void DiagrammaVisibilitaWidensBothRightPassesOfALaneChange()
        {
            // The outbound report cut at 0+260: each right-hand pass of a lane change leaves a short run, drawn whole.
            File.WriteAllLines(tmp + "andata.txt", File.ReadAllLines(Path.Combine(dir, "drawings", "andata.txt")).Take(16));
            string[] script = Velocita.Concat(new[] { "DiagrammaVisibilita", "click btDiagramma", "Strada Esempio - velocità", "click btProfAlt", "Profilo Esempio",
                "txtAndata=" + tmp + "andata.txt", "rdCorsia=true", "ckAllarg=true", "click button1", "100,300", "LIST Polyline3d" }).ToArray();
            string output = Run(Drawing(), script);
            StringAssert.Contains("Polilinea allargamento Visibilità DX creata", output);
            StringAssert.Contains("Polilinea allargamento Visibilità DX cambio corsia creata", output);

            // The same road stationed from 1+000: a crossing is told ahead of the observer by its station, not by the length along the offset.
            File.WriteAllText(tmp + "andata.txt", File.ReadAllText(tmp + "andata.txt").Replace("\n0+", "\n1+"));
            output = Run(Drawing("\"startStation\": 0,", "\"startStation\": 1000,"), script);
            StringAssert.Contains("Vertices: (1000,1998.125,0) (1461.38553629321,1937.10758642764,0)", output);
            StringAssert.Contains("Vertices: (1023.14851545225,2003.75,0) (1260,1998.125,0)", output);
        }

        [Test]
        public void DiagrammaVisibilitaInAnItalianCulture()
        {
            // Where a comma is the decimal mark, the report's 0+260.00m is still 260. The console there reads
            // no UTF-8, so the example profile serves as the speed diagram too. The widening, ticked on
            // a refused OK and unticked before the accepted one, is not drawn.
            lang = "it_IT.UTF-8";
            string output = Run(Drawing(), "DiagrammaVisibilita", "txtAndata=" + Path.Combine(dir, "drawings", "andata.txt"), "ckAllarg=true", "click button1", "OK",
                "ckAllarg=false", "click btDiagramma", "Profilo Esempio", "click btProfAlt", "Profilo Esempio", "click button1", "100,300", "SAVE " + tmp + "saved.json");
            StringAssert.Contains("\"station\": 260.0,", File.ReadAllText(tmp + "saved.json"));
            StringAssert.DoesNotContain("Polilinea allargamento", output);
        }

        [Test]
        public void AlignmentChoice()
        {
            // None: a message; several: the list, or a pick on screen.
            File.WriteAllText(tmp + "vuoto.json", "{ \"objects\": [] }");
            StringAssert.Contains("Non è presente alcun tracciato da analizzare!", Run(tmp + "vuoto.json", "VerificaSopraelevazione", "OK"));
            string output = Run(Drawing("\"objects\": [", Rampa), "VerificaSopraelevazione", "alignmentCombo=Strada Esempio", "click btOK", "OK", "LIST Strada Esempio");
            StringAssert.Contains("(AlignmentSelectionDialog)", output);
            StringAssert.Contains("280 305 330", Critical(output));
            output = Run(Drawing("\"objects\": [", Rampa), "VerificaSopraelevazione", "click btManuale", "Strada Esempio", "OK", "LIST Strada Esempio");
            StringAssert.Contains("Selezionare tracciato:", output);
            StringAssert.Contains("280 305 330", Critical(output));
        }

        [Test]
        public void AllargamentoCurvaRules()
        {
            // A criteria file that is not the roads standard's: an error, nothing drawn.
            string output = Run(Drawing("IT_DM-Strade_05.11.2001.xml", "IT_DM-INTERSEZIONI_2006_Tipo1.xml"), "AllargamentoCurva", "OK", "LIST Polyline3d");
            StringAssert.Contains("si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001", output);
            StringAssert.DoesNotContain("Polyline3d handle", output);
            // A cancelled dialog: nothing drawn, no class written.
            output = Run(Drawing(), "AllargamentoCurva", "click button2", "LIST Polyline3d", "LIST Strada Esempio");
            StringAssert.DoesNotContain("Polyline3d handle", output);
            StringAssert.DoesNotContain("T=", output);
            // An arc at the very start of the alignment matches no pattern, and the curves after it are still widened.
            output = Run(Drawing("\"entities\": [", "\"entities\": [ { \"type\": \"Arc\", \"radius\": 150, \"length\": 40 },"), "AllargamentoCurva", ClasseC[0], "click button1", "OK", "LIST Polyline3d");
            Assert.AreEqual(6, output.Split('\n').Count(l => l.StartsWith("Polyline3d handle")));
        }
    }
}
