using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>The rules, branches and error paths of the Civil nodes of feature lines, parcels, pipe and pressure networks, profile views, sections, PVIs and sight distance, in graphs run by the host program.</summary>
    public class NetworkAndSiteNodesRulesTests
    {
        [Test]
        public void FeatureLine_NamesNotFoundPointsOffTheLineAndAFailedCreate()
        {
            string output = GraphTests.RunGraph("featurelines.json", "rules_featurelines.graph", "LIST FeatureLine\nLIST Polyline3d\n");

            StringAssert.Contains("missing = null\nnoSite = null\nmissingInSpace = null\n", output);
            // The plane z = 100 + x / 20 at x = 10 and 90; index 3 of three points changes nothing.
            StringAssert.Contains("unchanged = List\n  [0] Point(X = 10.000, Y = 10.000, Z = 100.500)\n  [1] Point(X = 90.000, Y = 10.000, Z = 104.500)\n  [2] Point(X = 90.000, Y = 60.000, Z = 104.500)\n", output);
            // The middle point lowered 0.5 to 104: (104 - 100.5) / 80 in, (104.5 - 104) / 50 out.
            StringAssert.Contains("gradeIn = 0.04375\ngradeOut = 0.01\n", output);
            // A PI where a point already stands only sets its elevation.
            StringAssert.Contains("raisedPoints = List\n  [0] Point(X = 10.000, Y = 10.000, Z = 100.500)\n  [1] Point(X = 90.000, Y = 10.000, Z = 106.000)\n  [2] Point(X = 90.000, Y = 60.000, Z = 104.500)\nright", output);
            // 40 along the first side, 5 to its right (south) and to its left.
            StringAssert.Contains("rightSide = Dictionary\n  Distance : 40\n  Offset : 5\n", output);
            StringAssert.Contains("leftSide = Dictionary\n  Distance : 40\n  Offset : -5\n", output);
            // The line is 80 + 50 long; no subdivisions are taken as one: its two sides.
            StringAssert.Contains("beyond = null\nrefined = PolyCurve(NumberOfCurves = 2)\n", output);
            // The failed create returns nothing, not the line already named so, and leaves no polyline.
            StringAssert.Contains("failed = null\n", output);
            StringAssert.DoesNotContain("Ciglio (1)", output);
            StringAssert.DoesNotContain("Polyline3d handle", output);
        }

        [Test]
        public void Parcel_LoopClosedByAnArcAndPropertiesNotDefined()
        {
            string output = GraphTests.RunGraph("rules_parcels.json", "rules_parcels.graph", "LIST Parcel\n");

            // 40 + 25 + 40 and a quarter circle on a chord of 25 (radius 17.678): 105 + 27.768.
            StringAssert.Contains("perimeter = 132.768018", output);
            StringAssert.Contains("closing = Arc(Normal = Vector(X = 0.000, Y = 0.000, Z = 1.000, Length = 1.000), CenterPoint = Point(X = 12.500, Y = 12.500, Z = 0.000), Radius = 17.678, StartAngle = 135.000, SweepAngle = 90.000)", output);
            StringAssert.Contains("noProperty = null\nnoClassification = null\nnotWritten = Parcel(Name=Lotto 2)\n", output);
            StringAssert.Contains("User-defined: Foglio = 12\n", output);
        }

        [Test]
        public void GravityNetwork_SizesDomainsOneInvertAndConnectionsAtEachEnd()
        {
            string output = GraphTests.RunGraph("pipes.json", "rules_pipes.graph", "LIST Pipe\n");

            StringAssert.Contains("notInCatalogue = null\n", output);
            // Inner diameters 1.0 and 1.5: none is exactly 1.4, so the size stays.
            StringAssert.Contains("inexactSize = Pozzetto 1000\n", output);
            StringAssert.Contains("exactSize = Pozzetto 1500\n", output);
            StringAssert.Contains("noDimension = null (Warning: Exception: dimenions must be an integer between 0 and 2)", output);
            StringAssert.Contains("structureAsPipe = null (Warning: Exception: The PartSize does not match the object domain)\npipeAsStructure = null (Warning: Exception: The PartSize does not match the object domain)", output);
            // The end invert set to 98.4 (axis 98.6) keeps the start's 99.2 - 0.2; slope -0.6 / 40:
            // the wall is 0.2 / cos(atan 0.015) = 0.2000225 above the axis.
            StringAssert.Contains("startInvert = 99\nstartZ = Point(X = 0.000, Y = 0.000, Z = 99.200)\nendObvert = 98.8\nactualEndObvert = 98.80002249", output);
            StringAssert.Contains("noEnd = null (Warning: Exception: Use 0 to change the invert at the start or 1 to change the invert at the end)", output);
            StringAssert.Contains("startJoined = true\nendJoined = false\natP1 = List\n  [0] Pipe(Name=T1)\n  [1] Pipe(Name=T3)\n", output);
            // T2 starts where T1 ends: the new structure stands there and takes both.
            StringAssert.Contains("at = Point(X = 40.000, Y = 0.000, Z = 98.800)", output);
            StringAssert.IsMatch(@"Pipe handle 53\n(  .*\n)*?  EndStructureId = 58\n", output);
            StringAssert.IsMatch(@"Pipe handle 54\n(  .*\n)*?  StartStructureId = 58\n", output);
            StringAssert.IsMatch(@"Pipe handle 55\n(  .*\n)*?  StartStructureId = 51\n  EndStructureId = null\n", output);
        }

        [Test]
        public void PressurePipe_ElevationsAndInvertsFollowAMoveInThePipeReturned()
        {
            string output = GraphTests.RunGraph("pressure.json", "rules_pressure.graph", "");

            // Falling 0.5 over 50; the wall is 0.1 / cos(atan 0.01) = 0.100005 from the axis.
            StringAssert.Contains("startElevation = 101\nendElevation = 100.5\nslope = -0.01\nendObvert = 100.6\nactualEndObvert = 100.600004999", output);
            StringAssert.Contains("actualStartInvert = 100.899995000", output);
            StringAssert.Contains("before = 100\n", output);
            StringAssert.Contains("nowhere = null (Warning: Exception: SetEndPoint Failied:", output);
        }

        [Test]
        public void ProfileView_MissingStyleMadeUnderTheNameAskedFor()
        {
            string output = GraphTests.RunGraph("profileviews.json", "rules_profileviews.graph", "LIST ProfileView\n");

            StringAssert.IsMatch(@"AlignmentId = 32\n  Location = \(1000,1500,0\)\n(  .*\n)*?  StyleName = Griglia 1:100\n", output);
            StringAssert.Contains("again = ProfileView(Name=Asse 1 - Profilo - (1), Alignment=Asse 1)", output);
        }

        [Test]
        public void Structure_SizedInItsOwnFamily()
        {
            string output = GraphTests.RunGraph("rules_structures.json", "rules_structures.graph", "");

            // Caditoie, listed first, also holds a "Pozzetto 1000"; its 0.8 would be nearest to 1.5.
            StringAssert.Contains("widerSize = Pozzetto 1500", output);
        }

        [Test]
        public void Section_LinkBackToItsStartIsOneClosedPolyCurve()
        {
            string output = GraphTests.RunGraph("rules_sections.json", "rules_sections.graph", "");

            // Four sides of 2 and 0.5, the last back to the first point.
            StringAssert.Contains("curb = PolyCurve(NumberOfCurves = 4)\nclosed = true\nlength = 5\n", output);
        }

        [Test]
        public void Pvi_ValueUnderAWrongNameReadOnlyOrOfAWrongTypeChangesNothing()
        {
            string output = GraphTests.RunGraph("pvis.json", "rules_pvis.graph", "");

            StringAssert.Contains("noValue = null\nafter = List\n  [0] PVI(Station=0.000, Elevation=100.000, Type=Tangent, GradeIn=0.020, Gradeout=0.020)\n  [1] PVI(Station=150.000, Elevation=103.000, Type=Curve, GradeIn=0.020, Gradeout=-0.015)\n", output);
            // The crest curve's middle is (0.02 + 0.015) * 80 / 8 below 103.
            StringAssert.Contains("middle = 102.65\n", output);
        }

        [Test]
        public void SightDistance_RidgeHidesTheTargetBeyondItEitherWayAndAForeignProfileIsRefused()
        {
            string output = GraphTests.RunGraph("rules_sight.json", "rules_sight.graph", "");

            // Forward, the eye at 100 looks over the ridge; back, the eye at 150 does. The ground is met
            // 50 / 0.85 = 58.8 from each eye, beyond its target; the eye path runs to the last station.
            StringAssert.IsMatch(@"forward = Dictionary\n  VisibleLines : List\n(    \[\d\] Line.*\n){3}  ObstructedLines : List\n    \[0\] Line\(StartPoint = Point\(X = 100\.000, Y = 0\.000, Z = 101\.000\), EndPoint = Point\(X = 150\.000, Y = 0\.000, Z = 100\.150\)", output);
            StringAssert.Contains("ObstructedEyePath : List\n    [0] Point(X = 100.000, Y = 0.000, Z = 101.000)\n  EyePath : PolyCurve(NumberOfCurves = 4)\n", output);
            StringAssert.IsMatch(@"back = Dictionary\n  VisibleLines : List\n(    \[\d\] Line.*\n){3}  ObstructedLines : List\n    \[0\] Line\(StartPoint = Point\(X = 150\.000, Y = 0\.000, Z = 101\.000\), EndPoint = Point\(X = 100\.000, Y = 0\.000, Z = 100\.150\)", output);
            StringAssert.Contains("ObstructedEyePath : List\n    [0] Point(X = 150.000, Y = 0.000, Z = 101.000)\n  EyePath : PolyCurve(NumberOfCurves = 4)\n", output);
            StringAssert.Contains("foreign = null (Warning: Exception: The Profile is not defined in the Alignment)", output);
        }
    }
}
