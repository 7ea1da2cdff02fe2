/*
 * Each test runs one graph on a drawing through GraphTests.RunGraph and checks fragments of the
 * text it returns. That text holds the graph's named results, such as "x = 1" or "notAnArc =
 * null", and, when a list command is sent, the host's listing of what the drawing holds after the
 * run. Run strips carriage returns so that the expected strings, written with bare line feeds,
 * match however the host ends its lines. Each assert looks for one fragment anywhere in the
 * output, so fragments only have to appear in order where one string spans several results or
 * listed properties.
 */
using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>
    /// The AutoCAD nodes in Dynamo graphs run by the host program on Graphs/autocad.json: what the
    /// nodes return, and what they wrote into the drawing as the host lists it.
    /// </summary>
    public class AutoCADNodesTests
    {
        /// <summary>
        /// Only a null list sends no command; any other value is sent as "LIST " plus the value and
        /// a newline. For example "MText" gives "LIST MText\n", and the empty string that the arcs
        /// and legend tests pass still gives "LIST " followed by nothing. The drawing is
        /// autocad.json unless another is passed, as the plot style test does with document.json.
        /// </summary>
        private static string Run(string graph, string list, string drawing = "autocad.json") =>
            GraphTests.RunGraph(drawing, graph, list == null ? "" : "LIST " + list + "\n").Replace("\r", "");

        [Test]
        public void ArcsAndPoints_MadeInABlockAndReadFromTheirGeometry()
        {
            string output = Run("arcs.graph", "");

            StringAssert.Contains("geometry = Arc(Normal = Vector(X = 0.000, Y = 0.000, Z = -1.000, Length = 1.000), CenterPoint = Point(X = 5.000, Y = 0.000, Z = 0.000), Radius = 5.000, StartAngle = 180.000, SweepAngle = 126.870)", output);
            StringAssert.Contains("in block Etichetta\n  Center = (5,0,0)\n  Radius = 5\n  Normal = (0,0,-1)", output);
            StringAssert.Contains("drawn = Arc(Geometry=Arc(Normal = Vector(X = 0.000, Y = 0.000, Z = 1.000, Length = 1.000), CenterPoint = Point(X = 10.000, Y = 20.000, Z = 0.000), Radius = 5.000, StartAngle = 0.000, SweepAngle = 90.000))", output);
            // A node given an object that is not an arc returns null instead of stopping the
            // graph; the other "not" results below follow the same rule.
            StringAssert.Contains("notAnArc = null", output);
            StringAssert.Contains("x = 1\nz = 3\n", output);
            StringAssert.Contains("madeGeometry = Point(X = 4.000, Y = 5.000, Z = 6.000)", output);
            // The point entity is written at the geometry's coordinates on the Punti layer, as the
            // host's listing shows.
            StringAssert.Contains("  Position = (4,5,6)\n  Layer = Punti", output);
        }

        [Test]
        public void MultilineText_AtAPointFromATextAndWrapped()
        {
            string output = Run("mtext.graph", "MText");

            StringAssert.Contains("noteLayer = Note", output);
            StringAssert.Contains("wrappedBox = BoundingBox(MinPoint = Point(X = 7.000, Y = 8.000, Z = 0.000)", output);
            StringAssert.Contains("notMText = null", output);
            // The listing gives rotation in radians: 1.570796 is 90 degrees and 0.523599 is 30
            // degrees.
            StringAssert.Contains("Contents = Curva pericolosa\n  Location = (2,3,0)\n  TextHeight = 2.5\n  Rotation = 1.570796", output);
            StringAssert.Contains("Contents = Via Roma\n  Location = (5,5,0)\n  TextHeight = 2\n  Rotation = 0.523599", output);
        }

        [Test]
        public void Hatches_MadeFromCurvesAndTheDrawingsLoopsReadClosed()
        {
            string output = Run("hatch.graph", "Hatch");

            // These values come back as the graph set them, the rotation in degrees.
            StringAssert.Contains("pattern = ANSI31\nscale = 2\nrotation = 45\n", output);
            // The loop read back is closed from its last vertex to its first.
            StringAssert.Contains("closed = true\nperimeter = 45.707963267949", output);
            StringAssert.Contains("PatternName = ANSI37", output);
            // The listing gives the same kind of angle in radians, so 0.523599 is a hatch turned
            // 30 degrees.
            StringAssert.Contains("PatternScale = 0.5\n  PatternAngle = 0.523599", output);
            StringAssert.Contains("Layer = Campiture", output);
            // The vertex list repeats its first vertex at the end, closing the 20 by 10 rectangle
            // back at (0,0).
            StringAssert.Contains("Loop 0: (0,0) (20,0) (20,10) (0,10) (0,0)", output);
        }

        [Test]
        public void Multileaders_WithBlockAttributesTextAndMText()
        {
            string output = Run("mleader.graph", "MLeader");

            StringAssert.Contains("textBox = BoundingBox(MinPoint = Point(X = 10.000, Y = 10.000, Z = 0.000)", output);
            // The block's attribute of the tag, matched whatever its case, takes the text.
            StringAssert.Contains("BlockPosition = (10,10,0)", output);
            // Each attribute sits at its own position around the block at (10,10,0): NOME one unit
            // above it, CODICE one unit below it.
            StringAssert.Contains("Leader line: (10,0,0)\n  Attribute NOME = Via Verdi at (10,11,0)\n  Attribute CODICE = C0 at (10,9,0)", output);
            StringAssert.Contains("Contents = Strada 2\n    Location = (10,10,0)\n    TextHeight = 2.5\n    Rotation = 0\n    BackgroundFill = True\n    UseBackgroundColor = True", output);
            StringAssert.Contains("Contents = Nota", output);
            StringAssert.Contains("Contents = AcDbLine 2C\n    Location = (15,10,0)\n    TextHeight = 2", output);
            StringAssert.Contains("UseBackgroundColor = False\n    BackgroundFillColor = 1", output);
            StringAssert.Contains("BackgroundFillColor = Red", output);
            StringAssert.Contains("Attribute NOME = ? at (5,11,0)\n  Attribute CODICE = C7 at (5,9,0)", output);
            // Reading an existing leader back gives it as a leader, while the node given any other
            // object gives null.
            StringAssert.Contains("again = MLeader\nnotALeader = null", output);
        }

        [Test]
        public void Tables_FromDataWithCellsSizesColoursBordersRowsAndColumns()
        {
            string output = Run("table.graph", "Table");

            StringAssert.Contains("  [3] List\n    [0] Via Roma\n    [1] 120.5\n  [4] List\n    [0] Via Verdi\n    [1] 80\n", output);
            // The width is the sum of the column widths, 20 + 12 + 20 = 52, and the height is the
            // sum of the row heights, 3 + 4 + 4 + 2 + 2 = 15, matching the five rows in the
            // listing.
            StringAssert.Contains("size = 5\nwidth = 52\nheight = 15\nstyle = Ridotto", output);
            StringAssert.Contains("Column widths: 20 | 12 | 20; row heights: 3 | 4 | 4 | 2 | 2", output);
            // The empty middle cell of the header row shows as nothing between the bars; cell 0
            // carries its alignment, colours and top and bottom borders.
            StringAssert.Contains("Row 0: Strada |  | Lunghezza\n    Cell 0: MiddleLeft, content 255,0,0, background 0,128,0, top 255,0,0 LineWeight035 Double, bottom 255,0,0 LineWeight035 Double", output);
            // A cell holding an object's id gives that object back.
            StringAssert.Contains("linkedData = List\n  [0] List\n    [0] Tratto\n    [1] Raggio\n  [1] List\n    [0] Object(Handle = 2A)\n    [1] 150", output);
            // The table has five rows, indexed 0 to 4, so row 5 is outside it: the node returns
            // null and the exception becomes the warning.
            StringAssert.Contains("outside = null (Warning: Exception: One of the indices is out of bound: 5, 0)", output);
        }

        [Test]
        public void Legends_FromModelSpaceAndOwnItemsDrawn()
        {
            string output = Run("legend.graph", "");

            // The test expects the items in this order, with Strade twice and each text led by a
            // space.
            StringAssert.Contains("items = List\n  [0] LegendItem(Text= Punti)\n  [1] LegendItem(Text= Strade)\n  [2] LegendItem(Text= Strade)\n  [3] LegendItem(Text= Tabelle)\n  [4] LegendItem(Text= Testi)", output);
            StringAssert.Contains("StartPoint = (100,-8,0)\n  EndPoint = (104,-8,0)\n  Length = 4\n  Closed = False\n  Layer = Strade\n  Color = BYLAYER\n  Linetype = DASHED\n  LinetypeScale = 2", output);
            StringAssert.Contains("Contents = Testi\n  Location = (106,-11.5,0)\n  TextHeight = 1\n  Rotation = 0\n  BackgroundFill = False\n  UseBackgroundColor = False\n  Layer = Legenda", output);
            // The legend made from the graph's own items starts at (200,0,0) with its title, and
            // its sample line for Fossi runs 10 long.
            StringAssert.Contains("Contents = Legend\n  Location = (200,0,0)\n  TextHeight = 2", output);
            StringAssert.Contains("StartPoint = (200,-6,0)\n  EndPoint = (210,-6,0)\n  Length = 10\n  Closed = False\n  Layer = Fossi\n  Color = BYLAYER\n  Linetype = DASHED\n  LinetypeScale = 0.5", output);
        }

        [Test]
        public void Layers_MadeColouredAndTheirStatesSetAndRead()
        {
            string output = Run("layers.graph", "LayerTableRecord");

            StringAssert.Contains("isHidden = true", output);
            StringAssert.Contains("isPlottable = false", output);
            StringAssert.Contains("isReconciled = true", output);
            StringAssert.Contains("transparency = 50\n", output);
            StringAssert.Contains("plotStyle = Tratteggio", output);
            StringAssert.Contains("isLocked = true\nroadsUsed = true\nditchesUsed = false", output);
            // The current layer is neither frozen nor locked.
            StringAssert.Contains("zeroIsLocked = false", output);
            StringAssert.Contains("Color = 7\n  IsOff = False\n  IsFrozen = False", output);
            StringAssert.Contains("Color = 0,128,0\n  IsOff = False\n  IsFrozen = False\n  IsHidden = False\n  IsLocked = True", output);
            // One layer is off, frozen and hidden all at once, is listed as unused, and keeps the
            // plot style and transparency set on it.
            StringAssert.Contains("Color = 0,0,255\n  IsOff = True\n  IsFrozen = True\n  IsHidden = True\n  IsLocked = False\n  IsPlottable = False\n  IsReconciled = True\n  IsUsed = False\n  PlotStyleName = Tratteggio\n  Transparency = alpha 127\n  Name = Fossi", output);
        }

        [Test]
        public void Rules_DefaultsNamesThatDoNotParseIndicesOutsideAndMissingTag()
        {
            string output = Run("rules.graph", "Table");

            // Defaults: a table's alignment, a hatch's pattern.
            StringAssert.Contains("Column widths: 0.25; row heights: 0.05\n  Row 0: a\n    Cell 0: MiddleCenter,", output);
            StringAssert.Contains("pattern = ANSI31", output);
            // An alignment, line weight or line style that does not parse keeps its default.
            StringAssert.Contains("Row 0: b\n    Cell 0: MiddleCenter, content , background , top 255,0,0 ByBlock Single hidden", output);
            StringAssert.Contains("rowOutside = null (Warning: Exception: Index is out of bound: 3)", output);
            // A leader with block content and no tag is not made.
            StringAssert.Contains("noTag = null", output);
            StringAssert.Contains("notAHatch = null", output);
        }

        [Test]
        public void PlotStyles_ByNameRefusedWhereTheyGoByColour()
        {
            // The same graph runs on two drawings. On document.json, where plot styles go by
            // colour, setting a layer's plot style by name fails: the node returns null with the
            // reason as a warning, and the layer keeps Normal. On the default drawing the layer
            // takes Tratteggio.
            StringAssert.Contains("styled = null (Warning: Exception: The Document plot style mode is color dependent)\nplotStyle = Normal", Run("plotstyle.graph", null, "document.json"));
            StringAssert.Contains("styled = Layer(Name = 0)\nplotStyle = Tratteggio", Run("plotstyle.graph", null));
        }
    }
}
