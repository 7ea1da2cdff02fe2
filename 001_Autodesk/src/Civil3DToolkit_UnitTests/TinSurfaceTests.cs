using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>
    /// The TIN surface tools in graphs run by the host program on tin.json: "Piano", the plane
    /// z = 100.5 + 0.2 x + 0.1 y on a 20 x 20 grid of 10 (two triangles a cell, split from (x, y) to
    /// (x + 10, y + 10)), and "Colle", the ridge z = 100 - |x - 10| + 0.1 y on the same grid.
    /// </summary>
    public class TinSurfaceTests
    {
        private static double Piano(double x, double y) => 100.5 + 0.2 * x + 0.1 * y;

        private static double[][] Points(string text) => Regex.Matches(text, @"\((-?[\d.]+),(-?[\d.]+),(-?[\d.]+)\)")
            .Cast<Match>().Select(m => Enumerable.Range(1, 3).Select(i => double.Parse(m.Groups[i].Value, CultureInfo.InvariantCulture)).ToArray()).ToArray();

        private static double[][] Watched(string output, string name) => Regex.Matches(output.Split(new[] { "\n" + name + " = List\n" }, StringSplitOptions.None)[1].Split(new[] { "\n" }, StringSplitOptions.None)
            .TakeWhile(l => l.StartsWith("  [")).Aggregate("", (a, l) => a + l + "\n"), @"X = (-?[\d.]+), Y = (-?[\d.]+), Z = (-?[\d.]+)")
            .Cast<Match>().Select(m => Enumerable.Range(1, 3).Select(i => double.Parse(m.Groups[i].Value, CultureInfo.InvariantCulture)).ToArray()).ToArray();

        [Test]
        public void TinSurfaceTools_MeshContoursBorderWatershedSolidsToFileAndBackCropAndBreaklines()
        {
            File.Delete("/tmp/tin_solids.dwg");
            string output = GraphTests.RunGraph("tin.json", "tin.graph", "LIST Polyline\nLIST Polyline3d\nLIST Ritaglio\n");

            // 100.5 to 106.5 by 1: the contours at 101 to 106; the one at 101, 0.2 x + 0.1 y = 0.5, runs from (0,5)
            // to (2.5,0) and crosses the cell's diagonal y = x at 0.5 / 0.3.
            StringAssert.IsMatch(@"contours = List\n(  \[\d\] Polyline\(Handle = \w+\)\n){6}between = List\n(  \[\d\] Polyline\(Handle = \w+\)\n){3}border", output);
            StringAssert.Contains("Elevation = 101\n", output);
            StringAssert.Contains("Vertices: (0,5,101) (1.66666666666667,1.66666666666667,101) (2.5,0,101)", output);
            StringAssert.Contains("Vertices: (17.5,20,106) (18.3333333333333,18.3333333333333,106) (20,15,106)", output);
            StringAssert.Contains("Vertices: (0,0,100.5) (10,0,102.5) (20,0,104.5) (20,10,105.5) (20,20,106.5) (10,20,104.5) (0,20,102.5) (0,10,101.5)", output);
            // The ridge drains to its low corners (0,0) and (20,0): one basin each side of x = 10.
            StringAssert.Contains("Vertices: (0,0,90) (10,0,100) (10,10,101) (10,20,102) (0,20,92) (0,10,91)", output);
            StringAssert.Contains("Vertices: (10,0,100) (20,0,90) (20,10,91) (20,20,92) (10,20,102) (10,10,101)", output);
            // Depth -1: built 1 under the first triangle (100.5 to 103.5), then moved 1 down.
            StringAssert.Contains("lowest = BoundingBox(MinPoint = Point(X = 0.000, Y = 0.000, Z = 98.500), MaxPoint = Point(X = 10.000, Y = 10.000, Z = 102.500))", output);
            // Depth -2 to a file: written 2 under the surface, opened again and moved 2 down.
            StringAssert.Contains("filed = List\n", output);
            var solids = JObject.Parse(File.ReadAllText("/tmp/tin_solids.dwg"))["objects"].Where(o => (string)o["type"] == "Solid3d").ToList();
            Assert.AreEqual(8, solids.Count);
            Assert.AreEqual(new[] { 0, 0, 98.5, 10, 0, 100.5, 10, 10, 101.5, 0, 0, 96.5, 10, 0, 98.5, 10, 10, 99.5 }, solids[0]["corners"].SelectMany(c => c.Values<double>()).ToArray());
            // The square (5,5)-(15,15) around (10,10): the surface inside it, on the plane.
            StringAssert.Contains("cropped = TinSurface(Name = Ritaglio)", output);
            double[][] kept = Points(output.Substring(output.IndexOf("Command: LIST Ritaglio")));
            Assert.That(kept.Length, Is.GreaterThanOrEqualTo(3 * 8));
            Assert.That(kept.All(p => p[0] >= 5 && p[0] <= 15 && p[1] >= 5 && p[1] <= 15 && Math.Abs(p[2] - Piano(p[0], p[1])) < 1e-9));
            Assert.That(kept.Any(p => p[0] == 5 && p[1] == 5 && p[2] == 102) && kept.Any(p => p[0] == 15 && p[1] == 15 && p[2] == 105));
            // The standard breakline at 110 from (5,5) to (15,15), 14.1 long, gets a point every 10 at most: (10,10)
            // goes up to 110; 11 points, 8 of them on the border, make 2 * 11 - 8 - 2 = 12 triangles.
            double[][] raised = Watched(output, "raisedPoints");
            Assert.AreEqual(36, raised.Length);
            Assert.That(new[] { 5.0, 10, 15 }.All(v => raised.Any(p => p[0] == v && p[1] == v && p[2] == 110)));
            // The non-destructive one along y = 2 crosses the ridge at x = 10 and the diagonal y = x - 10 at x = 12,
            // each at the surface's elevation: 100 - |x - 10| + 0.2.
            double[][] marked = Watched(output, "markedPoints");
            Assert.That(new[] { 5.0, 10, 12, 15 }.All(x => marked.Any(p => p[0] == x && p[1] == 2 && Math.Abs(p[2] - (100.2 - Math.Abs(x - 10))) < 1e-9)));
        }

        [Test]
        public void Crop_GuardsNonCurvesAndABoundaryOffTheSurface_ReturnNoSurface()
        {
            string output = GraphTests.RunGraph("tin.json", "tincrop.graph", "");

            StringAssert.Contains("unnamed = null\nnothing = null\nnowhere = null\n", output);
            // Nothing was cropped: the drawing's own "Colle" is not handed back as if it were the new surface.
            StringAssert.Contains("notCurves = null\n", output);
            StringAssert.Contains("offSurface = null\n", output);
        }

        [Test]
        public void Solids_PositiveDepthFixedElevationOtherSurfaceAndMissingSurfaces()
        {
            File.Delete("/tmp/tin_solids_up.dwg");
            string output = GraphTests.RunGraph("tin.json", "tinsolids.graph", "");

            StringAssert.Contains("none = List\n", output);
            StringAssert.Contains("noBottom = List\n", output);
            // The first triangle (100.5 to 103.5): 2 under it, not moved; down to 95; down to the ridge (90 at (0,0)).
            StringAssert.Contains("downBox = BoundingBox(MinPoint = Point(X = 0.000, Y = 0.000, Z = 98.500), MaxPoint = Point(X = 10.000, Y = 10.000, Z = 103.500))", output);
            StringAssert.Contains("levelBox = BoundingBox(MinPoint = Point(X = 0.000, Y = 0.000, Z = 95.000), MaxPoint = Point(X = 10.000, Y = 10.000, Z = 103.500))", output);
            StringAssert.Contains("betweenBox = BoundingBox(MinPoint = Point(X = 0.000, Y = 0.000, Z = 90.000), MaxPoint = Point(X = 10.000, Y = 10.000, Z = 103.500))", output);
            // A positive depth to a file: the file keeps the solids where they were made, under the surface.
            StringAssert.Contains("filed = List\n", output);
            JToken first = JObject.Parse(File.ReadAllText("/tmp/tin_solids_up.dwg"))["objects"].First(o => (string)o["type"] == "Solid3d");
            Assert.AreEqual(new[] { 0, 0, 100.5, 10, 0, 102.5, 10, 10, 103.5, 0, 0, 98.5, 10, 0, 100.5, 10, 10, 101.5 }, first["corners"].SelectMany(c => c.Values<double>()).ToArray());
        }

        [Test]
        public void Breaklines_ProximityJoinsNearestSurfacePointsAndWallDropsToItsLowestElevation()
        {
            string output = GraphTests.RunGraph("tin.json", "tinbreaklines.graph", "");

            // No point is added at the line's own ends; the surface follows the line from (0,10,91) to (20,0,90):
            // where the triangulation splits it, y = 10 - x / 2 and z = 91 - x / 20.
            double[][] joined = Watched(output, "joinedPoints");
            Assert.That(joined.Any(p => p[0] == 1 || p[0] == 19), Is.False);
            var along = joined.Where(p => p[0] > 0 && p[0] < 20 && Math.Abs(p[1] - (10 - p[0] / 2)) < 1e-3).ToList();
            Assert.That(along, Is.Not.Empty);
            Assert.That(along.All(p => Math.Abs(p[2] - (91 - p[0] / 20)) < 1e-3));
            // The wall's top follows its line (100 to 108, 21.5 long: a point every third); its foot, at the
            // line's lowest elevation 100, lies 0.01 to the right (y 14.99).
            double[][] walled = Watched(output, "walledPoints");
            Assert.That(walled.Any(p => p[0] == 20 && p[1] == 15 && p[2] == 108));
            Assert.That(walled.Any(p => Math.Abs(p[0] - 6.667) < 1e-9 && p[1] == 15 && Math.Abs(p[2] - 102.667) < 1e-9));
            Assert.That(new[] { 0.0, 20 }.All(x => walled.Any(p => p[0] == x && p[1] == 14.99 && p[2] == 100)));
        }
    }
}
