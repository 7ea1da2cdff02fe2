using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The rules and error paths of the Civil alignment, sample line, superelevation, assembly and GIS nodes, in graphs run by the host program.</summary>
    public class AlignmentNodesRulesTests
    {
        private static string Run(string drawing, string graph, string input = "") => GraphTests.RunGraph(drawing, graph, input).Replace("\r", "");

        [Test]
        public void AlignmentQueries_OffTheAlignmentOnAStraightByLayerAndInStationFormats()
        {
            string output = Run("alignments.json", "rules_alignments.graph");

            // Station 400 lies past the end (280): no point, no radius, no sub-entities.
            StringAssert.Contains("offBearing = Dictionary\n  Easting : NaN\n  Northing : NaN\n  Bearing : NaN\n", output);
            StringAssert.Contains("offRadius = Dictionary\n  Radius : 0\n  Direction : 0\noffSubs = List\nanyLayer", output);
            // A line has no radius; the arc of radius 200 turns left: its direction at the middle crossed with that at the start points down.
            StringAssert.Contains("onLine = Dictionary\n  Radius : Infinity\n  Direction : 0\n", output);
            StringAssert.Contains("onArc = Dictionary\n  Radius : 200\n  Direction : -1\n", output);
            // An empty layer keeps all three exploded entities; a layer the alignment is not on keeps none.
            StringAssert.IsMatch(@"anyLayer = List\n(  \[\d\] List\n    \[0\] .*\n){3}otherLayer = List\nnotOffset", output);
            StringAssert.Contains("ParentAlignment : null\n  Regions : List\n  Side : \n", output);
            // "M" in any case is metric, three digits after the separator; anything else two, the separator replaced.
            StringAssert.Contains("metric = 1+234.500M\nimperial = 12 34.50ft\n", output);
        }

        [Test]
        public void AlignmentEditing_TakenNamesBadTypeAndReversalWithCurvesOrWithoutProfiles()
        {
            string output = Run("rules_edit.json", "rules_edit.graph", "LIST Rossa_Reverse\nLIST Asse N\n");

            // A name already taken gives that alignment back as it is: no rail alignment is made.
            StringAssert.Contains("samePlaceholder = Alignment(Name = Asse N)\n", output);
            StringAssert.DoesNotContain("Rail (5)", output);
            StringAssert.Contains("badType = null (Warning: Exception: alignmentType must be an integer between 1 and 5.)", output);
            // The profile it has already is given back; only the reversal adds one, and none for the alignment without profiles.
            StringAssert.Contains("sameProfile = Profile(Name = Rossa)\n", output);
            // A style the drawing lacks is refused: no profile.
            StringAssert.Contains("unknownStyle = null\n", output);
            // With no radius in the drawing the curve takes the host's 100: tangents of 200 each lose 100, a quarter circle joins them.
            StringAssert.IsMatch(@"curvedLength = 357\.0796\d*\n", output);
            StringAssert.Contains("straightLength = 400\n", output);
            StringAssert.Contains("profilesOfR = List\n  [0] Profile(Name = Rossa)\n  [1] Profile(Name = Rossa_Reverse)\nprofilesOfN = List\n", output);
            // On stations 0 to 100 the circular sag of radius 300 at 70 mirrors to 30, the crest of length 20 at 40 to 60,
            // and the first grade of 0.1 up from 10 becomes the last, down to 10.
            StringAssert.Contains("Radius = 300\n      CurveType = Sag (771)\n      PVIStation = 30\n      PVIElevation = 12\n", output);
            StringAssert.IsMatch(@"CurveType = Crest \(770\)\n      PVIStation = 60\n      PVIElevation = 14\n(      .*\n)*?      Length = 20\n", output);
            StringAssert.Contains("StartStation = 70\n      EndStation = 100\n      Length = 30\n      StartElevation = 13\n      EndElevation = 10\n      GradeIn = -0.1\n", output);
            // The line from (0, 20) eastwards now runs back from (50, 20).
            StringAssert.Contains("StartPoint = (50,20)\n      EndPoint = (0,20)\n", output);
        }

        [Test]
        public void SampleLines_NegativeWidthsOffTheAlignmentAndUnknownGroup()
        {
            string output = Run("samplelines.json", "rules_samplelines.graph", "LIST SampleLine\n");

            // Negative widths become 20 a side: from x = 80 to x = 120 at station 60 heading north from (100, 100).
            StringAssert.Contains("negative = true\noffAlignment = false\n", output);
            StringAssert.Contains("X = 80\n      Y = 160\n    - Point2d\n      X = 120\n      Y = 160\n  Name = SL-2\n", output);
            StringAssert.DoesNotContain("Name = SL-3", output);
            // A group name that no group has gives every group's stations.
            StringAssert.IsMatch(@"unknownGroup = Dictionary\n  Sezioni : List\n    \[0\] 40(\.0+\d*)?\n    \[1\] 60(\.0+\d*)?\nCommand", output);
        }

        [Test]
        public void SuperelevationAndCant_StationsOutsideTypesThatDoNotParseAndCantByPivot()
        {
            string output = Run("rules_cant.json", "rules_super.graph", "LIST Binario D\n");

            // No cross slopes: every segment reads 0.
            StringAssert.IsMatch(@"noSlopes = Dictionary\n(  \w+CrossSlope : 0\n){8}", output);
            // Before the start is refused; within 0.00001 past the end (100) is taken.
            StringAssert.Contains("before = null\n", output);
            StringAssert.Contains("atEndStation = 100.000005\n", output);
            StringAssert.Contains("badType = null (Warning: ", output);
            // Only the station at the end is there: nothing added by the bad type, nothing removed where there was none, none found past the end.
            StringAssert.Contains("removedNone = Alignment(Name = Binario S)\nfoundBeyond = null\ndata = List\n  [0] Autodesk.Civil.DynamoNodes.AlignmentSuperelevationDataExtensions+AlignmentSuperelevationData\nremovedOwn", output);
            // The drawing's critical station removed is gone from the station set and from its superelevation curve.
            StringAssert.Contains("stationsOfD = List\n  [0] 70\noutside", output);
            StringAssert.Contains("CriticalStations:\n        - SuperelevationCriticalStation\n          Station = 70\n", output);
            // Before the run-out there is no cant; in full, 0.15 on 1.5 turns the section by asin(0.1) = 5.739 degrees,
            // the same way whether the right rail is lowered about the left or the left raised about the right.
            StringAssert.Contains("outside = Dictionary\n  TrackWidth : 1.5\n  LeftRailElevationDifference : 0\n  RightRailElevationDifference : 0\n  AppliedCANT : 0\n  Rotation : 0\n", output);
            StringAssert.IsMatch(@"leftPivot = Dictionary\n  TrackWidth : 1\.5\n  LeftRailElevationDifference : 0\n  RightRailElevationDifference : -0\.15\n  AppliedCANT : 0\.15\n  Rotation : -5\.739\d*\n", output);
            StringAssert.IsMatch(@"rightPivot = Dictionary\n  TrackWidth : 1\.5\n  LeftRailElevationDifference : 0\.15\n  RightRailElevationDifference : 0\n  AppliedCANT : 0\.15\n  Rotation : -5\.739\d*\n", output);
        }

        [Test]
        public void Assemblies_RefusedSubassembliesFallbacksRenamesMissingCatalogueAndParametersConverted()
        {
            string output = Run("rules_assemblies.json", "rules_assemblies.graph", "LIST Subassembly\n");

            StringAssert.Contains("noAssembly = null (Warning: InvalidOperationException", output);
            // The assembly of that name is given back, not made again of type 2 (generic right).
            StringAssert.Contains("sameAssembly = Assembly(Name=Sezione tipo)\nsameType = kGenericLeft\n", output);
            StringAssert.Contains("noName = null\nnoGroup = null\nnoneFree = null\n", output);
            // Side 7 is taken as 0, the left.
            StringAssert.Contains("firstSide = Left\n", output);
            // The second lane is renamed in the group and hooked at the first lane's point 1, (3.5, -0.07).
            StringAssert.Contains("Subassembly : Subassembly(Name=Corsia - (1))\n", output);
            StringAssert.Contains("Subassembly handle 7F\n  Origin = (3.5,-0.07,0)\n  HasSide = True\n  HasParentAssembly = True\n", output);
            // Point 2 of a lane of two points is refused: the kerb stays where it was, on no assembly.
            StringAssert.Contains("pastLast = null\n", output);
            StringAssert.Contains("Subassembly handle 80\n  Origin = (20,5,0)\n  HasSide = True\n  HasParentAssembly = False\n", output);
            // A hook the group lacks falls back to its first subassembly's first point, (0, 0).
            StringAssert.Contains("Subassembly handle 81\n  Origin = (0,0,0)\n  HasSide = True\n  HasParentAssembly = True\n", output);
            StringAssert.Contains("members = List\n  [0] Subassembly(Name=Corsia)\n  [1] Subassembly(Name=Corsia - (1))\n  [2] Subassembly(Name=Banchina)\n", output);
            StringAssert.Contains("noTool = null\nnoFolder = null (Warning: DirectoryNotFoundException", output);
            // A text that is no number leaves the width at the catalogue's 0.5; the side, the lining and the code take
            // "0", 0 and 12 converted to a whole number, a truth value and a text.
            StringAssert.Contains("width = 0.5\n", output);
            StringAssert.Contains("side = 0\n", output);
            StringAssert.Contains("lined = false\n", output);
            StringAssert.Contains("code = 12\n", output);
        }

        [Test]
        public void Gis_UnknownLayerDecimalBoxUnderCommaCultureRoundTripAndLatLongFallback()
        {
            // The filter's coordinates must not follow the culture: run under one that writes a decimal comma.
            string output = GraphTests.RunGraph("gis.json", "rules_gis.graph", "", "it_IT.UTF-8").Replace("\r", "");

            StringAssert.Contains("noLayer = null (Warning: InvalidOperationException", output);
            // An id past the last is Inside: the two manholes of the box, its corners at .5.
            StringAssert.Contains("pastLast = Inside\n", output);
            StringAssert.IsMatch(@"inBox = List\n(  \[\d\] MapFeature\(Layer=Pozzetti, Properties=3\)\n){2}document", output);
            StringAssert.IsMatch(@"back = Dictionary\n  Latitude : 41\.(9|89999\d*|90000\d*)\n  Longitude : 15\.(3|29999\d*|30000\d*)\n", output);

            // A drawing that names no coordinate system goes through LL84: X is the longitude, Y the latitude.
            output = Run("alignments.json", "rules_ll84.graph");
            StringAssert.Contains("xy = Dictionary\n  X : 15\n  Y : 42\nlatLong = Dictionary\n  Latitude : 42\n  Longitude : 15\n", output);
        }
    }
}
