using System.IO;
using Newtonsoft.Json.Linq;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The quantity take-off report (QTO.GetQTOReport) in graphs run by the host program; with working folder "" it writes to the temporary folder.</summary>
    public class QtoTests
    {
        /// <summary>Runs the graph on the drawing, its earlier report and export removed first; the JSON report written.</summary>
        private static JArray Report(string drawing, string graph, string input, out string output, string locale = null)
        {
            string name = Path.GetFileNameWithoutExtension(drawing);
            foreach (string file in new[] { name + ".XML", name + "_QTO.JSON", "Detailed_QTOReport.xml" })
                File.Delete(Path.Combine(Path.GetTempPath(), file));
            output = GraphTests.RunGraph(drawing, graph, input, locale);
            return (JArray)JObject.Parse(File.ReadAllText(Path.Combine(Path.GetTempPath(), name + "_QTO.JSON")))["Rec"];
        }

        [Test]
        public void Report_CorridorPayItemsAndVolumeSurfacesWrittenAsJson()
        {
            // The report's quantities have decimal points, read as such under a locale that writes a decimal comma.
            JArray records = Report("qto.json", "qto.graph", "LIST Strada\n", out string output, "it_IT.UTF-8");

            StringAssert.Contains("report = Dictionary\n  Rec : List\n    [0] Dictionary\n      ID : P-100", output);
            Assert.AreEqual(4, records.Count);
            // Pavement shapes by average end areas: right 1.2 at 0 and 50, 2.0 at 100: 50 x 1.2 + 50 x 1.6 = 140;
            // left 0.9 over 100 = 90; both sides have WBS W1, so one record of 230.
            Assert.AreEqual("P-100 Pavement course m3 W1 230", Line(records[0]));
            Assert.AreEqual(140, (double)records[0]["Partials"][0]["Carriageway R"]);
            Assert.AreEqual(90, (double)records[0]["Partials"][0]["Carriageway L"]);
            // Sealed top links 4 and 3 long over 100.
            Assert.AreEqual("P-300 Surface sealing m2 W1 700", Line(records[1]));
            // Fill 2 over 10 x 10, times the fill factor 1.25.
            Assert.AreEqual("E-FILL Embankment m3 W1 250", Line(records[2]));
            // Cut: a triangle of 50 going from +2 to -2 (cut 41.667 beyond the line x + y = 5) and one of 50 at -2 (100).
            Assert.AreEqual("E-CUT Excavation m3 W2 141.667", Line(records[3]));
            Assert.AreEqual(141.667, (double)records[3]["Partials"][0]["Cut A"]);
            // The code set style used for the export is put back.
            StringAssert.Contains("CodeSetStyleName = All Codes", output);
        }

        private static string Line(JToken r) => string.Join(" ", r["ID"], r["Description"], r["Unit"], r["WBS"], ((double)r["Total"]).ToString(System.Globalization.CultureInfo.InvariantCulture));

        [Test]
        public void Report_UnknownCodeSetStyleKeepsTheCorridorsOwnAndObjectWithoutPropertySetGoesByNameUnderUnknownWbs()
        {
            JArray records = Report("qto_rules.json", "qto_rules.graph", "LIST Strada\n", out string output);

            // The right side's set gives its name and WBS; the left side has none: its own name, WBS *UNKNOWN*.
            Assert.AreEqual(2, records.Count);
            Assert.AreEqual("P-300 Surface sealing m2 W1 400", Line(records[0]));
            Assert.AreEqual("P-300 Surface sealing m2 *UNKNOWN* 300", Line(records[1]));
            Assert.AreEqual(300, (double)records[1]["Partials"][0]["Strada Left"]);
            StringAssert.Contains("CodeSetStyleName = QTO Pay Items", output);
        }

        [Test, Timeout(60000)]
        public void Report_WithoutCorridorTheFailedExportIsNotAwaitedAndSurfacesOfOneValueAreSummed()
        {
            JArray records = Report("qto_surfaces.json", "qto.graph", "", out _);

            // No XML records; the two cuts of 1 and 2 over 10 x 10, both "Cut A" in W1, make one partial. The pay item's
            // quoted description holds a comma.
            Assert.AreEqual(1, records.Count);
            Assert.AreEqual("E-CUT Excavation, common m3 W1 300", Line(records[0]));
            Assert.AreEqual(300, (double)records[0]["Partials"][0]["Cut A"]);
            Assert.IsFalse(File.Exists(Path.Combine(Path.GetTempPath(), "qto_surfaces.XML")));
        }
    }
}
