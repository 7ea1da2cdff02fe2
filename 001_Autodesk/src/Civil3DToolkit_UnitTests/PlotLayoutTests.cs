using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>
    /// The plot settings nodes on the host's plot devices and style tables (the host program's
    /// Data/Plotters.json) and Graphs/plotsettings.json's named plot styles; the layout and
    /// viewport nodes on Graphs/viewports.json's two paper-space layouts.
    /// </summary>
    public class PlotLayoutTests
    {
        [Test]
        public void PlotSettings_DevicesPaperSizesStyleTablesAndNamedStyles()
        {
            string output = GraphTests.RunGraph("plotsettings.json", "plotsettings.graph", "LIST Layout\n").Replace("\r", "");

            StringAssert.Contains("devices = List\n  [0] None\n  [1] DWG To PDF.pc3\n  [2] Plotter Ufficio A0.pc3\n", output);
            StringAssert.Contains("media = List\n  [0] ISO_A1\n  [1] ISO_A0\n  [2] ISO_expand_A0\n", output);
            // No device named: the paper sizes of the default configuration.
            StringAssert.Contains("defaultMedia = List\n  [0] ISO_A4\n  [1] ISO_A3\n", output);
            StringAssert.Contains("tables = List\n  [0] monochrome.ctb\n  [1] Grayscale.ctb\n  [2] monochrome.stb\n  [3] Strade.stb\n", output);
            StringAssert.Contains("names = List\n  [0] Normal\n  [1] Strade\n  [2] Tratteggio\n  [3] Schermo 50%\n", output);
            StringAssert.Contains("colorDependent = false\nset = false\n", output);
            // The settings reach the current layout, the model's.
            StringAssert.Contains("PlotConfigurationName = DWG To PDF.pc3\n  CanonicalMediaName = ISO_A1\n  CurrentStyleSheet = Strade.stb\n", output);
            StringAssert.Contains("unknown = null (Warning: Exception: eInvalidInput: Plotter A9.pc3)", output);
        }

        [Test]
        public void Layouts_ViewportsReadByPointAndTransformed()
        {
            string output = GraphTests.RunGraph("viewports.json", "viewports.graph", "LIST Polyline\n").Replace("\r", "");

            StringAssert.Contains("block = Block(Name = *Paper_Space)\nviewports = List\n  [0] Viewport\n  [1] Viewport\n", output);
            StringAssert.Contains("number = 3\ncenter = Point(X = 110.000, Y = 150.000, Z = 0.000)\nwidth = 180\nheight = 120\nscale = 0.5\nviewCenter = Point(X = 500.000, Y = 300.000, Z = 0.000)\nviewHeight = 240\n", output);
            StringAssert.Contains("outlineStart = Point(X = 20.000, Y = 90.000, Z = 0.000)\noutlineLength = 600\n", output);
            StringAssert.Contains("twist = 90\ntarget = Point(X = 1000.000, Y = 2000.000, Z = 0.000)\nclip = PolyCurve(NumberOfCurves = 5)\nclipLength = 626.27416997", output);
            // The clip pentagon offset 2 outwards stays closed, its closing side offset too.
            StringAssert.Contains("NumberOfVertices = 5\n  Closed = True\n  Elevation = 0\n  Normal = (0,0,1)\n  Length = 641.587878\n", output);
            StringAssert.Contains("Vertices: (238,48,0) (402,48,0) (402,170.828427124746,0) (320,252.828427124746,0) (238,170.828427124746,0)", output);
            // At scale 0.5 the axes are 0.5 long one way and 2 the other, and points go through them as the viewport shows them.
            StringAssert.Contains("toPaper = CoordinateSystem(Origin = Point(X = 1320.000, Y = -350.000, Z = 0.000), XAxis = Vector(X = 0.000, Y = 0.500, Z = 0.000, Length = 0.500), YAxis = Vector(X = -0.500, Y = 0.000, Z = 0.000, Length = 0.500)", output);
            StringAssert.Contains("toModel = CoordinateSystem(Origin = Point(X = 700.000, Y = 2640.000, Z = 0.000), XAxis = Vector(X = 0.000, Y = -2.000, Z = 0.000, Length = 2.000), YAxis = Vector(X = 2.000, Y = 0.000, Z = 0.000, Length = 2.000)", output);
            StringAssert.Contains("cornerInModel = Point(X = 320.000, Y = 180.000, Z = 0.000)\natCorner = Viewport\natCornerNumber = 3\n", output);
            StringAssert.Contains("detailInModel = Point(X = 940.000, Y = 1980.000, Z = 0.000)\ninsideThroughCS = Point(X = 940.000, Y = 1980.000, Z = 0.000)\nbackOnPaper = Point(X = 330.000, Y = 120.000, Z = 0.000)\nbyPoint = Viewport\nbyPointNumber = 2\n", output);
            // Inside the clipped viewport's extents but off its pentagon.
            StringAssert.Contains("nowhere = null\n", output);
            // A viewport clipped by a circle: its boundary, and a point in its square but off the circle left to the viewport under it.
            StringAssert.Contains("roundClip = PolyCurve(NumberOfCurves = 1)\nroundClipLength = 125.6637061", output);
            StringAssert.Contains("byCircleNumber = 3\noffCircle = Point(X = 45.000, Y = 45.000, Z = 0.000)\nbyBox = Viewport\nbyBoxNumber = 2", output);
            StringAssert.Contains("direction = Vector(X = 1.000, Y = -1.000, Z = 1.000, Length = 1.732)\nrenamed = Layout(Name=Sezioni)\nbyNewName = Layout(Name=Sezioni)\n", output);
            StringAssert.Contains("again = Layout(Name=Sezioni)", output);
        }

        [Test]
        public void Layouts_ModelOrATakenNameRefusedUnknownNameAndOtherObjects()
        {
            string output = GraphTests.RunGraph("viewports.json", "viewportrules.graph", "").Replace("\r", "");

            StringAssert.Contains("modelRenamed = null (Warning: Exception: eInvalidInput: the layout Model cannot be renamed)\nmodelName = Model\n", output);
            StringAssert.Contains("taken = null (Warning: Exception: eDuplicateRecordName: TAVOLA 1)\nsectionName = Tavola 2\nmissing = null\n", output);
            StringAssert.Contains("notALayout = null (Warning: InvalidCastException: Specified cast is not valid.)", output);
        }
    }
}
