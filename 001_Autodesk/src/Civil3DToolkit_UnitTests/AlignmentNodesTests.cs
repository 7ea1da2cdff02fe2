using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>Civil alignment, profile and superelevation nodes in Dynamo graphs run by the host program on drawings of the test's own.</summary>
    public class AlignmentNodesTests
    {
        [Test]
        public void AlignmentQueries_ComputedFromTheChainItsEquationsAndOffsetAlignment()
        {
            string output = GraphTests.RunGraph("alignments.json", "alignments.graph", "").Replace("\r", "");

            // Station 150 lies a quarter radian into the arc of radius 200 about (1100, 2200); 5 to the right is radius 205.
            StringAssert.IsMatch(@"bearing = Dictionary\n  Easting : 1150\.717\d*\n  Northing : 2001\.372\d*\n  Bearing : 14\.323\d*\n", output);
            StringAssert.IsMatch(@"Offset : -10\n  Elevation : 7\n  OutOfRange : false\n", output);
            StringAssert.Contains("[0] Point(X = 1151.068, Y = 2000.000, Z = 0.000)", output);
            StringAssert.Contains("subAt = List\n  [0] AlignmentSubEntity(Type=Arc, StartStation=100.000, EndStation=200.000)", output);
            StringAssert.Contains("Ahead : List\n    [0] 1000\n", output);
            StringAssert.Contains("CenterPoint = Point(X = 1100.000, Y = 2200.000, Z = 0.000), Radius = 200.000, StartAngle = 270.000, SweepAngle = 28.648", output);
            StringAssert.Contains("offsets = List\n  [0] Alignment(Name = Asse A - sx)", output);
            StringAssert.Contains("Side : Left\n", output);
        }

        [Test]
        public void AlignmentEditing_CreatedFromPolylineAndEmptyProfilesAddedReversedWithMirroredProfile()
        {
            string output = GraphTests.RunGraph("alignmentedit.json", "alignmentedit.graph", "LIST Asse C\nLIST Binario\nLIST Terreno B\nLIST Progetto B_Reverse\nLIST Asse B\n").Replace("\r", "");

            // The right angle at (600, 0) takes a curve of the drawing's radius 20: each tangent 20 shorter, a quarter circle between.
            StringAssert.IsMatch(@"fromPolylineLength = 191\.4159\d*\n", output);
            StringAssert.Contains("Radius = 20\n      Clockwise = False\n      CenterPoint = (580,20)\n", output);
            StringAssert.Contains("StyleName = Asse di progetto\n  Layer = Assi\n", output);
            StringAssert.Contains("AlignmentType = Rail (5)\n", output);
            // Sampled from the plane z = 5 + 35 (y + 100) / 300 along y = 0.
            StringAssert.Contains("ProfileType = EG (0)", output);
            StringAssert.Contains("StartElevation = 16.666667\n", output);
            StringAssert.IsMatch(@"Name = Terreno B\n(  .*\n)*?  StyleName = Progetto\n  Layer = Profili\n", output);
            // The asymmetric crest at 80 (20 before, 40 after) mirrors to 120 with 40 before and 20 after.
            StringAssert.Contains("AsymmetricLength1 = 40\n      AsymmetricLength2 = 20\n      CurveType = Crest (770)\n      PVIStation = 120\n", output);
            StringAssert.IsMatch(@"Name = Progetto B_Reverse\n(  .*\n)*?  StyleName = Progetto\n  Layer = Profili\n", output);
            // The reversed alignment starts where it ended.
            StringAssert.Contains("StartPoint = (191.821681955931,-36.2130207414263)", output);
        }

        [Test]
        public void SampleLines_AddedAcrossTheAlignmentInGroupsAndListedByGroup()
        {
            string output = GraphTests.RunGraph("samplelines.json", "samplelines.graph", "LIST SL-1\n").Replace("\r", "");

            StringAssert.Contains("first = true\nsecond = true\nrepeated = false\nother = true\n", output);
            StringAssert.IsMatch(@"all = Dictionary\n  Sezioni : List\n    \[0\] 40(\.0+\d*)?\n    \[1\] 80(\.0+\d*)?\n  Verifica : List\n    \[0\] 99\.99", output);
            StringAssert.IsMatch(@"named = List\n  \[0\] 40(\.0+\d*)?\n  \[1\] 80", output);
            // Heading north from (100, 100): 10 to the left (west) and 15 to the right at station 40, in the drawing's style.
            StringAssert.Contains("X = 90\n      Y = 140\n    - Point2d\n      X = 115\n      Y = 140\n  Name = SL-1\n", output);
            StringAssert.Contains("StyleName = Sezione\n", output);
        }

        [Test]
        public void SuperelevationAndCant_ReadAddedFromGeometryRemovedAndInterpolated()
        {
            string output = GraphTests.RunGraph("superelevation.json", "superelevation.graph", "LIST Binario R\n").Replace("\r", "");

            // Halfway through the spiral the cross slope runs from -2.5 % to 7 %.
            StringAssert.Contains("RightOutShoulderCrossSlope : 0.0225\n", output);
            StringAssert.Contains("addedStation = 20\naddedType = BeginNormalCrown\n", output);
            // The drawing's two, one added by hand, six at the arc's ends and two at each spiral's; one removed again.
            StringAssert.IsMatch(@"data = List\n(  \[\d+\] .*\n){13}atStation", output);
            StringAssert.IsMatch(@"after = List\n(  \[\d+\] .*\n){12}curves", output);
            // At 140 the drawing's own comes before the three added there from the geometry.
            StringAssert.Contains("atStationType = BeginSuper\natStationRegion = None\n", output);
            StringAssert.Contains("pvStation = 190\n", output);
            StringAssert.Contains("Station = 101\n      StationType = EndNormalCrown (9)", output);
            StringAssert.DoesNotContain("Station = 20\n      StationType = BeginNormalCrown", output);
            // Cant halfway up the run-out: half the full cant, turned about the track centre.
            StringAssert.IsMatch(@"LeftRailElevationDifference : 0\.025\n  RightRailElevationDifference : -0\.025\n  AppliedCANT : 0\.05\n  Rotation : -1\.91", output);
        }

        [Test]
        public void Assemblies_SubassembliesAttachedImportedFromTheCatalogueAndTheirParametersSet()
        {
            string output = GraphTests.RunGraph("assemblies.json", "assemblies.graph", "LIST Cunetta destra\n", "it_IT.UTF-8").Replace("\r", "");

            StringAssert.Contains("made = Assembly(Name=Rampa)\n", output);
            StringAssert.Contains("Group : AssemblyGroup(Name=Destra)\n  Subassembly : Subassembly(Name=Corsia)\n", output);
            StringAssert.Contains("laneSide = Right\n", output);
            // The catalogue names its parameters (Width) apart from their display names (Larghezza); its decimal
            // points are read as such under a locale that writes a decimal comma.
            StringAssert.Contains("width = 0.5\nside = 1\n", output);
            StringAssert.Contains("newWidth = 0.8\n", output);
            StringAssert.Contains("widthType = Distance\n", output);
            StringAssert.Contains("members = List\n  [0] Subassembly(Name=Corsia)\n  [1] Subassembly(Name=Cunetta destra)\n", output);
            StringAssert.Contains("[1] SubassemblyPoint(Codes=ETW)\n", output);
            StringAssert.Contains("[0] SubassemblyLink(Codes=Top, Pave)\n", output);
            StringAssert.Contains("shapes = List\n  [0] SubassemblyShape(Codes=Pave1)\n", output);
            StringAssert.Contains("marginOffset = Vector(X = 7.500, Y = 0.000, Z = 0.000, Length = 7.500)\nmarginParent = Assembly(Name=Sezione tipo)\n", output);
            StringAssert.Contains("stock = Subassembly(Name=Marciapiede)\n", output);
            // The ditch hangs from the lane's outer edge with its catalogue values, the width as set.
            StringAssert.Contains("Origin = (3.5,-0.07,0)\n", output);
            StringAssert.Contains("Key = Width\n      DisplayName = Larghezza\n      Description = Larghezza del fondo\n      DisplayOrder = 0\n      Access = Input (0)\n      IsReadOnly = False\n      Value = 0.8\n", output);
        }

        [Test]
        public void Gis_FeaturesByTextAndSpatialFiltersReprojectedAndLatLongConverted()
        {
            string output = GraphTests.RunGraph("gis.json", "gis.graph", "").Replace("\r", "");

            StringAssert.Contains("layers = List\n  [0] MapLayer(Name=Pozzetti)\n  [1] MapLayer(Name=Lotti)\n", output);
            StringAssert.Contains("gullies = List\n  [0] MapFeature(Layer=Pozzetti, Properties=3)\ngully", output);
            StringAssert.Contains("[1] MapProperty(Name=TIPO, Value=Caditoia)\n  [2] MapProperty(Name=QUOTA, Value=12.5)\n", output);
            // 42 N 15 E lies on the central meridian of UTM zone 33 N.
            StringAssert.Contains("gullyGeometry = Point(X = 500000.000, Y = 4649776.225, Z = 0.000)", output);
            StringAssert.IsMatch(@"inBox = List\n(  \[\d\] MapFeature\(Layer=Pozzetti, Properties=3\)\n){2}centre", output);
            StringAssert.IsMatch(@"inCircle = List\n(  \[\d\] MapFeature\(Layer=Pozzetti, Properties=3\)\n){2}envelope", output);
            // The lot line passes below the box: only its envelope meets the box's.
            StringAssert.Contains("envelopeHits = List\n  [0] MapFeature(Layer=Lotti, Properties=1)\n", output);
            StringAssert.Contains("crossing = List\ndocument", output);
            StringAssert.IsMatch(@"xy = Dictionary\n  X : 500000\n  Y : 4649776\.22", output);
            StringAssert.IsMatch(@"latLong = Dictionary\n  Latitude : 42\.0020\d*\n  Longitude : 15\n", output);
        }
    }
}
