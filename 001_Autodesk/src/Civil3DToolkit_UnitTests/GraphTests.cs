using System.Diagnostics;
using System.IO;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>Dynamo graphs of 001's nodes, run by the host program on a drawing of the test's own.</summary>
    public class GraphTests
    {
        private static string Here(string name) => Path.Combine(TestContext.CurrentContext.TestDirectory, name);

        /// <summary>Runs the host program with the node library loaded and the drawing open; the input is typed after the GRAPH line.
        /// A locale (LC_ALL) given sets the host's culture.</summary>
        internal static string RunGraph(string drawing, string graph, string input, string locale = null)
        {
            var start = new ProcessStartInfo("mono", $"\"{Here("Host.exe")}\" \"{Here("Graphs/" + drawing)}\" \"{Here("Civil3DToolkit.dll")}\"")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            };
            if (locale != null)
                start.EnvironmentVariables["LC_ALL"] = locale;
            using (Process host = Process.Start(start))
            {
                host.StandardInput.WriteLine("GRAPH " + Here("Graphs/" + graph));
                host.StandardInput.Write(input);
                host.StandardInput.Close();
                string output = host.StandardOutput.ReadToEnd();
                host.WaitForExit();
                return output;
            }
        }

        [Test]
        public void DocumentUtilities_RegenHandleObjectByHandleAndPickedPoint()
        {
            string output = RunGraph("document.json", "document.graph", "3,4,5\n");

            StringAssert.Contains("regen = Document(", output);
            StringAssert.Contains("arc = Object(Handle = 2A)", output);
            StringAssert.Contains("handle = 2A", output);
            // AddNewTypes registered the toolkit's Arc wrapper, so the object comes back as an arc of the drawing.
            StringAssert.Contains("byHandle = Arc(Geometry=Arc(", output);
            StringAssert.Contains("CenterPoint = Point(X = 10.000, Y = 20.000, Z = 0.000), Radius = 5.000, StartAngle = 0.000, SweepAngle = 90.000", output);
            StringAssert.Contains("Pick a Point...", output);
            StringAssert.Contains("point = Point(X = 3.000, Y = 4.000, Z = 5.000)", output);
        }

        [Test]
        public void DocumentUtilities_CancelledPickGivesNoPoint()
        {
            string output = RunGraph("document.json", "document.graph", "CANCEL\n");

            StringAssert.Contains("point = null", output);
        }
    }
}
