/*
 * Runs saved Dynamo graphs in a separate host process under mono and checks the text it prints.
 * Run starts the host with a drawing file and both node libraries, then sends a GRAPH line and
 * optional typed input on standard input. It returns everything the host wrote. Each test looks
 * for expected lines in that text, and most use the default ui.json drawing.
 */
using System.Diagnostics;
using System.IO;
using NUnit.Framework;

namespace Civil3DToolkit.UI.Tests
{
    /// <summary>
    /// The UI nodes' jobs: Dynamo graphs run by the host program on Graphs/ui.json, each node's
    /// output feeding 001's nodes as Dynamo feeds them.
    /// </summary>
    public class UINodesTests
    {
        /// <summary>
        /// Every path is resolved against the test output folder, so the host, graphs and libraries
        /// must be copied there.
        /// </summary>
        private static string Here(string name) => Path.Combine(TestContext.CurrentContext.TestDirectory, name);

        /// <summary>Runs the host program with both node libraries loaded; the input is typed after the GRAPH line.</summary>
        internal static string Run(string graph, string input = "", string drawing = "ui.json")
        {
            // Each path is quoted so that a folder with spaces stays one argument.
            var start = new ProcessStartInfo("mono", $"\"{Here("Host.exe")}\" \"{Here("Graphs/" + drawing)}\" \"{Here("Civil3DToolkit.dll")}\" \"{Here("Civil3DToolkit.UI.dll")}\"")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            };
            using (Process host = Process.Start(start))
            {
                // The graph line always comes first, and any input is written after it as lines
                // answering the graph's prompts.
                host.StandardInput.WriteLine("GRAPH " + Here("Graphs/" + graph));
                host.StandardInput.Write(input);
                // Closing input gives the host end-of-input once the typed lines run out.
                host.StandardInput.Close();
                // The output is read to the end before waiting, so a full output pipe cannot block
                // the host while the test waits for it to exit.
                string output = host.StandardOutput.ReadToEnd();
                host.WaitForExit();
                // Carriage returns are removed so that the expected strings can use bare newlines.
                return output.Replace("\r", "");
            }
        }

        [Test]
        public void PlotSettings_DropDownsFeedThePlotStyleNode()
        {
            string output = Run("plot.graph");

            StringAssert.Contains("styleType = ByDefault\nunit = Inches\nrotation = Degrees090\ntype = Layout\nwindow = Window\nset = false", output);
        }

        [Test]
        public void Table_CellAlignmentAndBorderDropDownsFeedTheTableNodes()
        {
            // The typed LIST Table line asks the host to print the table that the graph built.
            string output = Run("table.graph", "LIST Table\n");

            StringAssert.Contains("alignment = TopRight", output);
            // The cell line carries the alignment picked in the graph together with the border
            // values.
            StringAssert.Contains("Cell 1: TopRight, content , background , top  ByBlock Single, bottom 255,0,0 LineWeight050 Double", output);
        }

        [Test]
        public void DataTypes_PropertyAndObjectDataTypes()
        {
            string output = Run("data.graph");

            StringAssert.Contains("dataType = TrueFalse\ndefinition = PropertySetDefinition(Name = Stato)\nproperty = PropertyDefinition(Name = Collaudata)", output);
            StringAssert.Contains("defaultType = Real\nodType = Real", output);
        }

        [Test]
        public void AlignmentEnums_FeedTheSuperelevationAndSlopeNodes()
        {
            string output = Run("superelevation.graph");

            StringAssert.Contains("addedType = BeginNormalCrown\naddedRegion = InAlignment\nsegment = RightOutLaneCrossSlope", output);
            StringAssert.Contains("  RightOutLaneCrossSlope : -0.025", output);
            StringAssert.Contains("transition = Out", output);
        }

        [Test]
        public void DrawingObjects_ListedByNameAndOutputAsTheirWrappers()
        {
            string output = Run("drawing.graph");

            // The alignment, site and surface pickers must output wrappers that name the chosen
            // object, and length shows the wrapper feeds the next node.
            StringAssert.Contains("alignment = Alignment(Name = Asse B)\nfirst = Alignment(Name = Asse A)\nlength = 300", output);
            StringAssert.Contains("corridor = Corridor(Name = Corpo A)\nsite = Site(Name = Lotto Nord)\nsiteByIndex = Site(Name = Lotto Est)\nsurface = TinSurface(Name = Terreno)", output);
            // A drawing with none lists one blank item and outputs nothing.
            StringAssert.Contains("items = null", Run("empty.graph", "", "empty.json"));
        }

        [Test]
        public void PickPoint_ThePointPickedAtThePrompt()
        {
            // The typed line answers the host's point prompt with X, Y and Z separated by commas.
            string output = Run("pick.graph", "12.5,7.25,3\n");

            StringAssert.Contains("Pick Point", output);
            // The point prints with three decimals, while x passes through as the plain number
            // 12.5.
            StringAssert.Contains("point = Point(X = 12.500, Y = 7.250, Z = 3.000)\nx = 12.5", output);
        }

        [Test]
        public void ObjectsSelection_ThePickedObjectsAsWrappers()
        {
            // Three picks are typed, a handle, a name and a handle, followed by two blank lines.
            string output = Run("objects.graph", "60\nAsse A\n61\n\n\n");

            // The picks come out in typed order as a line, an alignment and a generic object.
            StringAssert.Contains("objects = List\n  [0] Line(Handle = 60)\n  [1] Alignment(Name = Asse A)\n  [2] Object(Handle = 61)", output);
            // The graph's second selection, named none, outputs null.
            StringAssert.Contains("none = null", output);
        }
    }
}
