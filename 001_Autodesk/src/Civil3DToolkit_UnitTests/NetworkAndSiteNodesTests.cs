using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The Civil nodes of feature lines, parcels, pipe and pressure networks, profile views, sections, PVIs and sight distance in graphs run by the host program.</summary>
    public class NetworkAndSiteNodesTests
    {
        [Test]
        public void FeatureLine_DrawnOnSiteGradedFromSurfaceEditedAndFoundByName()
        {
            string output = GraphTests.RunGraph("featurelines.json", "featurelines.graph", "LIST FeatureLine\n");

            // The surface is the plane z = 100 + x / 20; the line is raised 1 above it.
            StringAssert.Contains("[0] Point(X = 10.000, Y = 10.000, Z = 101.500)", output);
            StringAssert.Contains("[2] Point(X = 90.000, Y = 60.000, Z = 105.500)", output);
            StringAssert.Contains("gradeIn = 0.05", output);
            StringAssert.Contains("along = 130", output);
            // The frame 40 along the first side follows its grade of 0.05.
            StringAssert.Contains("frame = CoordinateSystem(Origin = Point(X = 50.000, Y = 10.000, Z = 103.500), XAxis = Vector(X = 0.000, Y = -1.000, Z = 0.000, Length = 1.000), YAxis = Vector(X = 0.999, Y = 0.000, Z = 0.050,", output);
            StringAssert.Contains("found = FeatureLine(Name=Ciglio)", output);
            // A second line of the same name takes a suffix; both stay on the site and layer.
            StringAssert.Contains("again = FeatureLine(Name=Ciglio (1))", output);
            StringAssert.Contains("Points: (10,10,110) (50,10,0) (90,10,105.5) (90,60,105.5)", output);
            StringAssert.IsMatch(@"Name = Ciglio \(1\)\n  StyleName = Standard\n  SiteId = 30\n", output);
        }

        [Test]
        public void Parcel_AreaAndUserDefinedPropertiesReadAndWrittenThroughTheComObjects()
        {
            string output = GraphTests.RunGraph("parcels.json", "parcels.graph", "LIST Parcel\n");

            // 40 x 25, plus the segment of a 90° arc on a chord of 40 (radius 28.28): 1000 + 400 (pi/2 - 1).
            StringAssert.Contains("area = 1228.318530", output);
            StringAssert.Contains("[0] PolyCurve(NumberOfCurves = 4)", output);
            StringAssert.IsMatch(@"Perimeter : 134\.4288.*\n  Catasto_Foglio : 12\n  Catasto_Mappale : null\n  Urbanistica_Zona : C2\n", output);
            // The property is found whatever its case, and the value written is kept in the drawing.
            StringAssert.Contains("mappale = 128", output);
            StringAssert.Contains("User-defined: Foglio = 12, Zona = C2, Mappale = 128", output);
        }

        [Test]
        public void GravityNetwork_CatalogueConnectionsSizesInvertsAndMoves()
        {
            string output = GraphTests.RunGraph("pipes.json", "pipes.graph", "LIST Pipe\nLIST Structure\n");

            StringAssert.Contains("slope = -0.0100000", output);
            StringAssert.IsMatch(@"pipesAtP2 = List\n  \[0\] Pipe\(Name=T1\)\n  \[1\] Pipe\(Name=T2\)\n", output);
            // Of 1.0 and 1.5, the inner diameter closest to 1.4 is 1.5.
            StringAssert.Contains("closestSize = Pozzetto 1500", output);
            // The centre line sits half the inner height (0.2) above the invert; at slope 1 % the
            // wall is 0.2 / cos(atan 0.01) = 0.20001 below the axis, lower than the plain invert.
            StringAssert.Contains("invert = 98.9", output);
            StringAssert.Contains("actual = 98.89999", output);
            StringAssert.Contains("at = Point(X = 40.000, Y = 30.000, Z = 98.500)", output);
            StringAssert.IsMatch(@"StartPoint = \(0,0,99\.1\)\n  EndPoint = \(40,0,98\.7\)", output);
            StringAssert.Contains("RefSurfaceName = Terreno\n  RefAlignmentName = Collettore", output);
            StringAssert.Contains("StartPoint = (80,40,98.3)", output);
            StringAssert.IsMatch(@"EndStructureId = 58\n", output);
            StringAssert.IsMatch(@"Structure handle 51\n(  .*\n)*?  RimElevation = 102\.3\n", output);
            StringAssert.IsMatch(@"Structure handle 52\n(  .*\n)*?  PartSizeName = Pozzetto 1500\n", output);
        }

        [Test]
        public void PressureNetwork_PipesAndFittingFetchedByHandleReadAndMoved()
        {
            string output = GraphTests.RunGraph("pressure.json", "pressure.graph", "LIST PressurePipe\nLIST PressureFitting\n");

            StringAssert.Contains("startFitting = Tee 1\nendFitting = Gomito 1", output);
            StringAssert.Contains("startElevation = 100\nendElevation = 100.5\nslope = 0.01\n", output);
            // 0.1 / cos(atan 0.01) below the axis: 0.100005.
            StringAssert.Contains("actual = 99.899995", output);
            StringAssert.Contains("linear = true\nbentLinear = false", output);
            StringAssert.Contains("CenterPoint = Point(X = 50.000, Y = 20.000, Z = 0.000), Radius = 20.000, StartAngle = 270.000, SweepAngle = 90.000", output);
            StringAssert.Contains("bentLength = 31.41592", output);
            StringAssert.Contains("movedLength = 50.99019", output);
            StringAssert.Contains("EndPoint = (50,10,100.5)", output);
            StringAssert.Contains("Location = (50,10,100.5)", output);
        }

        [Test]
        public void ProfileView_FoundInBlockMeasuredCreatedAndNarrowed()
        {
            string output = GraphTests.RunGraph("profileviews.json", "profileviews.graph", "LIST ProfileView\n");

            StringAssert.Contains("alignment = Alignment(Name = Asse 1)\nstart = 0\nend = 150\n", output);
            // The graph spans stations 0-150 and elevations 95-115 from its origin (1000, 1800).
            StringAssert.Contains("low = Point(X = 1000.000, Y = 1800.000, Z = 0.000)\nside = 20\nlength = 150\n", output);
            StringAssert.Contains("Station : 60\n  Elevation : 107.5", output);
            StringAssert.Contains("created = ProfileView(Name=Asse 1 - Tratto, Alignment=Asse 1)", output);
            StringAssert.Contains("first = 20\nlast = 80\n", output);
            StringAssert.Contains("narrowedLength = 60", output);
            StringAssert.IsMatch(@"Name = Asse 1 - Tratto\n  AlignmentId = 32\n  Location = \(1000,1700,0\)\n(  .*\n)*?  StationStart = 20\n(  .*\n)*?  StationEnd = 80\n", output);
        }

        [Test]
        public void SectionView_StationCoordinatesAndCorridorSectionGeometry()
        {
            string output = GraphTests.RunGraph("sections.json", "sections.graph", "");

            StringAssert.Contains("station = 40\nalignment = Alignment(Name = Asse)", output);
            StringAssert.Contains("low = Point(X = 490.000, Y = 0.000, Z = 0.000)", output);
            StringAssert.Contains("Offset : 6\n  Elevation : 49.5", output);
            // Station 40 of the north-bound alignment from (100, 200); offsets run east.
            StringAssert.Contains("project = CoordinateSystem(Origin = Point(X = 100.000, Y = 240.000, Z = 0.000), XAxis = Vector(X = 1.000, Y = 0.000", output);
            StringAssert.Contains("kind = Corridor", output);
            // Each link keeps its last point: three points, two segments.
            StringAssert.Contains("geometry = List\n  [0] PolyCurve(NumberOfCurves = 2)\n  [1] PolyCurve(NumberOfCurves = 2)\n", output);
            StringAssert.Contains("rightEnd = Point(X = 4.500, Y = 49.890, Z = 0.000)", output);
            StringAssert.Contains("source = Corridor(Name = Strada)", output);
        }

        [Test]
        public void Pvi_ProfilePointsWrappedReadAndRaised()
        {
            string output = GraphTests.RunGraph("pvis.json", "pvis.graph", "LIST Profile\n");

            StringAssert.Contains("[1] PVI(Station=150.000, Elevation=103.000, Type=Curve, GradeIn=0.020, Gradeout=-0.015)", output);
            StringAssert.Contains("gradeIn = 0.02\ngradeOut = -0.015\ntype = Curve\n", output);
            StringAssert.Contains("parameters = Dictionary\n  Station : 150\n  Elevation : 103\n", output);
            // Raised to 104, the grades become 4 / 150 and -3.25 / 150, and the crest curve's middle
            // drops (0.026667 + 0.021667) * 80 / 8 below it.
            StringAssert.Contains("[1] PVI(Station=150.000, Elevation=104.000, Type=Curve, GradeIn=0.027, Gradeout=-0.022)", output);
            StringAssert.Contains("middle = 103.51666", output);
            StringAssert.Contains("Station = 150\n      Elevation = 104\n", output);
            StringAssert.Contains("raised = PVI(Station=150.000, Elevation=104.000, Type=Curve, GradeIn=0.027, Gradeout=-0.022)", output);
        }

        [Test]
        public void SightDistance_BankHidesTargetsGroundBeyondTargetsDoesNot()
        {
            string output = GraphTests.RunGraph("sight.json", "sight.graph", "");

            // The ground is met 97.9 from each eye, past the target at 95.9 but within the 100 asked
            // for: only the bank, nearer than the first two targets, hides anything.
            StringAssert.IsMatch(@"VisibleLines : List\n(    \[\d\] Line.*\n){3}  ObstructedLines : List\n(    \[\d\] Line.*\n){2}  ObstructedEyePath", output);
            StringAssert.Contains("[0] Line(StartPoint = Point(X = 84.147, Y = 45.970, Z = 101.000), EndPoint = Point(X = 90.930, Y = 141.615, Z = 100.020)", output);
            StringAssert.Contains("ObstructedEyePath : List\n    [0] Point(X = 0.000, Y = 0.000, Z = 101.000)\n    [1] Point(X = 47.943, Y = 12.242, Z = 101.000)\n", output);
            StringAssert.Contains("EyePath : PolyCurve(NumberOfCurves = 6)", output);
        }
    }
}
