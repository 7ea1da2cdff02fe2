using System.Text.RegularExpressions;
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The polyline nodes in a graph run by the host program on a drawing in UTM zone 33 N.</summary>
    public class PolylineGraphTests
    {
        [Test]
        public void Polylines_DrawnReadInLatLongOffsetAndTessellated()
        {
            string output = GraphTests.RunGraph("polylines.json", "polylines.graph", "LIST Polyline\nLIST Polyline3d\n");

            // The clockwise polycurve is drawn in its own direction.
            StringAssert.Contains("Vertices: (500000,4650000,0) (500100,4650000,0) (500100,4649950,0)", output);
            // x = 500000 lies on the zone's central meridian (15° E); y = 4650000 is 42.002° N.
            StringAssert.IsMatch(@"Latitude : List\n    \[0\] 42\.0020\d*\n", output);
            StringAssert.IsMatch(@"Longitude : List\n    \[0\] 15\n    \[1\] 15\.0012\d*\n", output);
            StringAssert.Contains("Vertices: (500000,4649995,0) (500095,4649995,0) (500095,4649950,0)", output);
            // The line and the half circle of radius 10 offset by -2: the arc about the same centre with radius 8, 10 + 8π long, on the source's layer.
            string offset = Regex.Match(output, @"hookOffsets = List\n  \[0\] Polyline\(Handle = (\w+)\)").Groups[1].Value;
            StringAssert.IsMatch(@"Polyline handle " + offset + @"\n(  .*\n)*?  Length = 35\.1327\d*\n(  .*\n)*?  EndPoint = \(10,18,0\)\n  Layer = Strade\n", output);
            StringAssert.Contains("Vertices: (0,2,0) (10,2,0)1 (10,18,0)", output);
            // The 3d polycurve: its line and arc plain, then the arc cut into chords of midordinate 0.5 (five inner points).
            StringAssert.Contains("Vertices: (0,0,0) (20,0,2) (20,20,4)", output);
            string handle = Regex.Match(output, @"tessellated = Polyline3D\(Handle = (\w+)\)").Groups[1].Value;
            Match tessellated = Regex.Match(output, @"Polyline3d handle " + handle + @"\n(?:  .*\n)*?  Vertices: (.*)\n");
            Assert.AreEqual(9, Regex.Matches(tessellated.Groups[1].Value, @"\(").Count, tessellated.Value);
            StringAssert.Contains("(30,10,3)", tessellated.Groups[1].Value);
            StringAssert.IsMatch(@"tessellatedVertices = Dictionary\n  Points : List\n(    .*\n){8}  Latitude", output);
        }
    }
}
