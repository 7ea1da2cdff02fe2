// Stand-in for the layout part of Autodesk.Civil.DatabaseServices' alignment entity collection:
// fixed, floating and free lines, arcs, spirals and spiral groups added to an alignment's chain,
// whose stations and length follow as the chain's do. A fixed entity lies where its own points
// put it (a start point and direction of its own); given the entity before it, it comes after
// that one in the chain. A floating entity is tangent to the entity it is attached to: it starts
// where that one ends (the entity's id given first) or ends where that one starts (id given
// last); where it must also pass a point, the attached line is lengthened or cut, or the attached
// arc cut, to the tangent point. A free entity joins the entity before it to the one after it,
// tangent to both, which are cut or lengthened to its ends: curves and spiral groups join lines,
// lines, spiral-spiral and spiral-line-spiral groups join arcs (a lone free spiral, fixed by its
// neighbours, is not laid). Spirals are clothoids whatever their definition (which is kept);
// spiral values are lengths, or A values where constraints say so; curves are given by length
// (or angle). What the inputs cannot make raises the host's error.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;

namespace Autodesk.Civil.DatabaseServices
{
    public enum SpiralParamType { Length, RadiusChordAngle }

    public enum CurveParamType { ArcArea, ArcChordBearing, Length, LengthBearing, RadiusArea, RadiusAreaChordAngle, RadiusChordAngle, Delta, GeometryPoint }

    public enum CurveType { Floating, Free }

    public enum EntityAttachType { Beginning, End }

    public enum SpiralCurveType { Entrance, Exit }

    /// <summary>Two spirals beside an arc: spiral, spiral, arc or arc, spiral, spiral.</summary>
    public class AlignmentSSCSS : AlignmentCurve
    {
        public AlignmentSSCSS(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public override AlignmentEntityType EntityType => Subs[0] is AlignmentSubEntityArc ? AlignmentEntityType.CurveSpiralSpiral : AlignmentEntityType.SpiralSpiralCurve;
    }

    public partial class AlignmentEntityCollection
    {
        private const double Inf = double.PositiveInfinity;

        // Fixed entities.

        /// <summary>An arc from the end of the entity, tangent to it, through the point.</summary>
        public AlignmentArc AddFixedCurve(int previousEntity, Point3d passThroughPoint)
        {
            var from = EndOf(Entity(previousEntity));
            return Place(new AlignmentArc(ArcThrough(from, P(passThroughPoint))), After(previousEntity), from);
        }

        /// <summary>An arc through both points, along the direction at the second: it makes the same angle with its chord at both ends.</summary>
        public AlignmentArc AddFixedCurve(Point3d passThroughPoint1, Point3d passThroughPoint2, Vector3d directionAtPoint2)
        {
            Point2d a = P(passThroughPoint1), b = P(passThroughPoint2);
            var from = (a, 2 * Angle(b - a) - Math.Atan2(directionAtPoint2.Y, directionAtPoint2.X));
            return Place(new AlignmentArc(ArcThrough(from, b)), Count, from);
        }

        /// <summary>A whole circle about the centre, from the point.</summary>
        public AlignmentArc AddFixedCurve(Point3d centerPoint, Point3d passThroughPoint, bool isClockwise) =>
            Circle(P(centerPoint), P(passThroughPoint), isClockwise);

        /// <summary>A whole circle about the centre, from its point on the X axis through the centre.</summary>
        public AlignmentArc AddFixedCurve(Point3d centerPoint, double radius, bool isClockwise) =>
            Circle(P(centerPoint), P(centerPoint) + new Vector2d(radius, 0), isClockwise);

        /// <summary>A whole circle from the point, along the direction.</summary>
        public AlignmentArc AddFixedCurve(Point3d passThroughPoint1, Vector3d directionAtPoint1, double radius, bool isClockwise) =>
            Place(new AlignmentArc(Arc(radius, 2 * Math.PI * radius, isClockwise)), Count, (P(passThroughPoint1), Math.Atan2(directionAtPoint1.Y, directionAtPoint1.X)));

        /// <summary>The shorter arc of the radius from the first point to the second, turning the given way.</summary>
        public AlignmentArc AddFixedCurve(Point3d passThroughPoint1, Point3d passThroughPoint2, double radius, bool isClockwise) =>
            Chord(Count, P(passThroughPoint1), P(passThroughPoint2), radius, isClockwise, false);

        /// <summary>An arc from the point, along the direction, through the second point.</summary>
        public AlignmentArc AddFixedCurve(Point3d passThroughPoint1, Vector3d directionAtPoint1, Point3d passThroughPoint2)
        {
            var from = (P(passThroughPoint1), Math.Atan2(directionAtPoint1.Y, directionAtPoint1.X));
            return Place(new AlignmentArc(ArcThrough(from, P(passThroughPoint2))), Count, from);
        }

        /// <summary>The arc through three points, after the entity.</summary>
        public AlignmentArc AddFixedCurve(int previousEntity, Point3d startPoint, Point3d middlePoint, Point3d endPoint)
        {
            Point2d a = P(startPoint), m = P(middlePoint), b = P(endPoint);
            double turn = Cross(m - a, b - m);
            if (Math.Abs(turn) < 1e-12)
                throw Cannot("the three points are in line: no arc");
            // The tangent makes with the chord the angle the arc leaves outside the angle at the middle point.
            double atMiddle = Math.Acos(Math.Max(-1, Math.Min(1, Dot(a - m, b - m) / ((a - m).Length * (b - m).Length))));
            var from = (a, Angle(b - a) - Math.Sign(turn) * (Math.PI - atMiddle));
            return Place(new AlignmentArc(ArcThrough(from, b)), After(previousEntity), from);
        }

        /// <summary>The arc of the radius between two points, the longer one where asked, after the entity.</summary>
        public AlignmentArc AddFixedCurve(int previousEntity, Point3d passThroughPoint1, Point3d passThroughPoint2, double radius, bool isClockwise, bool isGreaterThan180) =>
            Chord(After(previousEntity), P(passThroughPoint1), P(passThroughPoint2), radius, isClockwise, isGreaterThan180);

        public AlignmentLine AddFixedLine(Point3d startPoint, Point3d endPoint) => Segment(Count, P(startPoint), P(endPoint));

        public AlignmentLine AddFixedLine(int previousEntity, Point3d startPoint, Point3d endPoint) => Segment(After(previousEntity), P(startPoint), P(endPoint));

        /// <summary>A line of the length from the end of the entity, tangent to it.</summary>
        public AlignmentLine AddFixedLine(int previousEntity, double length)
        {
            var from = EndOf(Entity(previousEntity));
            return Place(new AlignmentLine(Line(length)), After(previousEntity), from);
        }

        /// <summary>A spiral from straight at the start, along the start's tangent to the PI, to the tangent from the PI to the end; its size from the distance start to PI.</summary>
        public AlignmentSpiral AddFixedSpiral(int previousEntity, Point3d startPoint, Point3d spiralPI, Point3d endPoint, SpiralType spiralDefinition)
        {
            Point2d start = P(startPoint), pi = P(spiralPI);
            double heading = Angle(pi - start), delta = Norm(Angle(P(endPoint) - pi) - heading), turn = Math.Abs(delta);
            if (turn < 1e-9)
                throw Cannot("start, PI and end are in line: no spiral");
            // A clothoid of length 1 turning as much; clothoids that turn alike are alike, so the size scales with the long tangent.
            var end = Lay(new List<AlignmentSubEntity> { Spiral(Inf, 1 / (2 * turn), 1, false, spiralDefinition) }, (Point2d.Origin, 0));
            double length = (pi - start).Length / (end.p.X - end.p.Y / Math.Tan(turn));
            return Place(new AlignmentSpiral(Spiral(Inf, length / (2 * turn), length, delta < 0, spiralDefinition)), After(previousEntity), (start, heading));
        }

        /// <summary>A spiral from the start along the tangent to the PI: from straight to the radius (entrance) or from the radius to straight (exit).</summary>
        public AlignmentSpiral AddFixedSpiral(int previousEntity, Point3d startPoint, Point3d spiralPI, double radius, double length, SpiralCurveType spiralCurveType, bool isClockwise, SpiralType spiralDefinition) =>
            AddFixedSpiral(previousEntity, startPoint, spiralPI, spiralCurveType == SpiralCurveType.Entrance ? Inf : radius, spiralCurveType == SpiralCurveType.Entrance ? radius : Inf, length, isClockwise, spiralDefinition);

        public AlignmentSpiral AddFixedSpiral(int previousEntity, Point3d startPoint, Point3d spiralPI, double radiusIn, double radiusOut, double length, bool isClockwise, SpiralType spiralDefinition) =>
            Place(new AlignmentSpiral(Spiral(radiusIn, radiusOut, length, isClockwise, spiralDefinition)), After(previousEntity), (P(startPoint), Angle(P(spiralPI) - P(startPoint))));

        /// <summary>A spiral from the end of the entity, tangent to it, turning the way the entity (or, where it ends straight, the one after it) turns.</summary>
        public AlignmentSpiral AddFixedSpiral(int previousEntity, double radius, double length, SpiralCurveType spiralCurveType, SpiralType spiralDefinition) =>
            AddFixedSpiral(previousEntity, spiralCurveType == SpiralCurveType.Entrance ? Inf : radius, spiralCurveType == SpiralCurveType.Entrance ? radius : Inf, length, spiralDefinition);

        public AlignmentSpiral AddFixedSpiral(int previousEntity, double radiusIn, double radiusOut, double length, SpiralType spiralDefinition)
        {
            AlignmentEntity previous = Entity(previousEntity);
            AlignmentSubEntity curved = previous.Subs.LastOrDefault(s => s.CurvatureOut != 0 || s.CurvatureIn != 0)
                ?? alignment.EntityList.Skip(alignment.EntityList.IndexOf(previous) + 1).SelectMany(e => e.Subs).FirstOrDefault(s => s.CurvatureOut != 0 || s.CurvatureIn != 0)
                ?? throw Cannot("no curve beside the entity tells which way the spiral turns");
            bool clockwise = curved.CurvatureOut + curved.CurvatureIn < 0;
            return Place(new AlignmentSpiral(Spiral(radiusIn, radiusOut, length, clockwise, spiralDefinition)), After(previousEntity), EndOf(previous));
        }

        // Floating entities: the entity's id first attaches at its end, last at its start.

        public AlignmentArc AddFloatingCurve(int previousEntity, Point3d passThroughPoint, Vector3d directionAtPoint) => CurveWithDirection(previousEntity, true, P(passThroughPoint), directionAtPoint);
        public AlignmentArc AddFloatingCurve(Point3d passThroughPoint, Vector3d directionAtPoint, int nextEntity) => CurveWithDirection(nextEntity, false, P(passThroughPoint), directionAtPoint);

        public AlignmentArc AddFloatingCurve(int previousEntity, Point3d passThroughPoint, double radius, bool isGreaterThan180, CurveType curveType) => CurveOfRadius(previousEntity, true, P(passThroughPoint), radius, isGreaterThan180);
        public AlignmentArc AddFloatingCurve(Point3d passThroughPoint, double radius, bool isGreaterThan180, CurveType curveType, int nextEntity) => CurveOfRadius(nextEntity, false, P(passThroughPoint), radius, isGreaterThan180);

        public AlignmentArc AddFloatingCurve(int previousEntity, Point3d passThroughPoint) => Float(previousEntity, true, (at, flip) => Lay(ArcThrough(at, P(passThroughPoint))), s => new AlignmentArc((AlignmentSubEntityArc)s[0]));
        public AlignmentArc AddFloatingCurve(Point3d passThroughPoint, int nextEntity) => Float(nextEntity, false, (at, flip) => Lay(ArcThrough(at, P(passThroughPoint))), s => new AlignmentArc((AlignmentSubEntityArc)s[0]));

        public AlignmentArc AddFloatingCurve(int previousEntity, double radius, double paramValue, CurveParamType paramType, bool isClockwise) => CurveByParameter(previousEntity, true, radius, paramValue, paramType, isClockwise);
        public AlignmentArc AddFloatingCurve(double radius, double paramValue, CurveParamType paramType, bool isClockwise, int nextEntity) => CurveByParameter(nextEntity, false, radius, paramValue, paramType, isClockwise);

        public AlignmentLine AddFloatingLine(int previousEntity, Point3d passThroughPoint) => LineThrough(previousEntity, true, P(passThroughPoint));
        public AlignmentLine AddFloatingLine(Point3d passThroughPoint, int nextEntity) => LineThrough(nextEntity, false, P(passThroughPoint));

        public AlignmentLine AddFloatingLine(int previousEntity, double length) => Float(previousEntity, true, (at, flip) => Lay(at, Line(length)), s => new AlignmentLine((AlignmentSubEntityLine)s[0]));
        public AlignmentLine AddFloatingLine(double length, int nextEntity) => Float(nextEntity, false, (at, flip) => Lay(at, Line(length)), s => new AlignmentLine((AlignmentSubEntityLine)s[0]));

        /// <summary>A spiral from the radius where the entity is attached to the given radius.</summary>
        public AlignmentSpiral AddFloatSpiral(int previousEntity, double radius, double length, bool isClockwise, SpiralType spiralDefinition) => FloatSpiral(previousEntity, true, radius, length, isClockwise, spiralDefinition);
        public AlignmentSpiral AddFloatSpiral(double radius, double length, int nextEntity, bool isClockwise, SpiralType spiralDefinition) => FloatSpiral(nextEntity, false, radius, length, isClockwise, spiralDefinition);

        /// <summary>A spiral from straight to the radius, then an arc of it through the point; the attached line is lengthened or cut to fit.</summary>
        public AlignmentSCS AddFloatingArcWithSpiral(int entityId, EntityAttachType attachType, double spiralParam, SpiralParamType spiralParamType, double radius, Point3d passThroughPoint, bool isGreaterThan180, SpiralType spiralDefinition)
        {
            double length = SpiralLength(spiralParam, spiralParamType);
            return Float(entityId, attachType == EntityAttachType.End, (at, flip) => SlideToPass(entityId, attachType == EntityAttachType.End, at, cw => new List<AlignmentSubEntity> { Spiral(Inf, radius, length, cw, spiralDefinition) }, radius, P(passThroughPoint), isGreaterThan180), s => new AlignmentSCS(s));
        }

        public AlignmentSCS AddFloatingArcWithSpiral(int entityId, EntityAttachType attachType, double spiralParam, SpiralParamType spiralParamType, double radius, double arcLength, bool isClockwise, SpiralType spiralDefinition)
        {
            double length = SpiralLength(spiralParam, spiralParamType);
            return Float(entityId, attachType == EntityAttachType.End, (at, flip) => Lay(at, Spiral(Inf, radius, length, isClockwise ^ flip, spiralDefinition), Arc(radius, arcLength, isClockwise ^ flip)), s => new AlignmentSCS(s));
        }

        /// <summary>A spiral from the attached arc's radius to straight, then a line through the point; the arc is cut where the line passes it.</summary>
        public AlignmentSTS AddFloatingLineWithSpiral(int entityId, EntityAttachType attachType, double spiralParam, SpiralParamType spiralParamType, Point3d passThroughPoint, SpiralType spiralDefinition)
        {
            double length = SpiralLength(spiralParam, spiralParamType);
            bool after = attachType == EntityAttachType.End;
            return Float(entityId, after, (at, flip) =>
            {
                AlignmentSubEntityArc arc = AttachedArc(entityId, after);
                double r = (arc.Clockwise ^ flip ? -1 : 1) * arc.Radius, from = Angle(at.p - arc.CenterPoint);
                Point2d q = P(passThroughPoint);
                // Moved along the arc by phi, the spiral's line must run through the point.
                (Point2d p, double a) Start(double phi) => (arc.CenterPoint + Mul(Dir(from + Math.Sign(r) * phi), arc.Radius), at.a + Math.Sign(r) * phi);
                List<AlignmentSubEntity> Make(double phi) => Lay(Start(phi), Spiral(arc.Radius, Inf, length, r < 0, spiralDefinition));
                double Miss(double phi) { var s = Make(phi)[0]; return Cross(Dir(s.DirectionAt(s.Length)), q - s.EndPoint); }
                double best = Roots(Miss, -Math.PI, Math.PI).Where(phi => { var s = Make(phi)[0]; return Dot(Dir(s.DirectionAt(s.Length)), q - s.EndPoint) > 0; })
                    .OrderBy(Math.Abs).Cast<double?>().FirstOrDefault() ?? throw Cannot("no line from the spiral passes the point");
                CutArc(arc, after, Start(best).p);
                var spiral = Make(best)[0];
                return Lay(Start(best), spiral, Line(Dot(Dir(spiral.DirectionAt(spiral.Length)), q - spiral.EndPoint)));
            }, s => new AlignmentSTS(s));
        }

        public AlignmentSTS AddFloatingLineWithSpiral(int entityId, EntityAttachType attachType, double spiralParam, SpiralParamType spiralParamType, double tangentLength, SpiralType spiralDefinition)
        {
            double length = SpiralLength(spiralParam, spiralParamType);
            bool after = attachType == EntityAttachType.End;
            return Float(entityId, after, (at, flip) =>
            {
                AlignmentSubEntityArc arc = AttachedArc(entityId, after);
                return Lay(at, Spiral(arc.Radius, Inf, length, arc.Clockwise ^ flip, spiralDefinition), Line(tangentLength));
            }, s => new AlignmentSTS(s));
        }

        /// <summary>An arc of the radius through the point, then two spirals halving its curvature each, ending tangent to the next entity's line.</summary>
        public AlignmentSSCSS AddFloatingCSS(int nextEntity, double radius, Point3d passThroughPoint, double spiral3Param, double spiral4Param, SpiralParamType spiralParamType, SpiralType spiralDefinition) =>
            Float(nextEntity, false, (at, flip) => SlideToPass(nextEntity, false, at, TwoSpirals(radius, SpiralLength(spiral4Param, spiralParamType), SpiralLength(spiral3Param, spiralParamType), spiralDefinition), radius, P(passThroughPoint), false), s => new AlignmentSSCSS(s));

        /// <summary>As above, the radius being that of the arc through both points.</summary>
        public AlignmentSSCSS AddFloatingCSS(int nextEntity, Point3d passThroughPoint1, Point3d passThroughPoint2, double spiral3Param, double spiral4Param, SpiralParamType spiralParamType, SpiralType spiralDefinition) =>
            AddFloatingCSS(nextEntity, RadiusThrough(nextEntity, false, P(passThroughPoint1), P(passThroughPoint2), SpiralLength(spiral4Param, spiralParamType), SpiralLength(spiral3Param, spiralParamType)), passThroughPoint1, spiral3Param, spiral4Param, spiralParamType, spiralDefinition);

        /// <summary>Two spirals from the previous entity's line, each taking half the curvature, then an arc of the radius through the point.</summary>
        public AlignmentSSCSS AddFloatingSSC(int previousEntity, double spiral1Param, double spiral2Param, SpiralParamType spiralParamType, double radius, Point3d passThroughPoint, SpiralType spiralDefinition) =>
            Float(previousEntity, true, (at, flip) => SlideToPass(previousEntity, true, at, TwoSpirals(radius, SpiralLength(spiral1Param, spiralParamType), SpiralLength(spiral2Param, spiralParamType), spiralDefinition), radius, P(passThroughPoint), false), s => new AlignmentSSCSS(s));

        public AlignmentSSCSS AddFloatingSSC(int previousEntity, double spiral1Param, double spiral2Param, SpiralParamType spiralParamType, Point3d passThroughPoint1, Point3d passThroughPoint2, SpiralType spiralDefinition) =>
            AddFloatingSSC(previousEntity, spiral1Param, spiral2Param, spiralParamType, RadiusThrough(previousEntity, true, P(passThroughPoint1), P(passThroughPoint2), SpiralLength(spiral1Param, spiralParamType), SpiralLength(spiral2Param, spiralParamType)), passThroughPoint1, spiralDefinition);

        // Free entities, between the previous entity and the next.

        /// <summary>The arc tangent to both lines through the point.</summary>
        public AlignmentArc AddFreeCurve(int previousEntity, int nextEntity, Point3d passThroughPoint)
        {
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            Point2d q = P(passThroughPoint);
            List<AlignmentSubEntity> Make(double logRadius) => new List<AlignmentSubEntity> { Arc(Math.Exp(logRadius), Math.Exp(logRadius) * Math.Abs(delta), delta < 0) };
            double Miss(double logRadius) { var arc = (AlignmentSubEntityArc)Fit(before, after, pi, Make(logRadius))[0]; return (q - arc.CenterPoint).Length - arc.Radius; }
            // Of the two circles, the larger passes the point on the arc between the lines.
            double best = Roots(Miss, Math.Log(1e-3), Math.Log(1e7), 2000).Cast<double?>().LastOrDefault() ?? throw Cannot("no arc between the lines passes the point");
            return Join(previousEntity, before, after, pi, Make(best), s => new AlignmentArc((AlignmentSubEntityArc)s[0]));
        }

        /// <summary>The arc tangent to both lines of the given length, turning the long way where asked.</summary>
        public AlignmentArc AddFreeCurve(int previousEntity, int nextEntity, double paramValue, CurveParamType paramType, bool isGreaterThan180, CurveType curveType)
        {
            if (paramType != CurveParamType.Length)
                throw Cannot("a free curve between lines is laid here by its length only");
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            var (turn, clockwise) = Turn(delta, isGreaterThan180);
            return Join(previousEntity, before, after, pi, new List<AlignmentSubEntity> { Arc(paramValue / turn, paramValue, clockwise) }, s => new AlignmentArc((AlignmentSubEntityArc)s[0]));
        }

        /// <summary>The line tangent to both arcs; they are cut to its ends.</summary>
        public AlignmentLine AddFreeLine(int previousEntity, int nextEntity) =>
            BetweenArcs(previousEntity, nextEntity, 0, 0, SpiralType.Clothoid, s => new AlignmentLine((AlignmentSubEntityLine)s.Single()));

        public AlignmentSCS AddFreeSCS(int previousEntity, int nextEntity, double spiral1Param, double spiral2Param, SpiralParamType spiralParamType, double radius, bool isGreaterThan180, SpiralType spiralDefinition)
        {
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            var (turn, clockwise) = Turn(delta, isGreaterThan180);
            double length1 = SpiralLength(spiral1Param, spiralParamType), length2 = SpiralLength(spiral2Param, spiralParamType);
            double sweep = turn - (length1 + length2) / (2 * radius);
            if (sweep < 0)
                throw Cannot("the spirals turn more than the lines do");
            return Join(previousEntity, before, after, pi, new List<AlignmentSubEntity> { Spiral(Inf, radius, length1, clockwise, spiralDefinition), Arc(radius, radius * sweep, clockwise), Spiral(radius, Inf, length2, clockwise, spiralDefinition) }, s => new AlignmentSCS(s));
        }

        /// <summary>Two spirals meeting at the radius that lets them turn from one line to the other.</summary>
        public AlignmentSCS AddFreeSSBetweenTangents(int previousEntity, int nextEntity, double spiral1Param, double spiral2Param, SpiralParamType spiralParamType, bool isGreaterThan180, SpiralType spiralDefinition)
        {
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            var (turn, clockwise) = Turn(delta, isGreaterThan180);
            double length1 = SpiralLength(spiral1Param, spiralParamType), length2 = SpiralLength(spiral2Param, spiralParamType), radius = (length1 + length2) / (2 * turn);
            return Join(previousEntity, before, after, pi, new List<AlignmentSubEntity> { Spiral(Inf, radius, length1, clockwise, spiralDefinition), Spiral(radius, Inf, length2, clockwise, spiralDefinition) }, s => new AlignmentSCS(s));
        }

        /// <summary>Spiral, arc, spiral, arc, spiral between two lines, turning one way; the constraint fixes how the turn is shared by the arcs.</summary>
        public AlignmentSCSCS AddFreeSCSCS(int previousEntity, int nextEntity, SCSCSConstraints constraints, SpiralType spiralDefinition)
        {
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            double[] v = constraints.Parameters;
            double r1 = v[1], r2 = v[3], l1 = Length(constraints.IsParamAValue, v[0], Inf, r1), l2 = Length(constraints.IsParamAValue, v[2], r1, r2), l3 = Length(constraints.IsParamAValue, v[4], r2, Inf);
            bool cw = delta < 0;
            double rest = Math.Abs(delta) - l1 / (2 * r1) - l2 * (1 / r1 + 1 / r2) / 2 - l3 / (2 * r2);
            List<AlignmentSubEntity> Make(double sweep1) => new List<AlignmentSubEntity> { Spiral(Inf, r1, l1, cw, spiralDefinition), Arc(r1, r1 * sweep1, cw), Spiral(r1, r2, l2, cw, spiralDefinition), Arc(r2, r2 * (rest - sweep1), cw), Spiral(r2, Inf, l3, cw, spiralDefinition) };
            double sweep = Share(constraints.By, constraints.Value, rest, 0, rest, x => Make(x), before, after, pi, 1, 3, r1, r2);
            if (rest < 0 || sweep < -1e-9 || sweep > rest + 1e-9)
                throw Cannot("the arcs cannot share the turn so");
            return Join(previousEntity, before, after, pi, Make(sweep), s => new AlignmentSCSCS(s));
        }

        /// <summary>Spiral, arc, spiral, then spiral, arc, spiral turning back (a reverse curve) between two lines.</summary>
        public AlignmentSCSSCS AddFreeSCSSCS(int previousEntity, int nextEntity, SCSSCSConstraints constraints, SpiralType spiralDefinition)
        {
            var (before, after, pi, delta) = Tangents(previousEntity, nextEntity);
            double[] v = constraints.Parameters;
            bool a = constraints.IsParamAValue;
            double r1 = v[1], r2 = v[4], l1 = Length(a, v[0], Inf, r1), l2 = Length(a, v[2], r1, Inf), l3 = Length(a, v[3], Inf, r2), l4 = Length(a, v[5], r2, Inf);
            double turn1 = (l1 + l2) / (2 * r1), turn2 = (l3 + l4) / (2 * r2);
            foreach (int side in new[] { Math.Sign(delta), -Math.Sign(delta) })
            {
                // The first curve turns one way by turn1 + sweep1, the second back by turn2 + sweep2, and the lines differ by delta.
                double Second(double sweep1) => turn1 + sweep1 - turn2 - side * delta;
                List<AlignmentSubEntity> Make(double sweep1) => new List<AlignmentSubEntity> { Spiral(Inf, r1, l1, side < 0, spiralDefinition), Arc(r1, r1 * sweep1, side < 0), Spiral(r1, Inf, l2, side < 0, spiralDefinition),
                    Spiral(Inf, r2, l3, side > 0, spiralDefinition), Arc(r2, r2 * Second(sweep1), side > 0), Spiral(r2, Inf, l4, side > 0, spiralDefinition) };
                double lowest = Math.Max(0, turn2 + side * delta - turn1);
                double sweep;
                try { sweep = Share(constraints.By, constraints.Value, lowest + 2 * Math.PI, lowest, lowest + 2 * Math.PI, x => Make(x), before, after, pi, 1, 4, r1, r2, Second); }
                catch (AcException) { continue; }
                if (sweep >= lowest - 1e-9)
                    return Join(previousEntity, before, after, pi, Make(sweep), s => new AlignmentSCSSCS(s));
            }
            throw Cannot("no reverse curve of these values joins the lines");
        }

        public AlignmentSCS AddFreeSpiral(int previousEntity, int nextEntity, double spiralParam, SpiralParamType spiralParamType, SpiralCurveType spiralCurveType, SpiralType spiralDefinition) =>
            throw Cannot("a free spiral between a line and an arc is fixed by them, so a spiral of a given value would move one of them; the stand-in does not lay it");

        /// <summary>Two spirals meeting where the curvature is nil between two arcs, the first as long as the ratio times the second.</summary>
        public AlignmentSTS AddFreeSSBetweenCurves(int previousEntity, int nextEntity, double spiralRatio, SpiralParamType spiralParamType, SpiralType spiralDefinition)
        {
            SpiralLength(spiralRatio, spiralParamType);
            AlignmentSubEntityArc first = AttachedArc(previousEntity, true), second = AttachedArc(nextEntity, false);
            double Miss(double length) { try { return Tangent(first, second, length, length / spiralRatio).length; } catch (AcException) { return double.NaN; } }
            double best = Roots(Miss, 1e-6, Math.PI * Math.Min(first.Radius, second.Radius)).Cast<double?>().FirstOrDefault() ?? throw Cannot("no spirals of that ratio join the arcs");
            return BetweenArcs(previousEntity, nextEntity, best, best / spiralRatio, spiralDefinition, s => new AlignmentSTS(s.Where(x => !(x is AlignmentSubEntityLine)).ToList()));
        }

        /// <summary>Spiral, line of the length, spiral between two arcs; both spirals alike, as long as the line's length needs.</summary>
        public AlignmentSTS AddFreeSTS(int previousEntity, int nextEntity, double tangentLength, SpiralType spiralDefinition)
        {
            AlignmentSubEntityArc first = AttachedArc(previousEntity, true), second = AttachedArc(nextEntity, false);
            double Miss(double length) { try { return Tangent(first, second, length, length).length - tangentLength; } catch (AcException) { return double.NaN; } }
            double best = Roots(Miss, 1e-6, Math.PI * Math.Min(first.Radius, second.Radius)).Cast<double?>().FirstOrDefault() ?? throw Cannot("no spirals give a line of that length");
            return BetweenArcs(previousEntity, nextEntity, best, best, spiralDefinition, s => new AlignmentSTS(s));
        }

        public AlignmentSTS AddFreeSTS(int previousEntity, int nextEntity, double spiral1Param, double spiral2Param, SpiralParamType spiralParamType, SpiralType spiralDefinition) =>
            BetweenArcs(previousEntity, nextEntity, SpiralLength(spiral1Param, spiralParamType), SpiralLength(spiral2Param, spiralParamType), spiralDefinition, s => new AlignmentSTS(s));

        // Geometry.

        private static AcException Cannot(string what) => new AcException(ErrorStatus.InvalidInput, "eInvalidInput: " + what);
        private static Point2d P(Point3d p) => new Point2d(p.X, p.Y);
        private static Vector2d Dir(double angle) => new Vector2d(Math.Cos(angle), Math.Sin(angle));
        private static Vector2d Left(Vector2d v) => new Vector2d(-v.Y, v.X);
        private static Vector2d Mul(Vector2d v, double k) => new Vector2d(v.X * k, v.Y * k);
        private static double Angle(Vector2d v) => Math.Atan2(v.Y, v.X);
        private static double Dot(Vector2d a, Vector2d b) => a.X * b.X + a.Y * b.Y;
        private static double Cross(Vector2d a, Vector2d b) => a.X * b.Y - a.Y * b.X;
        private static double Norm(double angle) => Math.IEEERemainder(angle, 2 * Math.PI);
        private static double Around(double angle) => angle - 2 * Math.PI * Math.Floor(angle / (2 * Math.PI));

        private AlignmentEntity Entity(int id) => alignment.EntityList.FirstOrDefault(e => e.EntityId == id) ?? throw Cannot("no entity " + id);
        private int After(int id) => alignment.EntityList.IndexOf(Entity(id)) + 1;
        private static (Point2d p, double a) EndOf(AlignmentEntity e) { var s = e.Subs[e.Subs.Count - 1]; return (s.EndPoint, s.DirectionAt(s.Length)); }

        private static AlignmentSubEntityLine Line(double length) => new AlignmentSubEntityLine { Length = length };

        private static AlignmentSubEntityArc Arc(double radius, double length, bool clockwise)
        {
            var arc = new AlignmentSubEntityArc { Clockwise = clockwise, Radius = radius };
            arc.Length = length;
            return arc;
        }

        private static AlignmentSubEntitySpiral Spiral(double radiusIn, double radiusOut, double length, bool clockwise, SpiralType definition) =>
            new AlignmentSubEntitySpiral { RadiusIn = radiusIn, RadiusOut = radiusOut, Length = length, Clockwise = clockwise, SpiralDefinition = definition };

        private static double SpiralLength(double value, SpiralParamType type) =>
            type == SpiralParamType.Length ? value : throw Cannot("spirals are laid here by their length only");

        /// <summary>A spiral's length from its value: the value itself, or from its A value and the change of curvature.</summary>
        private static double Length(bool isAValue, double value, double radiusIn, double radiusOut) => isAValue ? value * value * Math.Abs(1 / radiusOut - 1 / radiusIn) : value;

        /// <summary>Lays the sub-entities one after the other from the point and direction; gives where they end.</summary>
        private static (Point2d p, double a) Lay(List<AlignmentSubEntity> subs, (Point2d p, double a) from)
        {
            foreach (AlignmentSubEntity s in subs)
            {
                s.StartPoint = from.p;
                s.StartDirection = from.a;
                from = (s.EndPoint, s.DirectionAt(s.Length));
            }
            return from;
        }

        private static List<AlignmentSubEntity> Lay((Point2d p, double a) from, params AlignmentSubEntity[] subs)
        {
            var list = subs.ToList();
            Lay(list, from);
            return list;
        }

        private static List<AlignmentSubEntity> Lay(AlignmentSubEntity sub) => new List<AlignmentSubEntity> { sub };

        /// <summary>Puts the entity at its place in the chain, with its own start where it has one.</summary>
        private T Place<T>(T entity, int index, (Point2d p, double a)? start) where T : AlignmentEntity
        {
            if (start != null)
            {
                entity.Subs[0].Origin = start.Value.p;
                entity.Subs[0].Heading = Norm(start.Value.a);
            }
            entity.Owner = alignment;
            entity.EntityId = alignment.EntityList.Count == 0 ? 1 : alignment.EntityList.Max(e => e.EntityId) + 1;
            alignment.EntityList.Insert(index, entity);
            alignment.Layout();
            return entity;
        }

        private AlignmentLine Segment(int index, Point2d start, Point2d end) => Place(new AlignmentLine(Line((end - start).Length)), index, (start, Angle(end - start)));

        private AlignmentArc Circle(Point2d center, Point2d start, bool clockwise)
        {
            double radius = (start - center).Length;
            return Place(new AlignmentArc(Arc(radius, 2 * Math.PI * radius, clockwise)), Count, (start, Angle(start - center) + (clockwise ? -Math.PI / 2 : Math.PI / 2)));
        }

        private AlignmentArc Chord(int index, Point2d start, Point2d end, double radius, bool clockwise, bool major)
        {
            double chord = (end - start).Length;
            if (chord > 2 * radius)
                throw Cannot("the radius is shorter than half the chord");
            double delta = 2 * Math.Asin(chord / (2 * radius));
            if (major)
                delta = 2 * Math.PI - delta;
            return Place(new AlignmentArc(Arc(radius, radius * delta, clockwise)), index, (start, Angle(end - start) + (clockwise ? delta / 2 : -delta / 2)));
        }

        /// <summary>The arc from a point and direction through another point.</summary>
        private static AlignmentSubEntityArc ArcThrough((Point2d p, double a) from, Point2d q)
        {
            double phi = Norm(Angle(q - from.p) - from.a);
            if (Math.Abs(Math.Sin(phi)) < 1e-9)
                throw Cannot("the point lies on the tangent: no arc");
            double radius = (q - from.p).Length / (2 * Math.Abs(Math.Sin(phi)));
            var arc = Arc(radius, radius * 2 * Math.Abs(phi), phi < 0);
            Lay(new List<AlignmentSubEntity> { arc }, from);
            return arc;
        }

        /// <summary>
        /// Adds a floating group beside the entity. The group is made from where it attaches, going away
        /// from the entity: forward from its end, or backward from its start (flip), and then turned round.
        /// </summary>
        private T Float<T>(int id, bool after, Func<(Point2d p, double a), bool, List<AlignmentSubEntity>> make, Func<List<AlignmentSubEntity>, T> wrap) where T : AlignmentEntity
        {
            AlignmentEntity e = Entity(id);
            var at = after ? EndOf(e) : (e.Subs[0].StartPoint, e.Subs[0].StartDirection + Math.PI);
            List<AlignmentSubEntity> subs = make(at, !after);
            if (after)
                return Place(wrap(subs), After(id), null);
            var end = Lay(subs, (subs[0].StartPoint, subs[0].StartDirection));
            var turned = subs.Select(s => s is AlignmentSubEntityArc c ? Arc(c.Radius, c.Length, !c.Clockwise)
                : s is AlignmentSubEntitySpiral p ? Spiral(p.RadiusOut, p.RadiusIn, p.Length, !p.Clockwise, p.SpiralDefinition) : (AlignmentSubEntity)Line(s.Length)).Reverse().ToList();
            return Place(wrap(turned), After(id) - 1, (end.p, end.a + Math.PI));
        }

        private AlignmentSubEntity Attached(int id, bool after) { var e = Entity(id); return after ? e.Subs[e.Subs.Count - 1] : e.Subs[0]; }

        private AlignmentSubEntityLine AttachedLine(int id, bool after) => Attached(id, after) as AlignmentSubEntityLine ?? throw Cannot("the entity does not " + (after ? "end" : "start") + " with a line");

        private AlignmentSubEntityArc AttachedArc(int id, bool after) => Attached(id, after) as AlignmentSubEntityArc ?? throw Cannot("the entity does not " + (after ? "end" : "start") + " with an arc");

        /// <summary>Moves the attached line's end (or start) by t along the way away from the entity.</summary>
        private void Stretch(int id, bool after, double t)
        {
            AlignmentSubEntityLine line = AttachedLine(id, after);
            if (line.Length + t <= 1e-9)
                throw Cannot("the line it is attached to is too short");
            if (!after)
            {
                line.Origin = line.StartPoint + Mul(Dir(line.StartDirection), -t);
                line.Heading = line.StartDirection;
            }
            line.Length += t;
            alignment.Layout();
        }

        /// <summary>Ends the attached arc at the point (or starts it there).</summary>
        private void CutArc(AlignmentSubEntityArc arc, bool after, Point2d at)
        {
            double side = arc.Clockwise ? -1 : 1, start = Angle(arc.StartPoint - arc.CenterPoint), end = Angle(arc.EndPoint - arc.CenterPoint), cut = Angle(at - arc.CenterPoint);
            if (!after)
            {
                arc.Origin = at;
                arc.Heading = cut + side * Math.PI / 2;
            }
            arc.Length = arc.Radius * (after ? Around(side * (cut - start)) : Around(side * (end - cut)));
        }

        private AlignmentArc CurveWithDirection(int id, bool after, Point2d q, Vector3d direction) => Float(id, after, (at, flip) =>
        {
            // The circle with that direction at the point, and tangent to the attached line.
            AttachedLine(id, after);
            Vector2d u = Dir(at.a);
            double d = Math.Atan2(direction.Y, direction.X) + (flip ? Math.PI : 0), h = Dot(Left(u), q - at.p);
            if (1 - Math.Cos(d - at.a) < 1e-12 || Math.Abs(h) < 1e-12)
                throw Cannot("the point and direction are along the line: no arc");
            double r = h / (1 - Math.Cos(d - at.a));
            Point2d touch = q + Mul(Left(Dir(d)), r) + Mul(Left(u), -r);
            double t = Dot(touch - at.p, u);
            Stretch(id, after, t);
            return Lay((at.p + Mul(u, t), at.a), Arc(Math.Abs(r), Math.Abs(r) * Around(Math.Sign(r) * (d - at.a)), r < 0));
        }, s => new AlignmentArc((AlignmentSubEntityArc)s[0]));

        private AlignmentArc CurveOfRadius(int id, bool after, Point2d q, double radius, bool major) =>
            Float(id, after, (at, flip) => SlideToPass(id, after, at, cw => new List<AlignmentSubEntity>(), radius, q, major), s => new AlignmentArc((AlignmentSubEntityArc)s[0]));

        private AlignmentArc CurveByParameter(int id, bool after, double radius, double value, CurveParamType type, bool clockwise)
        {
            double length = type == CurveParamType.Length ? value : type == CurveParamType.Delta ? radius * value : throw Cannot("a floating curve is laid here by its length or its angle only");
            return Float(id, after, (at, flip) => Lay(at, Arc(radius, length, clockwise ^ flip)), s => new AlignmentArc((AlignmentSubEntityArc)s[0]));
        }

        /// <summary>The line from the attached arc, tangent to it, through the point; the arc is cut where the line leaves it.</summary>
        private AlignmentLine LineThrough(int id, bool after, Point2d q) => Float(id, after, (at, flip) =>
        {
            AlignmentSubEntityArc arc = AttachedArc(id, after);
            double r = (arc.Clockwise ^ flip ? -1 : 1) * arc.Radius;
            Vector2d toPoint = q - arc.CenterPoint;
            if (toPoint.Length <= arc.Radius)
                throw Cannot("the point lies within the arc's circle");
            double heading = Angle(toPoint) + Math.Asin(r / toPoint.Length);
            Point2d touch = arc.CenterPoint + Mul(Left(Dir(heading)), -r);
            CutArc(arc, after, touch);
            return Lay((touch, heading), Line(Dot(q - touch, Dir(heading))));
        }, s => new AlignmentLine((AlignmentSubEntityLine)s[0]));

        private AlignmentSpiral FloatSpiral(int id, bool after, double radius, double length, bool clockwise, SpiralType definition) => Float(id, after, (at, flip) =>
        {
            AlignmentSubEntity attached = Attached(id, after);
            double k = after ? attached.CurvatureOut : attached.CurvatureIn;
            return Lay(at, Spiral(k == 0 ? Inf : 1 / Math.Abs(k), radius, length, clockwise ^ flip, definition));
        }, s => new AlignmentSpiral((AlignmentSubEntitySpiral)s[0]));

        /// <summary>
        /// Spirals (made for the side) then an arc of the radius through the point, slid along the attached
        /// line until the arc passes it; the line is lengthened or cut to where they start.
        /// </summary>
        private List<AlignmentSubEntity> SlideToPass(int id, bool after, (Point2d p, double a) at, Func<bool, List<AlignmentSubEntity>> spirals, double radius, Point2d q, bool major)
        {
            AttachedLine(id, after);
            Vector2d u = Dir(at.a), n = Left(u);
            double qx = Dot(q - at.p, u), qy = Dot(q - at.p, n), side = Math.Sign(qy);
            if (side == 0)
                throw Cannot("the point lies on the line");
            List<AlignmentSubEntity> subs = spirals(side < 0);
            var end = Lay(subs, (Point2d.Origin, 0));
            Point2d center = end.p + Mul(Left(Dir(end.a)), side * radius);
            double across = radius * radius - (center.Y - qy) * (center.Y - qy);
            if (across < 0)
                throw Cannot("no arc of the radius passes the point");
            var choices = new[] { -1, 1 }.Select(sign =>
            {
                double t = qx - center.X + sign * Math.Sqrt(across);
                Point2d c = at.p + Mul(u, t + center.X) + Mul(n, center.Y), s = at.p + Mul(u, t + end.p.X) + Mul(n, end.p.Y);
                return (t, sweep: Around(side * (Angle(q - c) - Angle(s - c))));
            }).ToList();
            var (slide, arcSweep) = choices.FirstOrDefault(c => c.sweep > Math.PI == major);
            if (arcSweep == 0)
                (slide, arcSweep) = choices[0];
            Stretch(id, after, slide);
            subs.Add(Arc(radius, radius * arcSweep, side < 0));
            Lay(subs, (at.p + Mul(u, slide), at.a));
            return subs;
        }

        /// <summary>From straight to twice the radius, then to the radius: each spiral takes half the curvature.</summary>
        private static Func<bool, List<AlignmentSubEntity>> TwoSpirals(double radius, double first, double second, SpiralType definition) =>
            cw => new List<AlignmentSubEntity> { Spiral(Inf, 2 * radius, first, cw, definition), Spiral(2 * radius, radius, second, cw, definition) };

        /// <summary>The radius of the arc after the two spirals from the attached line that passes both points.</summary>
        private double RadiusThrough(int id, bool after, Point2d q1, Point2d q2, double first, double second)
        {
            AlignmentEntity e = Entity(id);
            var at = after ? EndOf(e) : (e.Subs[0].StartPoint, e.Subs[0].StartDirection + Math.PI);
            AlignmentSubEntityLine line = AttachedLine(id, after);
            double length = line.Length;
            Point2d? origin = line.Origin;
            double? heading = line.Heading;
            double Miss(double logRadius)
            {
                try
                {
                    var arc = (AlignmentSubEntityArc)SlideToPass(id, after, at, TwoSpirals(Math.Exp(logRadius), first, second, SpiralType.Clothoid), Math.Exp(logRadius), q1, false).Last();
                    return (q2 - arc.CenterPoint).Length - arc.Radius;
                }
                catch (AcException) { return double.NaN; }
                finally
                {
                    line.Length = length;
                    line.Origin = origin;
                    line.Heading = heading;
                    alignment.Layout();
                }
            }
            return Math.Exp(Roots(Miss, Math.Log(1e-2), Math.Log(1e6), 1000).Cast<double?>().FirstOrDefault() ?? throw Cannot("no arc passes both points"));
        }

        /// <summary>The roots of f between lo and hi: where it changes sign over n steps, each narrowed by halving.</summary>
        private static List<double> Roots(Func<double, double> f, double lo, double hi, int n = 400)
        {
            var roots = new List<double>();
            double x0 = lo, f0 = f(lo);
            for (int i = 1; i <= n; i++)
            {
                double x1 = lo + (hi - lo) * i / n, f1 = f(x1);
                if (f0 * f1 <= 0 && !double.IsNaN(f0 * f1))
                {
                    double a = x0, b = x1, fa = f0;
                    for (int k = 0; k < 80; k++)
                    {
                        double m = (a + b) / 2, fm = f(m);
                        if (fa * fm <= 0) b = m; else { a = m; fa = fm; }
                    }
                    // A jump of f (an angle going round) is no root.
                    if (Math.Abs(f((a + b) / 2)) < 1e-6 && (roots.Count == 0 || Math.Abs(roots[roots.Count - 1] - (a + b) / 2) > 1e-9))
                        roots.Add((a + b) / 2);
                }
                x0 = x1;
                f0 = f1;
            }
            return roots;
        }

        /// <summary>The line ending the previous entity and the one starting the next, where they meet, and how much they turn.</summary>
        private (AlignmentSubEntityLine before, AlignmentSubEntityLine after, Point2d pi, double delta) Tangents(int previousEntity, int nextEntity)
        {
            AlignmentSubEntityLine before = AttachedLine(previousEntity, true), after = AttachedLine(nextEntity, false);
            Vector2d u1 = Dir(before.StartDirection), u2 = Dir(after.StartDirection);
            double det = Cross(u1, u2);
            if (Math.Abs(det) < 1e-12)
                throw Cannot("the lines are parallel");
            Point2d pi = before.StartPoint + Mul(u1, Cross(after.StartPoint - before.StartPoint, u2) / det);
            return (before, after, pi, Norm(after.StartDirection - before.StartDirection));
        }

        private static (double turn, bool clockwise) Turn(double delta, bool major) => major ? (2 * Math.PI - Math.Abs(delta), delta > 0) : (Math.Abs(delta), delta < 0);

        /// <summary>Lays the group from the first line so that it ends on the second.</summary>
        private static List<AlignmentSubEntity> Fit(AlignmentSubEntityLine before, AlignmentSubEntityLine after, Point2d pi, List<AlignmentSubEntity> subs)
        {
            var end = Lay(subs, (Point2d.Origin, before.StartDirection));
            Vector2d u1 = Dir(before.StartDirection), u2 = Dir(after.StartDirection);
            Lay(subs, (pi + Mul(u1, -(Cross(end.p - Point2d.Origin, u2) / Cross(u1, u2))), before.StartDirection));
            return subs;
        }

        /// <summary>Puts the group between the two lines, cutting or lengthening them to its ends.</summary>
        private T Join<T>(int previousEntity, AlignmentSubEntityLine before, AlignmentSubEntityLine after, Point2d pi, List<AlignmentSubEntity> subs, Func<List<AlignmentSubEntity>, T> wrap) where T : AlignmentEntity
        {
            Fit(before, after, pi, subs);
            Point2d start = subs[0].StartPoint, end = subs[subs.Count - 1].EndPoint;
            double kept = Dot(start - before.StartPoint, Dir(before.StartDirection)), cut = Dot(end - after.StartPoint, Dir(after.StartDirection));
            if (kept <= 1e-9 || after.Length - cut <= 1e-9)
                throw Cannot("the lines are too short for it");
            before.Length = kept;
            after.Origin = end;
            after.Heading = after.StartDirection;
            after.Length -= cut;
            return Place(wrap(subs), After(previousEntity), null);
        }

        /// <summary>
        /// The first arc's sweep as the constraint asks: given by an arc's angle or length, or found so that the
        /// group's tangent lengths, start, end or an arc's pass point are as given.
        /// </summary>
        private static double Share(string by, object value, double total, double lo, double hi, Func<double, List<AlignmentSubEntity>> make,
            AlignmentSubEntityLine before, AlignmentSubEntityLine after, Point2d pi, int arc1, int arc2, double r1, double r2, Func<double, double> second = null)
        {
            second = second ?? (x => total - x);
            Func<double, double> miss;
            switch (by)
            {
                case "Arc1Angle": return (double)value;
                case "Arc1Length": return (double)value / r1;
                case "Arc2Angle": miss = x => second(x) - (double)value; break;
                case "Arc2Length": miss = x => second(x) - (double)value / r2; break;
                case "Tan1Length": miss = x => (pi - Fit(before, after, pi, make(x))[0].StartPoint).Length - (double)value; break;
                case "Tan2Length": miss = x => (Fit(before, after, pi, make(x)).Last().EndPoint - pi).Length - (double)value; break;
                case "StartPoint": miss = x => (pi - Fit(before, after, pi, make(x))[0].StartPoint).Length - (pi - (Point2d)value).Length; break;
                case "EndPoint": miss = x => (Fit(before, after, pi, make(x)).Last().EndPoint - pi).Length - ((Point2d)value - pi).Length; break;
                case "Arc1PassPt": miss = x => ((Point2d)value - ((AlignmentSubEntityArc)Fit(before, after, pi, make(x))[arc1]).CenterPoint).Length - r1; break;
                default: miss = x => ((Point2d)value - ((AlignmentSubEntityArc)Fit(before, after, pi, make(x))[arc2]).CenterPoint).Length - r2; break;
            }
            return Roots(miss, lo, hi).Cast<double?>().FirstOrDefault() ?? throw Cannot("no group of these values meets the constraint " + by);
        }

        /// <summary>
        /// The line tangent to both arcs, after a spiral from the first arc and before one into the second: it is
        /// tangent to the circles the spirals shift it to. Gives the sub-entities and the line's length.
        /// </summary>
        private static (List<AlignmentSubEntity> subs, double length) Tangent(AlignmentSubEntityArc first, AlignmentSubEntityArc second, double length1, double length2, SpiralType definition = SpiralType.Clothoid)
        {
            (double shift, double along) Shift(double radius, double length)
            {
                if (length == 0)
                    return (0, 0);
                var end = Lay(new List<AlignmentSubEntity> { Spiral(Inf, radius, length, false, definition) }, (Point2d.Origin, 0));
                return (end.p.Y + radius * Math.Cos(end.a) - radius, end.p.X - radius * Math.Sin(end.a));
            }
            var (p1, x1) = Shift(first.Radius, length1);
            var (p2, x2) = Shift(second.Radius, length2);
            double rho1 = (first.Clockwise ? -1 : 1) * (first.Radius + p1), rho2 = (second.Clockwise ? -1 : 1) * (second.Radius + p2);
            Vector2d between = second.CenterPoint - first.CenterPoint;
            if (Math.Abs(rho2 - rho1) >= between.Length)
                throw Cannot("no line is tangent to both arcs");
            double heading = Angle(between) - Math.Asin((rho2 - rho1) / between.Length);
            Vector2d u = Dir(heading);
            Point2d start = first.CenterPoint + Mul(Left(u), -rho1) + Mul(u, x1), end = second.CenterPoint + Mul(Left(u), -rho2) + Mul(u, -x2);
            double tangent = Dot(end - start, u);
            var subs = new List<AlignmentSubEntity>();
            if (length1 > 0)
            {
                // The first spiral, laid backward from the line into the first arc, then turned round.
                var back = Lay(new List<AlignmentSubEntity> { Spiral(Inf, first.Radius, length1, !first.Clockwise, definition) }, (start, heading + Math.PI));
                subs.AddRange(Lay((back.p, back.a + Math.PI), Spiral(first.Radius, Inf, length1, first.Clockwise, definition)));
            }
            subs.AddRange(Lay((start, heading), Line(tangent)));
            if (length2 > 0)
                subs.AddRange(Lay((end, heading), Spiral(Inf, second.Radius, length2, second.Clockwise, definition)));
            return (subs, tangent);
        }

        private T BetweenArcs<T>(int previousEntity, int nextEntity, double length1, double length2, SpiralType definition, Func<List<AlignmentSubEntity>, T> wrap) where T : AlignmentEntity
        {
            AlignmentSubEntityArc first = AttachedArc(previousEntity, true), second = AttachedArc(nextEntity, false);
            var (subs, tangent) = Tangent(first, second, length1, length2, definition);
            if (tangent < -1e-9)
                throw Cannot("the arcs are too close for the line");
            Point2d start = subs[0].StartPoint, end = subs[subs.Count - 1].EndPoint;
            CutArc(second, false, end);
            CutArc(first, true, start);
            return Place(wrap(subs), After(previousEntity), null);
        }
    }
}
