using NUnit.Framework;

namespace Civil3DToolkit_UnitTests
{
    /// <summary>Alignment layout geometry nodes (fixed, floating and free entities, spiral groups and their constraints) in Dynamo graphs run by the host program.</summary>
    public class AlignmentLayoutTests
    {
        [Test]
        public void LayoutGeometry_FixedFloatingAndFreeEntitiesAndAConstrainedSpiralGroupLaidOnEmptyAlignments()
        {
            string output = GraphTests.RunGraph("layout.json", "layout.graph", "LIST Asse L\nLIST Asse M\n").Replace("\r", "");

            // The lines turn 45 degrees at (200, 0); an arc of length 78.54 turning that much has radius 100 and tangents of 100 tan 22.5 = 41.421.
            StringAssert.Contains("[0] AlignmentSubEntity(Type=Arc, StartStation=158.579, EndStation=237.118)", output);
            StringAssert.Contains("Radius = 100\n      Clockwise = False\n      CenterPoint = (158.578643757471,100)", output);
            StringAssert.Contains("Length = 241.421356\n      StartPoint = (229.289321885036,29.2893218850357)\n      EndPoint = (400,200)", output);
            // From (400, 200) heading 45 degrees through (541.42, 200): a quarter of a clockwise circle of radius 100, then 50 heading -45 degrees.
            StringAssert.Contains("Radius = 100\n      Clockwise = True\n      CenterPoint = (470.710678118655,129.289321881345)\n      StartStation = 478.539816\n      EndStation = 635.619449", output);
            StringAssert.Contains("Direction = -0.785398\n      StartStation = 635.619449\n      EndStation = 685.619449", output);
            // The floating arc of radius 200 and length 100, then the spiral easing out of it: A = sqrt(60 * 200).
            StringAssert.Contains("Radius = 200\n      Clockwise = False", output);
            StringAssert.Contains("Length = 60\n      A = 109.544512\n      RadiusIn = 200\n      RadiusOut = Infinity", output);
            // 158.579 + 78.540 + 241.421 + 157.080 + 50 + 100 + 60.
            StringAssert.Contains("length = 845.619449", output);
            // Spirals turn 40/400, 30 (1/200 + 1/100)/2 and 40/200, the first arc 50/200: the second arc takes the rest of the right angle at radius 100.
            StringAssert.Contains("EntityType = SpiralCurveSpiralCurveSpiral (268)", output);
            StringAssert.Contains("Radius = 100\n          Length = 79.579633", output);
            StringAssert.Contains("Length = 239.579633\n      StartPoint = (138.188682539342,0)\n      EndPoint = (300,129.372234840574)", output);
        }

        [Test]
        public void FloatingEntities_NextPlacesThemAtTheEndOrBeforeTheStartAndCodesPickTheirKinds()
        {
            string output = GraphTests.RunGraph("layoutrules.json", "layoutrules.graph", "LIST Asse R\n").Replace("\r", "");

            // next = true: after the line of 100, so from station 100; false: before it, from (-20, 0).
            StringAssert.Contains("atEnd = Dictionary\n  Alignment : Alignment(Name = Asse R)\n  SubEntities : List\n    [0] AlignmentSubEntity(Type=Line, StartStation=100.000, EndStation=130.000)", output);
            StringAssert.Contains("StartPoint = (-20,", output);
            StringAssert.Contains("StartStation = 120\n      EndStation = 150\n      Length = 30\n      StartPoint = (100,", output);
            // Definition 0 is Bloss and spiral curve type 1 an exit: from the arc's radius to straight.
            StringAssert.Contains("RadiusIn = 100\n      RadiusOut = Infinity\n      SpiralDefinition = Bloss", output);
            // Parameter type 7 reads 0.5 as the angle: an arc of radius 80 and length 40.
            StringAssert.Contains("Radius = 80\n      Clockwise = True", output);
            StringAssert.Contains("[0] AlignmentSubEntity(Type=Arc, StartStation=240.000, EndStation=280.000)", output);
        }

        [Test]
        public void LayoutInputs_OutOfRangeCodesAndEntitiesThatCannotBeJoinedGiveNullAndAddNothing()
        {
            string output = GraphTests.RunGraph("layoutrules.json", "layoutrules.graph", "LIST Asse R\n").Replace("\r", "");

            StringAssert.Contains("badCurveType = null (Warning: Exception: curveType must be either 0 or 1)", output);
            StringAssert.Contains("badDefinition = null (Warning: Exception: Input must be between 0 and 15)", output);
            // A free curve joins lines: the arc after the line cannot take one.
            StringAssert.Contains("notBetweenLines = null (Warning: Exception: eInvalidInput: the entity does not start with a line)", output);
            StringAssert.Contains("  Length = 280\n", output);
        }
    }
}
