using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using NUnit.Framework;

namespace GarvaVex.Tests
{
    /// <summary>
    /// The speed and visibility diagrams and the track-loss check, run as the host program runs
    /// them: Host.exe, in a new process, opens data/stradaG2.json (a crest at 450 between two sags,
    /// one curve of radius 400) and takes the commands and answers from its input.
    /// </summary>
    public class GarvaVexG2Tests
    {
        /// <summary>FormDiagrammaVelocita: class B, every diagram, design speeds recalculated.</summary>
        private const string Velocita = "DiagrammaVelocita\nroadclassCombo=Cat. B (Extraurbana Principale)\nvelocitaCheckBox=true\nVpCheckBox=true\nraggiCheckBox=true\nrecalculateCheckBox=true\nclick button1\n0,-300\n";

        private const string Report = "Sight Distance Report\nStation,Sight Distance (m),Daytime,Available,Section,Horizontal Sight,Operating Speed (km/h),Problem\n";

        private static string Bin => TestContext.CurrentContext.TestDirectory;
        private string tmp;

        [SetUp]
        public void MakeTemp()
        {
            tmp = Path.Combine(Path.GetTempPath(), "g2-" + Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(tmp);
            File.WriteAllText(tmp + "andata.txt", Report + string.Concat(Enumerable.Range(0, 9).Select(i => $"0+{i * 100:000}.00m,{150 + 10 * i}.00m,Yes,Yes,1,Yes,100,Yes\n")));
            File.WriteAllText(tmp + "ritorno.txt", Report + "0+100.00m,90.00m,Yes,Yes,1,Yes,100,No\n0+500.00m,300.00m,Yes,Yes,1,Yes,100,Yes\n");
        }

        [TearDown]
        public void Clean() => Directory.Delete(tmp, true);

        /// <summary>FormDiagrammaVisibilita for stopping: both reports, the stop-data file, the picked profiles.</summary>
        private string Visibilita(string andata) => $"DiagrammaVisibilita\ntxtAndata={andata}\ntxtRitorno={tmp}ritorno.txt\ntxtArresto={tmp}arresto.txt\n" +
            "click btDiagramma\nStrada G2 - velocità\nclick btProfAlt\nProfilo Altimetrico\nclick button1\n0,-1000\n0,-1500\n";

        private static string Run(string drawing, string script)
        {
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(Bin, "Host.exe")}\" \"{drawing}\" \"{Path.Combine(Bin, "GarvaVex.dll")}\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process host = Process.Start(start))
            {
                host.StandardError.ReadToEndAsync();
                host.StandardInput.WriteLine(script);
                host.StandardInput.Close();
                string printed = host.StandardOutput.ReadToEnd().Replace("\r", "");
                host.WaitForExit();
                return printed;
            }
        }

        /// <summary>The test drawing, its text changed from one string to another.</summary>
        private string Drawing(string from = "\"", string into = "\"")
        {
            File.WriteAllText(tmp + "drawing.json", File.ReadAllText(Path.Combine(Bin, "data", "stradaG2.json")).Replace(from, into));
            return tmp + "drawing.json";
        }

        [Test]
        public void DiagrammaVelocitaBuildsDiagramsRewritesDesignSpeedsAndPlacesViews()
        {
            string printed = Run(Drawing(), Velocita + "SAVE " + tmp + "saved.json");
            string saved = Regex.Replace(File.ReadAllText(tmp + "saved.json"), @"\s+", " ");

            Assert.AreEqual(3, Regex.Matches(printed, "Vista profilo creata!").Count);
            StringAssert.Contains("T=Cat. B (Extraurbana Principale)", saved);
            // The curve of radius 400 (310 to 460) is taken at 96.5 km/h, the tangents at 120.
            StringAssert.Contains("\"station\": 310.0, \"value\": 96.52", saved);
            StringAssert.Contains("\"name\": \"Strada G2 - velocità progetto\"", saved);
        }

        [Test]
        public void DiagrammaVelocitaTakesACurveOfTheClassMinimumRadius()
        {
            Run(Drawing("400", "178"), Velocita + "SAVE " + tmp + "saved.json");

            // Class B's minimum radius, 178: the curve is taken at 70.4 km/h, not at 0.
            StringAssert.Contains("\"station\": 310.0, \"value\": 70.4", Regex.Replace(File.ReadAllText(tmp + "saved.json"), @"\s+", " "));
        }

        [Test]
        public void DiagrammaVelocitaAcceleratesOnALineBetweenCurvesAndNotOnSpirals()
        {
            // Arc R 200 (300 to 420), a 200 m line, the curve R 400 (680 to 830), two spirals, an arc R 250 from 950,
            // a line, an arc R 130 (1270 to 1330), then one entity: spiral, arc R 430 (1360 to 1380), spiral, arc R 140 from 1410.
            string drawing = Drawing("{ \"type\": \"Line\", \"length\": 250 },", "{ \"type\": \"Line\", \"length\": 300 }, { \"type\": \"Arc\", \"radius\": 200, \"length\": 120 }, { \"type\": \"Line\", \"length\": 200 },");
            File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("{ \"type\": \"Line\", \"length\": 380 }", "{ \"type\": \"Spiral\", \"length\": 60, \"radiusOut\": 250 }, { \"type\": \"Arc\", \"radius\": 250, \"length\": 100 }, { \"type\": \"Line\", \"length\": 220 }, " +
                "{ \"type\": \"Arc\", \"radius\": 130, \"length\": 60 }, { \"type\": \"SpiralCurveSpiralCurveSpiral\", \"subEntities\": [ { \"type\": \"Spiral\", \"length\": 30, \"radiusOut\": 430 }, { \"type\": \"Arc\", \"radius\": 430, \"length\": 20 }, " +
                "{ \"type\": \"Spiral\", \"length\": 30, \"radiusIn\": 430, \"radiusOut\": 140 }, { \"type\": \"Arc\", \"radius\": 140, \"length\": 60 }, { \"type\": \"Spiral\", \"length\": 30, \"radiusIn\": 140 } ] }, { \"type\": \"Line\", \"length\": 400 }"));
            Run(drawing, "DiagrammaVelocita\nroadclassCombo=Cat. C (Extraurbana Secondaria)\nclick button1\n0,-300\nSAVE " + tmp + "saved.json");
            var speed = JObject.Parse(File.ReadAllText(tmp + "saved.json"))["objects"].First(o => (string)o["name"] == "Strada G2 - velocità")["pvis"];

            // Up from 73.53 km/h to 100 on the line, then down to 96.56 on the curve.
            Assert.That(speed.Where(p => (double)p["station"] > 420 && (double)p["station"] < 680).Select(p => (double)p["elevation"]), Has.Some.EqualTo(100));
            // From the curve R 400 straight down to the arc R 250 across the spirals.
            Assert.That(speed.Select(p => (double)p["station"]), Has.None.InRange(831, 949));
            // Up again on the arc R 430 between the arcs R 130 and R 140.
            Assert.That(speed.Select(p => (double)p["station"]), Has.Some.InRange(1331, 1409));
        }

        [Test]
        public void DiagrammaVelocitaRampeBrakesFromItsTopSpeedToTheArcSpeed()
        {
            // A ramp arc R 150 (65.9 km/h), a 400 m spiral, the last line at 40: down from 80 to 65.9 where the braking to 40 starts.
            string drawing = Drawing("IT_DM-Strade_05.11.2001", "IT_DM-INTERSEZIONI_2006_Tipo1");
            File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("400", "150").Replace("\"length\": 60, \"radiusIn\"", "\"length\": 400, \"radiusIn\""));
            string printed = Run(drawing, "DiagrammaVelocitaRampe\nroadclassCombo=Rampa Tipo 1\nclick button1\n0,-300\nLIST Strada G2 - velocità");
            StringAssert.Contains("StartStation = 628.518519\n      EndStation = 727.509089\n      Length = 98.99057\n      StartElevation = 80\n      EndElevation = 65.934297", printed);
        }

        [Test]
        public void DiagrammaVisibilitaWritesStopDataAndOneViewPerSide()
        {
            string printed = Run(Drawing(), Velocita + Visibilita(tmp + "andata.txt") + "LIST ProfileView");
            string[] arresto = File.ReadAllLines(tmp + "arresto.txt");

            StringAssert.Contains("Name = Diagramma visibilità - Arresto - Corsia DX1 - Strada G2", printed);
            StringAssert.Contains("Name = Diagramma visibilità - Arresto - Corsia SX1 - Strada G2", printed);
            // A stopping distance for each station of each report, the first at 120 km/h down the 6 % grade.
            Assert.AreEqual("ANDATA", arresto[0]);
            StringAssert.StartsWith("279.13", arresto[1]);
            Assert.AreEqual("RITORNO", arresto[10]);
        }

        [Test]
        public void DiagrammaVisibilitaAgainRedrawsTheViewOfEachSide()
        {
            File.WriteAllText(tmp + "lunga.txt", Report + "0+000.00m,400.00m,Yes,Yes,1,Yes,100,Yes\n0+800.00m,400.00m,Yes,Yes,1,Yes,100,Yes\n");
            string printed = Run(Drawing(), Velocita + Visibilita(tmp + "andata.txt") + Visibilita(tmp + "lunga.txt") + "LIST ProfileView");
            string dx = Regex.Match(printed, "Name = Diagramma visibilità - Arresto - Corsia DX1.*?ProfileView handle", RegexOptions.Singleline).Value;

            // The DX view takes the new range up to 400 m and keeps drawing its side's three profiles.
            StringAssert.Contains("ElevationMax = 440\n", dx);
            Assert.AreEqual(3, Regex.Matches(dx, "Draw = True").Count);
        }

        [Test]
        public void DiagrammaVisibilitaDrawsTheWideningWhereSightFallsShort()
        {
            // Short of the stopping distance at 200 and 220 (two sight lines), at 360 alone (one), and from 400 to the report's end at 500.
            File.WriteAllText(tmp + "allarg.txt", Report + string.Concat(Enumerable.Range(0, 26).Select(i => $"0+{i * 20:000}.00m,{(i >= 10 && i <= 11 || i == 18 || i >= 20 ? 120 : 400)}.00m,Yes,Yes,1,Yes,100,Yes\n")));
            string printed = Run(Drawing(), Velocita + Visibilita(tmp + "allarg.txt").Replace("click button1", "ckAllarg=true\nclick button1") + "LIST Polyline3d");

            StringAssert.Contains("Polilinea allargamento Visibilità DX creata: colore 140", printed);
            Assert.AreEqual(3, Regex.Matches(printed, "Polyline3d handle").Count);
            // The two sight lines' outline bends where they cross.
            StringAssert.Contains("Vertices: (1200,1998.125,0) (1288.4833928728,2005.62982686826,0) (1403.9171672641,2018.27976220611,0)", printed);

            // The same road stationed from 1+000: the crossings are told ahead or behind by their stations, not by the length along the offset.
            File.WriteAllText(tmp + "allarg.txt", File.ReadAllText(tmp + "allarg.txt").Replace("\n0+", "\n1+"));
            printed = Run(Drawing("\"direction\": 0,", "\"startStation\": 1000, \"direction\": 0,"), Velocita + Visibilita(tmp + "allarg.txt").Replace("click button1", "ckAllarg=true\nclick button1") + "LIST Polyline3d");
            StringAssert.Contains("Vertices: (1200,1998.125,0) (1285.19016618966,2004.96206245221,0)", printed);
        }

        [Test]
        public void DiagrammaVisibilitaRampeStopsByTheRampClassOnBothSides()
        {
            string printed = Run(Drawing("IT_DM-Strade_05.11.2001", "IT_DM-INTERSEZIONI_2006_Tipo1"), "DiagrammaVelocitaRampe\nroadclassCombo=Rampa Tipo 1\nclick button1\n0,-300\n" +
                Visibilita(tmp + "andata.txt").Replace("DiagrammaVisibilita\n", "DiagrammaVisibilitaRampe\n") + "LIST ProfileView");
            string[] arresto = File.ReadAllLines(tmp + "arresto.txt");

            // The ramp entered at 40 km/h down the 6 % grade, braking as Rampa Tipo 1 does.
            StringAssert.StartsWith("42.98", arresto[1]);
            // The return side's view, which shows its DM 2006 required distance too.
            StringAssert.Contains("Name = Diagramma visibilità - Arresto - Corsia SX1 - Strada G2", printed);
        }

        [Test]
        public void DiagrammaVisibilitaCicloDrawsTheReportsAsRead()
        {
            string printed = Run(Drawing("IT_DM-Strade_05.11.2001", "IT_DM-CICLABILI_30.11.1999"), $"DiagrammaVisibilitaCiclo\ntxtAndata={tmp}andata.txt\ntxtRitorno={tmp}ritorno.txt\n" +
                $"txtArresto={tmp}arresto.txt\nclick button1\n0,-1000\n0,-1500\nSAVE {tmp}saved.json");
            string saved = Regex.Replace(File.ReadAllText(tmp + "saved.json"), @"\s+", " ");

            // No profiles picked and no speeds: the available distances as the report gives them, a view per side.
            StringAssert.Contains("DX1 - Visibilità effettiva\", \"alignment\": \"Strada G2\", \"pvis\": [ { \"station\": 0.0, \"elevation\": 150.0 }", saved);
            StringAssert.DoesNotContain("Visibilità richiesta", saved);
            StringAssert.Contains("Corsia SX1 (punto basso/sinistra)0,-1500\nVista profilo creata!", printed);
        }

        [Test]
        public void PerditaTracciatoRampeTakesTheRampDesignSpeeds()
        {
            string printed = Run(Drawing("IT_DM-Strade_05.11.2001", "IT_DM-INTERSEZIONI_2006_Tipo1"), "DiagrammaVelocitaRampe\nroadclassCombo=Rampa Tipo 1\nclick button1\n0,-300\n" +
                "PerditaTracciatoRampe\nProfilo Altimetrico\n0,-500\n0,-800\nLIST Table");

            // The design speeds the ramp's speed diagram rewrote: 40 km/h in force at both eyes, 66.3 only from 385.
            StringAssert.Contains("Row 2: Andata | 0+375.82 | 0+833.39 | 457.57 | 220.00 | OK", printed);
            StringAssert.Contains("Row 3: Ritorno | 0+524.17 | 0+066.60 | 457.57 | 220.00 | OK", printed);
        }

        [Test]
        public void PerditaTracciatoDrawsAndTablesTheRoadReappearingBeyondTheCrest()
        {
            string printed = Run(Drawing(), "PerditaTracciato\nProfilo Altimetrico\n0,-500\n0,-800\nLIST Table\nLIST Line");

            // The eye 1.1 m above the road at 375.8, the sight line over the crest meets the road
            // again at 833.4 on the far rise; the same mirrored coming back. Both short of the 550 m
            // needed at the design speed of 100.
            StringAssert.Contains("Row 2: Andata | 0+375.82 | 0+833.39 | 457.57 | 550.00 | KO", printed);
            StringAssert.Contains("Row 3: Ritorno | 0+524.17 | 0+066.60 | 457.57 | 550.00 | KO", printed);
            StringAssert.Contains("StartPoint = (375.826", printed);
            StringAssert.Contains("EndPoint = (833.398", printed);
        }

        [Test]
        public void ErrorPathsStopBeforeTheDiagrams()
        {
            File.WriteAllText(tmp + "vuoto.json", "{ \"systemVariables\": { \"COLORTHEME\": 1 } }");
            StringAssert.Contains("Non è presente alcun tracciato da analizzare!", Run(tmp + "vuoto.json", "PerditaTracciato\nOK"));
            StringAssert.Contains("IT_DM-INTERSEZIONI_2006_Tipo#N#-(v.*).XML", Run(Drawing(), "PerditaTracciatoRampe\nOK"));
            StringAssert.Contains("non ha dossi", Run(Drawing("\"curve\": \"Circular\", ", ""), "PerditaTracciato\nProfilo Altimetrico\nOK"));
            StringAssert.DoesNotContain("Diagramma visibilità", Run(Drawing(), "DiagrammaVisibilita\nclick button2\nLIST ProfileView"));
            StringAssert.Contains("Errore creazione diagramma Visibilità", Run(Drawing(), Velocita + Visibilita(tmp + "manca.txt")));
            File.WriteAllText(tmp + "guasto.txt", Report + "abc,12m,Yes\n");
            StringAssert.Contains("Errore lettura report:", Run(Drawing(), Velocita + Visibilita(tmp + "guasto.txt")));
        }
    }
}
