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

        [SetUp]
        public void MakeTemp()
        {
            tmp = Path.Combine(Path.GetTempPath(), "gv-" + Guid.NewGuid().ToString("N")) + "/";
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

        [Test]
        public void VerificaSopraelevazioneCapsTransitionsAt25m()
        {
            string output = Run(Drawing(), "VerificaSopraelevazione", "OK", "LIST Strada Esempio");

            StringAssert.Contains("[Verifica Sopraelevazione] Sopraelevazione verificata correttamente", output);
            // In: 280 → LevelCrown 320 → 305, ReverseCrown 370 → 330; Out: 680 → LevelCrown 640 → 655, ReverseCrown 590 → 630.
            string stations = string.Join(" ", output.Split('\n').Where(l => l.Trim().StartsWith("Station = ")).Select(l => l.Trim().Substring(10)));
            Assert.AreEqual("280 305 330 630 655 680", stations);
        }

        [Test]
        public void AlignmentChoice()
        {
            // None: a message; several: the list, or a pick on screen.
            File.WriteAllText(tmp + "vuoto.json", "{ \"objects\": [] }");
            StringAssert.Contains("Non è presente alcun tracciato da analizzare!", Run(tmp + "vuoto.json", "VerificaSopraelevazione", "OK"));
            string output = Run(Drawing("\"objects\": [", Rampa), "VerificaSopraelevazione", "alignmentCombo=Rampa", "click btOK", "OK", "LIST Strada Esempio");
            StringAssert.Contains("(AlignmentSelectionDialog)", output);
            StringAssert.Contains("Station = 320", output);
            output = Run(Drawing("\"objects\": [", Rampa), "VerificaSopraelevazione", "click btManuale", "Strada Esempio", "OK", "LIST Strada Esempio");
            StringAssert.Contains("Selezionare tracciato:", output);
            StringAssert.Contains("Station = 305", output);
        }
    }
}
