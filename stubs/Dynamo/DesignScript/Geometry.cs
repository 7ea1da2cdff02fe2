// Stand-in for Dynamo's geometry library (Autodesk.DesignScript.Geometry): points, vectors,
// planes, coordinate systems and bounding boxes with their real maths; curves (lines, arcs,
// circles, ellipses, helices, NURBS, polycurves) evaluated for real by a parameter 0..1 along
// them. Surfaces, solids and meshes are kept plain: they hold their defining points and move
// with them, but no solid modelling is done.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Autodesk.DesignScript.Geometry
{
    public abstract class DesignScriptEntity : IDisposable
    {
        /// <summary>
        /// Does nothing in this stub, so a disposed entity stays fully usable. In Dynamo, Dispose
        /// releases the geometry kernel's object behind the entity.
        /// </summary>
        public void Dispose() { }
    }

    public abstract class Geometry : DesignScriptEntity
    {
        /// <summary>The same shape with every defining point moved by the map.</summary>
        internal abstract Geometry Map(Func<Point, Point> map);

        /// <summary>Points enough to bound the shape.</summary>
        internal abstract IEnumerable<Point> Samples();

        public Geometry Transform(CoordinateSystem cs) => Map(cs.ToGlobal);
        public Geometry Transform(CoordinateSystem fromCoordinateSystem, CoordinateSystem contextCoordinateSystem)
        {
            CoordinateSystem inverse = fromCoordinateSystem.Inverse();
            return Map(p => contextCoordinateSystem.ToGlobal(inverse.ToGlobal(p)));
        }
        public Geometry Translate(Vector direction) => Map(p => p.Add(direction));
        public Geometry Translate(double xTranslation, double yTranslation, double zTranslation) => Translate(Vector.ByCoordinates(xTranslation, yTranslation, zTranslation));
        public Geometry Translate(Vector direction, double distance) => Translate(direction.Normalized().Scale(distance));
        public Geometry Scale(double amount) => Map(p => Point.ByCoordinates(p.X * amount, p.Y * amount, p.Z * amount));
        public Geometry Rotate(Point origin, Vector axis, double degrees)
        {
            Vector k = axis.Normalized();
            double a = degrees * Math.PI / 180, c = Math.Cos(a), s = Math.Sin(a);
            return Map(p =>
            {
                Vector v = Vector.ByTwoPoints(origin, p);
                Vector r = v.Scale(c).Add(k.Cross(v).Scale(s)).Add(k.Scale(k.Dot(v) * (1 - c)));
                return origin.Add(r);
            });
        }
        public BoundingBox BoundingBox => BoundingBox.ByPoints(Samples());
        /// <summary>Where the two meet: for a line, its crossing points with a plane, a line or a curve (found along the other curve's pieces).</summary>
        public Geometry[] Intersect(Geometry other)
        {
            if (this is Line line)
                return line.Meet(other).ToArray();
            if (other is Line l)
                return l.Meet(this).ToArray();
            if (this is Curve c && other is Curve)
                return c.ApproximateWithArcAndLineSegments().OfType<Line>().SelectMany(x => x.Meet(other)).ToArray();
            // Every pair that neither includes a line nor is two curves gives an empty array in
            // this stub. That covers, for example, a surface with a plane, or a solid with
            // anything. Dynamo computes those intersections.
            return new Geometry[0];
        }

        public bool DoesIntersect(Geometry other) => Intersect(other).Length > 0;

        /// <summary>A polycurve's pieces; any other shape alone.</summary>
        public Geometry[] Explode() => this is PolyCurve pc ? pc.Curves() : new Geometry[] { this };

        /// <summary>
        /// This stub measures only between sample points: a line's two ends, 65 points along other
        /// curves, and the points a surface or solid stores. Dynamo gives the true least distance.
        /// For example, point (5,1,0) to the line from (0,0,0) to (10,0,0) gives √26 ≈ 5.10 here,
        /// where the true distance is 1.
        /// </summary>
        public double DistanceTo(Geometry other) => Samples().SelectMany(p => other.Samples().Select(q => p.DistanceTo(q))).DefaultIfEmpty(0).Min();

        /// <summary>No solid modelling kernel reads SAT files here.</summary>
        public static Geometry[] ImportFromSAT(string filePath) => throw new NotSupportedException("SAT import needs a solid modelling kernel: " + filePath);
    }

    public class Vector : DesignScriptEntity
    {
        private Vector(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);

        public static Vector ByCoordinates(double x, double y, double z) => new Vector(x, y, z);
        public static Vector ByCoordinates(double x, double y, double z, bool normalized) => normalized ? new Vector(x, y, z).Normalized() : new Vector(x, y, z);
        public static Vector ByTwoPoints(Point start, Point end) => new Vector(end.X - start.X, end.Y - start.Y, end.Z - start.Z);
        public static Vector XAxis() => new Vector(1, 0, 0);
        public static Vector YAxis() => new Vector(0, 1, 0);
        public static Vector ZAxis() => new Vector(0, 0, 1);

        public Vector Add(Vector v) => new Vector(X + v.X, Y + v.Y, Z + v.Z);
        public Vector Subtract(Vector v) => new Vector(X - v.X, Y - v.Y, Z - v.Z);
        public Vector Scale(double f) => new Vector(X * f, Y * f, Z * f);
        public Vector Reverse() => Scale(-1);
        public double Dot(Vector v) => X * v.X + Y * v.Y + Z * v.Z;
        public Vector Cross(Vector v) => new Vector(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);
        public Vector Normalized() => Length == 0 ? this : Scale(1 / Length);
        public Point AsPoint() => Point.ByCoordinates(X, Y, Z);
        public bool IsAlmostEqualTo(Vector other) => Math.Abs(X - other.X) <= 1e-6 && Math.Abs(Y - other.Y) <= 1e-6 && Math.Abs(Z - other.Z) <= 1e-6;
        public bool IsParallel(Vector other) => Cross(other).Length <= 1e-9 * Math.Max(1, Length * other.Length);
        public Vector Transform(CoordinateSystem cs) => cs.XAxis.Scale(X).Add(cs.YAxis.Scale(Y)).Add(cs.ZAxis.Scale(Z));

        /// <summary>The vector turned about the axis by the angle in degrees, anticlockwise looking down the axis (Rodrigues).</summary>
        public Vector Rotate(Vector axis, double degrees)
        {
            Vector k = axis.Normalized();
            double a = degrees * Math.PI / 180, c = Math.Cos(a), s = Math.Sin(a);
            return Scale(c).Add(k.Cross(this).Scale(s)).Add(k.Scale(k.Dot(this) * (1 - c)));
        }

        /// <summary>Angle between the two, 0..180 degrees.</summary>
        public double AngleWithVector(Vector otherVector)
        {
            double d = Length * otherVector.Length;
            return d == 0 ? 0 : Math.Acos(Math.Max(-1, Math.Min(1, Dot(otherVector) / d))) * 180 / Math.PI;
        }

        /// <summary>Angle from this vector to the other, counter-clockwise about the axis, 0..360 degrees.</summary>
        public double AngleAboutAxis(Vector otherVector, Vector rotationAxis)
        {
            Vector k = rotationAxis.Normalized();
            double a = Math.Atan2(Cross(otherVector).Dot(k), Dot(otherVector)) * 180 / Math.PI;
            return a < 0 ? a + 360 : a;
        }

        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "Vector(X = {0:0.000}, Y = {1:0.000}, Z = {2:0.000}, Length = {3:0.000})", X, Y, Z, Length);
    }

    public class Point : Geometry
    {
        private Point(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }

        public static Point ByCoordinates(double x, double y) => new Point(x, y, 0);
        public static Point ByCoordinates(double x, double y, double z) => new Point(x, y, z);
        public static Point Origin() => new Point(0, 0, 0);
        public static Point ByCartesianCoordinates(CoordinateSystem cs, double x = 0, double y = 0, double z = 0) => cs.ToGlobal(new Point(x, y, z));
        public static Point ByCylindricalCoordinates(CoordinateSystem cs, double angle = 0, double elevation = 0, double radius = 1)
        {
            double a = angle * Math.PI / 180;
            return ByCartesianCoordinates(cs, radius * Math.Cos(a), radius * Math.Sin(a), elevation);
        }

        /// <summary>The points less those within the tolerance of one kept before them.</summary>
        public static IEnumerable<Point> PruneDuplicates(IEnumerable<Point> points, double tolerance = 0.001)
        {
            var kept = new List<Point>();
            foreach (Point p in points)
                if (!kept.Any(k => k.DistanceTo(p) <= tolerance))
                    kept.Add(p);
            return kept;
        }

        public double DistanceTo(Point other) => Vector.ByTwoPoints(this, other).Length;
        public Point Add(Vector vectorToAdd) => new Point(X + vectorToAdd.X, Y + vectorToAdd.Y, Z + vectorToAdd.Z);
        public Point Subtract(Vector vectorToSubtract) => Add(vectorToSubtract.Reverse());
        public Vector AsVector() => Vector.ByCoordinates(X, Y, Z);
        public Point Project(Plane plane) => Subtract(plane.Normal.Normalized().Scale(Vector.ByTwoPoints(plane.Origin, this).Dot(plane.Normal.Normalized())));

        internal override Geometry Map(Func<Point, Point> map) => map(this);
        internal override IEnumerable<Point> Samples() => new[] { this };
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "Point(X = {0:0.000}, Y = {1:0.000}, Z = {2:0.000})", X, Y, Z);
    }

    public class CoordinateSystem : Geometry
    {
        private CoordinateSystem(Point origin, Vector x, Vector y, Vector z) { Origin = origin; XAxis = x; YAxis = y; ZAxis = z; }
        public Point Origin { get; }
        public Vector XAxis { get; }
        public Vector YAxis { get; }
        public Vector ZAxis { get; }
        public Plane XYPlane => Plane.ByOriginXAxisYAxis(Origin, XAxis, YAxis);
        public Plane YZPlane => Plane.ByOriginXAxisYAxis(Origin, YAxis, ZAxis);
        public Plane ZXPlane => Plane.ByOriginXAxisYAxis(Origin, ZAxis, XAxis);
        public double XScaleFactor => XAxis.Length;

        public static CoordinateSystem Identity() => ByOrigin(0, 0, 0);
        public static CoordinateSystem ByOrigin(double x, double y, double z = 0) => ByOrigin(Point.ByCoordinates(x, y, z));
        public static CoordinateSystem ByOrigin(Point origin) => new CoordinateSystem(origin, Vector.XAxis(), Vector.YAxis(), Vector.ZAxis());
        public static CoordinateSystem ByPlane(Plane plane) => plane.ToCoordinateSystem();

        /// <summary>Axes made orthonormal: X as given, Z square to X and Y, Y = Z x X.</summary>
        public static CoordinateSystem ByOriginVectors(Point origin, Vector xAxis, Vector yAxis)
        {
            Vector x = xAxis.Normalized(), z = xAxis.Cross(yAxis).Normalized();
            return new CoordinateSystem(origin, x, z.Cross(x), z);
        }

        public static CoordinateSystem ByOriginVectors(Point origin, Vector xAxis, Vector yAxis, Vector zAxis) => new CoordinateSystem(origin, xAxis, yAxis, zAxis);

        internal Point ToGlobal(Point p) => Origin.Add(XAxis.Scale(p.X)).Add(YAxis.Scale(p.Y)).Add(ZAxis.Scale(p.Z));

        public CoordinateSystem Inverse()
        {
            // Rows of the inverse of the axes' matrix, by cofactors.
            Vector a = XAxis, b = YAxis, c = ZAxis;
            double det = a.Dot(b.Cross(c));
            Vector r0 = b.Cross(c).Scale(1 / det), r1 = c.Cross(a).Scale(1 / det), r2 = a.Cross(b).Scale(1 / det);
            Vector x = Vector.ByCoordinates(r0.X, r1.X, r2.X), y = Vector.ByCoordinates(r0.Y, r1.Y, r2.Y), z = Vector.ByCoordinates(r0.Z, r1.Z, r2.Z);
            Vector o = Origin.AsVector();
            return new CoordinateSystem(Point.ByCoordinates(-r0.Dot(o), -r1.Dot(o), -r2.Dot(o)), x, y, z);
        }

        public new CoordinateSystem Rotate(Point origin, Vector axis, double degrees) => (CoordinateSystem)base.Rotate(origin, axis, degrees);
        public new CoordinateSystem Scale(double amount) => new CoordinateSystem(Point.ByCoordinates(Origin.X * amount, Origin.Y * amount, Origin.Z * amount), XAxis.Scale(amount), YAxis.Scale(amount), ZAxis.Scale(amount));

        internal override Geometry Map(Func<Point, Point> map)
        {
            Point o = map(Origin);
            return new CoordinateSystem(o, Vector.ByTwoPoints(o, map(Origin.Add(XAxis))), Vector.ByTwoPoints(o, map(Origin.Add(YAxis))), Vector.ByTwoPoints(o, map(Origin.Add(ZAxis))));
        }

        internal override IEnumerable<Point> Samples() => new[] { Origin };
        public override string ToString() => $"CoordinateSystem(Origin = {Origin}, XAxis = {XAxis}, YAxis = {YAxis}, ZAxis = {ZAxis})";
    }

    public class Plane : Geometry
    {
        private Plane(Point origin, Vector x, Vector y) { Origin = origin; XAxis = x.Normalized(); YAxis = y.Normalized(); }
        public Point Origin { get; }
        public Vector XAxis { get; }
        public Vector YAxis { get; }
        public Vector Normal => XAxis.Cross(YAxis).Normalized();

        /// <summary>The X axis follows the host's arbitrary-axis rule: world Y x normal near the Z axis, else world Z x normal.</summary>
        public static Plane ByOriginNormal(Point origin, Vector normal)
        {
            Vector n = normal.Normalized();
            Vector x = (Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Vector.YAxis() : Vector.ZAxis()).Cross(n).Normalized();
            return new Plane(origin, x, n.Cross(x));
        }

        public static Plane ByOriginXAxisYAxis(Point origin, Vector xAxis, Vector yAxis)
        {
            Vector n = xAxis.Cross(yAxis).Normalized();
            return new Plane(origin, xAxis, n.Cross(xAxis.Normalized()));
        }

        public static Plane ByOriginNormalXAxis(Point origin, Vector normal, Vector xAxis) => new Plane(origin, xAxis, normal.Normalized().Cross(xAxis.Normalized()));
        public static Plane XY() => new Plane(Point.Origin(), Vector.XAxis(), Vector.YAxis());
        public static Plane YZ() => new Plane(Point.Origin(), Vector.YAxis(), Vector.ZAxis());
        public static Plane XZ() => new Plane(Point.Origin(), Vector.XAxis(), Vector.ZAxis());
        public CoordinateSystem ToCoordinateSystem() => CoordinateSystem.ByOriginVectors(Origin, XAxis, YAxis, Normal);

        internal override Geometry Map(Func<Point, Point> map)
        {
            Point o = map(Origin);
            return ByOriginXAxisYAxis(o, Vector.ByTwoPoints(o, map(Origin.Add(XAxis))), Vector.ByTwoPoints(o, map(Origin.Add(YAxis))));
        }

        internal override IEnumerable<Point> Samples() => new[] { Origin };
        public override string ToString() => $"Plane(Origin = {Origin}, Normal = {Normal})";
    }

    public class BoundingBox : DesignScriptEntity
    {
        private BoundingBox(Point min, Point max) { MinPoint = min; MaxPoint = max; }
        public Point MinPoint { get; }
        public Point MaxPoint { get; }

        internal static BoundingBox ByPoints(IEnumerable<Point> points)
        {
            var list = points.ToList();
            if (list.Count == 0)
                return new BoundingBox(Point.Origin(), Point.Origin());
            return new BoundingBox(Point.ByCoordinates(list.Min(p => p.X), list.Min(p => p.Y), list.Min(p => p.Z)),
                Point.ByCoordinates(list.Max(p => p.X), list.Max(p => p.Y), list.Max(p => p.Z)));
        }

        public static BoundingBox ByGeometry(Geometry geom) => geom.BoundingBox;
        public static BoundingBox ByGeometry(IEnumerable<Geometry> geom) => ByPoints(geom.SelectMany(g => g.Samples()));
        public static BoundingBox ByCorners(Point min, Point max) => ByPoints(new[] { min, max });
        public bool Contains(Point point) => point.X >= MinPoint.X && point.X <= MaxPoint.X && point.Y >= MinPoint.Y && point.Y <= MaxPoint.Y && point.Z >= MinPoint.Z && point.Z <= MaxPoint.Z;
        public bool Intersects(BoundingBox other) => !(other.MinPoint.X > MaxPoint.X || other.MaxPoint.X < MinPoint.X || other.MinPoint.Y > MaxPoint.Y || other.MaxPoint.Y < MinPoint.Y || other.MinPoint.Z > MaxPoint.Z || other.MaxPoint.Z < MinPoint.Z);
        public Cuboid ToCuboid() => Cuboid.ByCorners(MinPoint, MaxPoint);
        public override string ToString() => $"BoundingBox(MinPoint = {MinPoint}, MaxPoint = {MaxPoint})";
    }

    /// <summary>A curve evaluated by a parameter from 0 (start) to 1 (end).</summary>
    public abstract class Curve : Geometry
    {
        private const int Steps = 256;

        /// <summary>The point at a parameter 0..1.</summary>
        internal abstract Point At(double t);

        public Point StartPoint => At(0);
        public Point EndPoint => At(1);
        /// <summary>
        /// In this stub the length is a sum of 256 chords at equal parameter steps. It is never
        /// longer than the true length and is short on curved pieces. Line, Arc, Circle and
        /// PolyCurve override it with exact sums. Dynamo gives the exact length for every curve.
        /// </summary>
        public virtual double Length => Enumerable.Range(0, Steps).Sum(i => At(i / (double)Steps).DistanceTo(At((i + 1) / (double)Steps)));
        public bool IsClosed => StartPoint.DistanceTo(EndPoint) < 1e-6;

        public Point PointAtParameter(double param = 0) => At(param);

        public Vector TangentAtParameter(double param = 0)
        {
            double h = 1e-6, a = Math.Max(0, param - h), b = Math.Min(1, param + h);
            return Vector.ByTwoPoints(At(a), At(b)).Normalized();
        }

        /// <summary>Newell's normal of the curve's points: +Z for a counter-clockwise curve in the XY plane, zero for a straight one.</summary>
        public Vector Normal
        {
            get
            {
                var pts = Samples().ToList();
                double x = 0, y = 0, z = 0;
                for (int i = 0; i < pts.Count; i++)
                {
                    Point p = pts[i], q = pts[(i + 1) % pts.Count];
                    x += (p.Y - q.Y) * (p.Z + q.Z);
                    y += (p.Z - q.Z) * (p.X + q.X);
                    z += (p.X - q.X) * (p.Y + q.Y);
                }
                var n = Vector.ByCoordinates(x, y, z);
                return n.Length < 1e-9 ? Vector.ByCoordinates(0, 0, 0) : n.Normalized();
            }
        }

        public bool IsPlanar
        {
            get
            {
                Vector n = Normal;
                if (n.Length == 0)
                    return true;
                Point o = StartPoint;
                return Samples().All(p => Math.Abs(Vector.ByTwoPoints(o, p).Dot(n)) < 1e-6);
            }
        }

        public Vector NormalAtParameter(double param = 0)
        {
            Vector n = Normal.Length == 0 ? Vector.ZAxis() : Normal;
            return TangentAtParameter(param).Cross(n).Normalized();
        }

        /// <summary>Origin on the curve, Y along the tangent, Z the curve's normal (world Z for a straight curve), X = Y x Z.</summary>
        public CoordinateSystem CoordinateSystemAtParameter(double param = 0)
        {
            Vector y = TangentAtParameter(param), z = Normal.Length == 0 ? Vector.ZAxis() : Normal;
            if (y.IsParallel(z))
                z = Vector.XAxis();
            Vector x = y.Cross(z).Normalized();
            return CoordinateSystem.ByOriginVectors(At(param), x, y, x.Cross(y).Normalized());
        }

        /// <summary>The parameter of the curve's point nearest to the given point.</summary>
        public double ParameterAtPoint(Point point)
        {
            int best = 0;
            double bestD = double.MaxValue;
            for (int i = 0; i <= Steps * 2; i++)
            {
                double d = At(i / (Steps * 2.0)).DistanceTo(point);
                if (d < bestD) { bestD = d; best = i; }
            }
            double lo = Math.Max(0, (best - 1) / (Steps * 2.0)), hi = Math.Min(1, (best + 1) / (Steps * 2.0));
            for (int k = 0; k < 60; k++)
            {
                double m1 = lo + (hi - lo) / 3, m2 = hi - (hi - lo) / 3;
                if (At(m1).DistanceTo(point) < At(m2).DistanceTo(point)) hi = m2; else lo = m1;
            }
            return (lo + hi) / 2;
        }

        public Point ClosestPointTo(Point other) => At(ParameterAtPoint(other));
        public double SegmentLengthAtParameter(double parameter = 0) => Between(0, parameter);
        public double ParameterAtSegmentLength(double segmentLength = 0)
        {
            double lo = 0, hi = 1;
            for (int k = 0; k < 60; k++)
            {
                double m = (lo + hi) / 2;
                if (Between(0, m) < segmentLength) lo = m; else hi = m;
            }
            return (lo + hi) / 2;
        }
        public Point PointAtSegmentLength(double segmentLength = 0) => At(ParameterAtSegmentLength(segmentLength));
        public Point PointAtChordLength(double chordLength = 0, double parameterLocation = 0, bool forward = true)
        {
            double len = SegmentLengthAtParameter(parameterLocation) + (forward ? chordLength : -chordLength);
            return PointAtSegmentLength(len);
        }

        internal virtual double Between(double a, double b)
        {
            int n = Math.Max(1, (int)(Steps * Math.Abs(b - a)));
            double sum = 0;
            for (int i = 0; i < n; i++)
                sum += At(a + (b - a) * i / n).DistanceTo(At(a + (b - a) * (i + 1) / n));
            return sum;
        }

        /// <summary>Lines and arcs along the curve: itself when it is one, else lines between points on it.</summary>
        public Curve[] ApproximateWithArcAndLineSegments() => this is Line || this is Arc ? new[] { this } : this is PolyCurve pc ? pc.Curves().SelectMany(c => c.ApproximateWithArcAndLineSegments()).ToArray()
            : Enumerable.Range(0, 64).Select(i => (Curve)new Line(At(i / 64.0), At((i + 1) / 64.0))).ToArray();

        /// <summary>A polycurve's curves; any other curve is one piece.</summary>

        public virtual Curve Reverse() => new NurbsCurve(Enumerable.Range(0, Steps + 1).Select(i => At(1 - i / (double)Steps)).ToList());

        /// <summary>The curve projected square onto the plane.</summary>
        public Curve PullOntoPlane(Plane plane) => (Curve)Map(p => p.Project(plane));

        internal override IEnumerable<Point> Samples() => Enumerable.Range(0, 65).Select(i => At(i / 64.0));
    }

    public class Line : Curve
    {
        internal Line(Point start, Point end) { Start = start; End = end; }
        private Point Start { get; }
        private Point End { get; }
        public Vector Direction => Vector.ByTwoPoints(Start, End);

        public static Line ByStartPointEndPoint(Point startPoint, Point endPoint) => new Line(startPoint, endPoint);
        public static Line ByStartPointDirectionLength(Point startPoint, Vector direction, double length = 1) => new Line(startPoint, startPoint.Add(direction.Normalized().Scale(length)));
        public static Line ByBestFitThroughPoints(IEnumerable<Point> bestFitPoints)
        {
            var pts = bestFitPoints.ToList();
            // In this stub only the first and last points are used; Dynamo fits the line to all
            // the points. For (0,0,0), (5,3,0), (10,0,0) this gives the line along X whatever the
            // middle point is. An empty list throws from First.
            return new Line(pts.First(), pts.Last());
        }

        internal override Point At(double t) => Point.ByCoordinates(Start.X + (End.X - Start.X) * t, Start.Y + (End.Y - Start.Y) * t, Start.Z + (End.Z - Start.Z) * t);
        public override double Length => Start.DistanceTo(End);
        internal override double Between(double a, double b) => Math.Abs(b - a) * Length;
        public override Curve Reverse() => new Line(End, Start);
        /// <summary>The points where this segment meets a plane or another curve.</summary>
        internal IEnumerable<Point> Meet(Geometry other)
        {
            Vector d = Direction;
            if (other is Plane plane)
            {
                double den = d.Dot(plane.Normal);
                if (Math.Abs(den) < 1e-12)
                    yield break;
                double t = Vector.ByTwoPoints(Start, plane.Origin).Dot(plane.Normal) / den;
                if (t >= -1e-9 && t <= 1 + 1e-9)
                    yield return At(t);
                yield break;
            }
            if (!(other is Curve curve))
                yield break;
            // A point where two pieces of the other curve join is one crossing.
            var met = new List<Point>();
            foreach (Line o in curve.ApproximateWithArcAndLineSegments().Select(c => c as Line ?? null).Where(c => c != null)
                .Concat(curve.ApproximateWithArcAndLineSegments().Where(c => !(c is Line)).SelectMany(c => Enumerable.Range(0, 64).Select(i => new Line(c.At(i / 64.0), c.At((i + 1) / 64.0))))))
            {
                // Closest points of the two segments; they meet where these coincide.
                Vector e = o.Direction, w = Vector.ByTwoPoints(o.Start, Start);
                double a = d.Dot(d), b = d.Dot(e), cc = e.Dot(e), dd = d.Dot(w), ee = e.Dot(w), den = a * cc - b * b;
                if (Math.Abs(den) < 1e-12)
                    continue;
                double s = (b * ee - cc * dd) / den, t = (a * ee - b * dd) / den;
                if (s < -1e-9 || s > 1 + 1e-9 || t < -1e-9 || t > 1 + 1e-9)
                    continue;
                Point p = At(s);
                if (p.DistanceTo(o.At(t)) < 1e-6 && !met.Any(q => q.DistanceTo(p) < 1e-6))
                {
                    met.Add(p);
                    yield return p;
                }
            }
        }

        public Curve ExtendEnd(double distance) => new Line(Start, End.Add(Direction.Normalized().Scale(distance)));
        public Curve ExtendStart(double distance) => new Line(Start.Subtract(Direction.Normalized().Scale(distance)), End);
        internal override Geometry Map(Func<Point, Point> map) => new Line(map(Start), map(End));
        internal override IEnumerable<Point> Samples() => new[] { Start, End };
        public override string ToString() => $"Line(StartPoint = {Start}, EndPoint = {End}, Direction = {Direction})";
    }

    /// <summary>A circular arc: centre, radius, the plane's normal and start direction, a sweep counter-clockwise about the normal.</summary>
    public class Arc : Curve
    {
        internal Arc(Point center, double radius, Vector normal, Vector startDirection, double sweepRadians)
        {
            CenterPoint = center; Radius = radius; Normal0 = normal.Normalized(); X0 = startDirection.Normalized(); Sweep = sweepRadians;
        }
        private Vector Normal0 { get; }
        private Vector X0 { get; }
        private double Sweep { get; }
        public Point CenterPoint { get; }
        public double Radius { get; }
        public new Vector Normal => Normal0;
        public double StartAngle => Vector.XAxis().AngleAboutAxis(X0, Normal0);
        public double SweepAngle => Sweep * 180 / Math.PI;
        public double EndAngle => StartAngle + SweepAngle;

        internal static Point OnCircle(Point c, double r, Vector x, Vector n, double a)
        {
            Vector y = n.Cross(x);
            return c.Add(x.Scale(r * Math.Cos(a))).Add(y.Scale(r * Math.Sin(a)));
        }

        internal override Point At(double t) => OnCircle(CenterPoint, Radius, X0, Normal0, Sweep * t);
        public override double Length => Math.Abs(Sweep) * Radius;
        internal override double Between(double a, double b) => Math.Abs(b - a) * Length;
        public override Curve Reverse() => new Arc(CenterPoint, Radius, Normal0.Reverse(), Vector.ByTwoPoints(CenterPoint, EndPoint), Sweep);

        public static Arc ByThreePoints(Point firstPoint, Point secondPoint, Point thirdPoint)
        {
            Vector a = Vector.ByTwoPoints(firstPoint, secondPoint), b = Vector.ByTwoPoints(firstPoint, thirdPoint);
            Vector n = a.Cross(b);
            if (n.Length < 1e-12)
                throw new ArgumentException("The three points are on one line");
            // Circumcentre of the triangle.
            Vector c = b.Cross(n).Scale(a.Dot(a)).Add(n.Cross(a).Scale(b.Dot(b))).Scale(1 / (2 * n.Dot(n)));
            Point center = firstPoint.Add(c);
            n = n.Normalized();
            Vector x = Vector.ByTwoPoints(center, firstPoint);
            double sweep = x.AngleAboutAxis(Vector.ByTwoPoints(center, thirdPoint), n) * Math.PI / 180;
            return new Arc(center, x.Length, n, x, sweep);
        }

        public static Arc ByCenterPointStartPointEndPoint(Point centerPoint, Point startPoint, Point endPoint)
        {
            Vector x = Vector.ByTwoPoints(centerPoint, startPoint), e = Vector.ByTwoPoints(centerPoint, endPoint);
            Vector n = x.Cross(e);
            n = n.Length < 1e-12 ? Vector.ZAxis() : n.Normalized();
            return new Arc(centerPoint, x.Length, n, x, x.AngleAboutAxis(e, n) * Math.PI / 180);
        }

        public static Arc ByCenterPointRadiusAngle(Point center, double radius, double startAngle, double endAngle, Vector normal)
        {
            Plane plane = Plane.ByOriginNormal(center, normal);
            double a = startAngle * Math.PI / 180;
            Vector x = plane.XAxis.Scale(Math.Cos(a)).Add(plane.YAxis.Scale(Math.Sin(a)));
            return new Arc(center, radius, normal, x, (endAngle - startAngle) * Math.PI / 180);
        }

        public static Arc ByBestFitThroughPoints(IEnumerable<Point> points)
        {
            var pts = points.ToList();
            // In this stub the arc passes through exactly three points: the first, the one at
            // index Count / 2, and the last. Dynamo fits all the points. If those three lie on one
            // line, ByThreePoints throws.
            return ByThreePoints(pts.First(), pts[pts.Count / 2], pts.Last());
        }

        internal override Geometry Map(Func<Point, Point> map) => ByThreePoints(map(StartPoint), map(At(0.5)), map(EndPoint));
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "Arc(Normal = {0}, CenterPoint = {1}, Radius = {2:0.000}, StartAngle = {3:0.000}, SweepAngle = {4:0.000})", Normal0, CenterPoint, Radius, StartAngle, SweepAngle);
    }

    public class Circle : Curve
    {
        internal Circle(Point center, double radius, Vector normal)
        {
            CenterPoint = center; Radius = radius; N = normal.Normalized(); X0 = Plane.ByOriginNormal(center, normal).XAxis;
        }
        private Vector N { get; }
        private Vector X0 { get; }
        public Point CenterPoint { get; }
        public double Radius { get; }

        public static Circle ByCenterPointRadius(Point centerPoint, double radius = 1) => new Circle(centerPoint, radius, Vector.ZAxis());
        public static Circle ByCenterPointRadiusNormal(Point centerPoint, double radius, Vector normal) => new Circle(centerPoint, radius, normal);
        public static Circle ByThreePoints(Point p1, Point p2, Point p3)
        {
            Arc a = Arc.ByThreePoints(p1, p2, p3);
            return new Circle(a.CenterPoint, a.Radius, a.Normal);
        }

        internal override Point At(double t) => Arc.OnCircle(CenterPoint, Radius, X0, N, 2 * Math.PI * t);
        public override double Length => 2 * Math.PI * Radius;
        internal override Geometry Map(Func<Point, Point> map) => ByThreePoints(map(At(0)), map(At(1 / 3.0)), map(At(2 / 3.0)));
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "Circle(Normal = {0}, CenterPoint = {1}, Radius = {2:0.000})", N, CenterPoint, Radius);
    }

    public class EllipseArc : Curve
    {
        internal EllipseArc(Plane plane, double xRadius, double yRadius, double startAngle, double sweepAngle)
        {
            Plane = plane; MajorRadius = xRadius; MinorRadius = yRadius; StartAngle = startAngle; SweepAngle = sweepAngle;
        }
        public Plane Plane { get; }
        public double MajorRadius { get; }
        public double MinorRadius { get; }
        public double StartAngle { get; }
        public double SweepAngle { get; }
        public Point CenterPoint => Plane.Origin;

        public static EllipseArc ByPlaneRadiiAngles(Plane plane, double xRadius, double yRadius, double startAngle, double sweepAngle) => new EllipseArc(plane, xRadius, yRadius, startAngle, sweepAngle);

        internal override Point At(double t)
        {
            double a = (StartAngle + SweepAngle * t) * Math.PI / 180;
            return Plane.Origin.Add(Plane.XAxis.Scale(MajorRadius * Math.Cos(a))).Add(Plane.YAxis.Scale(MinorRadius * Math.Sin(a)));
        }

        internal override Geometry Map(Func<Point, Point> map)
        {
            Point o = map(Plane.Origin), x = map(Plane.Origin.Add(Plane.XAxis.Scale(MajorRadius))), y = map(Plane.Origin.Add(Plane.YAxis.Scale(MinorRadius)));
            Vector vx = Vector.ByTwoPoints(o, x), vy = Vector.ByTwoPoints(o, y);
            return new EllipseArc(Plane.ByOriginXAxisYAxis(o, vx, vy), vx.Length, vy.Length, StartAngle, SweepAngle);
        }
    }

    public class Ellipse : EllipseArc
    {
        private Ellipse(Plane plane, double xRadius, double yRadius) : base(plane, xRadius, yRadius, 0, 360) { }
        public static Ellipse ByPlaneRadii(Plane plane, double xRadius = 1, double yRadius = 1) => new Ellipse(plane, xRadius, yRadius);
    }

    public class Helix : Curve
    {
        private readonly Point axisPoint, start;
        private readonly Vector axis;
        private readonly double pitch, angle;

        private Helix(Point axisPoint, Vector axisDirection, Point startPoint, double pitch, double angleTurns)
        {
            this.axisPoint = axisPoint; axis = axisDirection.Normalized(); start = startPoint; this.pitch = pitch; angle = angleTurns;
        }

        /// <summary>The angle is in degrees; the pitch is the rise per full turn.</summary>
        public static Helix ByAxis(Point axisPoint, Vector axisDirection, Point startPoint, double pitch, double angleTurns) => new Helix(axisPoint, axisDirection, startPoint, pitch, angleTurns);

        internal override Point At(double t)
        {
            Vector r = Vector.ByTwoPoints(axisPoint, start);
            Point foot = axisPoint.Add(axis.Scale(r.Dot(axis)));
            Vector x = Vector.ByTwoPoints(foot, start);
            double a = angle * t * Math.PI / 180;
            return Arc.OnCircle(foot, x.Length, x.Normalized(), axis, a).Add(axis.Scale(pitch * angle * t / 360));
        }

        internal override Geometry Map(Func<Point, Point> map)
        {
            Point p = map(axisPoint);
            return new Helix(p, Vector.ByTwoPoints(p, map(axisPoint.Add(axis))), map(start), pitch, angle);
        }
    }

    /// <summary>A curve through or controlled by points: a clamped uniform B-spline of its control points.</summary>
    public class NurbsCurve : Curve
    {
        private readonly List<Point> points;
        private readonly int degree;

        internal NurbsCurve(List<Point> points, int degree = 1) { this.points = points; this.degree = Math.Max(1, Math.Min(degree, points.Count - 1)); }

        public int Degree => degree;
        public Point[] ControlPoints() => points.ToArray();

        public static NurbsCurve ByControlPoints(IEnumerable<Point> points, int degree = 3, bool closeCurve = false)
        {
            var list = points.ToList();
            if (closeCurve && list.Count > 0)
                list.Add(list[0]);
            return new NurbsCurve(list, degree);
        }

        /// <summary>Through the points: kept as the polyline that joins them.</summary>
        public static NurbsCurve ByPoints(IEnumerable<Point> points, int degree = 3) => new NurbsCurve(points.ToList(), 1);
        /// <summary>
        /// In this stub the result is a degree-1 polyline through the points, with a copy of the
        /// first point appended when closed. Dynamo interpolates a smooth curve through them.
        /// </summary>
        public static NurbsCurve ByPoints(IEnumerable<Point> points, bool closeCurve)
        {
            var list = points.ToList();
            if (closeCurve && list.Count > 0)
                list.Add(list[0]);
            return new NurbsCurve(list, 1);
        }

        internal override Point At(double t)
        {
            // de Boor on the clamped uniform knot vector.
            int n = points.Count - 1, p = degree;
            var knots = new double[n + p + 2];
            for (int i = 0; i < knots.Length; i++)
                knots[i] = i <= p ? 0 : i > n ? 1 : (i - p) / (double)(n - p + 1);
            int k = p;
            while (k < n && t >= knots[k + 1])
                k++;
            var d = Enumerable.Range(0, p + 1).Select(j => points[j + k - p].AsVector()).ToArray();
            for (int r = 1; r <= p; r++)
                for (int j = p; j >= r; j--)
                {
                    int i = j + k - p;
                    double den = knots[i + p + 1 - r] - knots[i];
                    double alpha = den == 0 ? 0 : (t - knots[i]) / den;
                    d[j] = d[j - 1].Scale(1 - alpha).Add(d[j].Scale(alpha));
                }
            return d[p].AsPoint();
        }

        internal override Geometry Map(Func<Point, Point> map) => new NurbsCurve(points.Select(map).ToList(), degree);
    }

    /// <summary>Curves joined end to end; its parameter runs along their lengths.</summary>
    public class PolyCurve : Curve
    {
        private readonly List<Curve> curves;

        internal PolyCurve(List<Curve> curves) { this.curves = curves; }

        public int NumberOfCurves => curves.Count;
        public Curve[] Curves() => curves.ToArray();
        public Curve CurveAtIndex(int index, bool endOrStart = false) => curves[endOrStart ? curves.Count - 1 - index : index];

        public static PolyCurve ByPoints(IEnumerable<Point> points, bool connectLastToFirst = false)
        {
            var list = points.ToList();
            if (connectLastToFirst)
                list.Add(list[0]);
            return new PolyCurve(list.Zip(list.Skip(1), (a, b) => (Curve)new Line(a, b)).ToList());
        }

        /// <summary>Chains the curves from the first one, reversing a curve whose end meets the chain.</summary>
        public static PolyCurve ByJoinedCurves(IEnumerable<Curve> curves, double joinTolerance = 0.001)
        {
            var left = curves.Where(c => c != null).ToList();
            if (left.Count == 0)
                throw new ArgumentException("No curves to join");
            var chain = new List<Curve> { left[0] };
            left.RemoveAt(0);
            while (left.Count > 0)
            {
                Point end = chain[chain.Count - 1].EndPoint, start = chain[0].StartPoint;
                Curve next = left.FirstOrDefault(c => c.StartPoint.DistanceTo(end) <= joinTolerance || c.EndPoint.DistanceTo(end) <= joinTolerance);
                if (next != null)
                {
                    left.Remove(next);
                    chain.Add(next.StartPoint.DistanceTo(end) <= joinTolerance ? next : next.Reverse());
                    continue;
                }
                Curve before = left.FirstOrDefault(c => c.EndPoint.DistanceTo(start) <= joinTolerance || c.StartPoint.DistanceTo(start) <= joinTolerance);
                if (before == null)
                    throw new ArgumentException("The curves do not join");
                left.Remove(before);
                chain.Insert(0, before.EndPoint.DistanceTo(start) <= joinTolerance ? before : before.Reverse());
            }
            return new PolyCurve(chain);
        }

        public override double Length => curves.Sum(c => c.Length);

        internal override Point At(double t)
        {
            double total = Length, target = t * total;
            foreach (Curve c in curves)
            {
                double l = c.Length;
                if (target <= l || c == curves[curves.Count - 1])
                    return c.PointAtParameter(l == 0 ? 0 : Math.Min(1, c.ParameterAtSegmentLength(target)));
                target -= l;
            }
            return curves[0].StartPoint;
        }

        public override Curve Reverse() => new PolyCurve(curves.Select(c => c.Reverse()).Reverse().ToList());
        public PolyCurve CloseWithLine() => new PolyCurve(curves.Concat(new[] { new Line(EndPoint, StartPoint) }).ToList());
        internal override Geometry Map(Func<Point, Point> map) => new PolyCurve(curves.Select(c => (Curve)c.Map(map)).ToList());
        internal override IEnumerable<Point> Samples() => curves.SelectMany(c => c.Samples());
        public override string ToString() => $"PolyCurve(NumberOfCurves = {NumberOfCurves})";
    }

    public class Polygon : PolyCurve
    {
        internal Polygon(List<Point> points) : base(points.Zip(points.Skip(1).Concat(points.Take(1)), (a, b) => (Curve)new Line(a, b)).ToList()) { Corners = points; }
        internal List<Point> Corners { get; }
        public static Polygon ByPoints(IEnumerable<Point> points) => new Polygon(points.ToList());
        public Point[] Points => Corners.ToArray();
        public Point Center() => Point.ByCoordinates(Corners.Average(p => p.X), Corners.Average(p => p.Y), Corners.Average(p => p.Z));
    }

    public class Rectangle : Polygon
    {
        private Rectangle(List<Point> points) : base(points) { }
        public double Width => Corners[0].DistanceTo(Corners[1]);
        public double Height => Corners[1].DistanceTo(Corners[2]);
        public static Rectangle ByCornerPoints(Point p1, Point p2, Point p3, Point p4) => new Rectangle(new List<Point> { p1, p2, p3, p4 });
        public static Rectangle ByWidthLength(double width = 1, double length = 1) => ByWidthLength(CoordinateSystem.Identity(), width, length);
        public static Rectangle ByWidthLength(CoordinateSystem cs, double width = 1, double length = 1) => ByWidthLength(cs.XYPlane, width, length);
        public static Rectangle ByWidthLength(Plane plane, double width = 1, double length = 1)
        {
            Vector x = plane.XAxis.Scale(width / 2), y = plane.YAxis.Scale(length / 2);
            Point o = plane.Origin;
            return new Rectangle(new List<Point> { o.Subtract(x).Subtract(y), o.Add(x).Subtract(y), o.Add(x).Add(y), o.Subtract(x).Add(y) });
        }
    }

    /// <summary>Surfaces, solids and meshes: kept plain, as the points that define them.</summary>
    public abstract class Topology : Geometry
    {
        internal List<Point> Points = new List<Point>();
        internal override IEnumerable<Point> Samples() => Points;
        internal override Geometry Map(Func<Point, Point> map)
        {
            var copy = (Topology)MemberwiseClone();
            copy.Points = Points.Select(map).ToList();
            return copy;
        }
        internal static T Of<T>(IEnumerable<Point> points) where T : Topology, new() => new T { Points = points.ToList() };
    }

    public class Surface : Topology
    {
        /// <summary>
        /// In this stub no surface is made; it only keeps the curve's sample points (two for a
        /// line, 65 for most curves). Dynamo builds a patch surface bounded by the closed curve.
        /// </summary>
        public static Surface ByPatch(Curve closedCurve) => Of<Surface>(closedCurve.Samples());
        /// <summary>
        /// In this stub both thickness and both_sides are ignored. The solid holds the surface's
        /// own points, so it has no depth and its bounding box is flat for a flat surface. Dynamo
        /// builds the thickened solid.
        /// </summary>
        public Solid Thicken(double thickness = 1, bool both_sides = true) => Of<Solid>(Points);
    }

    public class NurbsSurface : Surface
    {
        /// <summary>
        /// In this stub uDegree and vDegree are ignored. The surface is just the control points
        /// flattened row by row and is never evaluated, whereas Dynamo builds a NURBS surface from
        /// them.
        /// </summary>
        public static NurbsSurface ByControlPoints(Point[][] controlVertices, int uDegree = 3, int vDegree = 3) => Of<NurbsSurface>(controlVertices.SelectMany(r => r));
    }

    public class PolySurface : Surface { }

    public class Solid : Topology
    {
        /// <summary>
        /// In this stub no lofted solid is made; it only gathers each cross-section's sample
        /// points. The bounding box therefore spans the sections, but nothing lies between them.
        /// </summary>
        public static Solid ByLoft(IEnumerable<Curve> crossSections) => Of<Solid>(crossSections.SelectMany(c => c.Samples()));
        /// <summary>
        /// In this stub the result is this solid's points unchanged, and other is ignored. Dynamo
        /// subtracts other from this solid.
        /// </summary>
        public Solid Difference(Solid other) => Of<Solid>(Points);
        /// <summary>
        /// In this stub the result is this solid's points unchanged, and every solid in others is
        /// ignored. Dynamo subtracts them all.
        /// </summary>
        public Solid DifferenceAll(IEnumerable<Solid> others) => Of<Solid>(Points);
        /// <summary>
        /// In this stub the result just joins the two point lists, so its bounding box covers both
        /// solids even where they do not touch. Dynamo performs a boolean union.
        /// </summary>
        public Solid Union(Solid solid) => Of<Solid>(Points.Concat(solid.Points));
    }

    public class Cuboid : Solid
    {
        /// <summary>
        /// In this stub only the two given corners are stored: enough for BoundingBox and Map, but
        /// there are no faces or volume as in Dynamo's cuboid.
        /// </summary>
        public static Cuboid ByCorners(Point lowPoint, Point highPoint) => Of<Cuboid>(new[] { lowPoint, highPoint });
        public static Cuboid ByLengths(CoordinateSystem cs, double width = 1, double length = 1, double height = 1)
        {
            var pts = new List<Point>();
            foreach (double x in new[] { -width / 2, width / 2 })
                foreach (double y in new[] { -length / 2, length / 2 })
                    foreach (double z in new[] { -height / 2, height / 2 })
                        pts.Add(Point.ByCartesianCoordinates(cs, x, y, z));
            return Of<Cuboid>(pts);
        }
    }

    public class Sphere : Solid
    {
        /// <summary>
        /// In this stub the sphere is stored as two opposite corners of its bounding cube. With
        /// centre (0,0,0) and radius 1 these are (-1,-1,-1) and (1,1,1). BoundingBox matches the
        /// sphere, but DistanceTo measures to those corners rather than to the sphere's surface.
        /// </summary>
        public static Sphere ByCenterPointRadius(Point centerPoint, double radius = 1) => Of<Sphere>(new[] { centerPoint.Subtract(Vector.ByCoordinates(radius, radius, radius)), centerPoint.Add(Vector.ByCoordinates(radius, radius, radius)) });
    }

    public class Cone : Solid
    {
        /// <summary>
        /// In this stub the cone keeps only the base circle's 65 sample points and the end point.
        /// No solid is made, unlike in Dynamo.
        /// </summary>
        public static Cone ByPointsRadius(Point startPoint, Point endPoint, double startRadius = 1) => Of<Cone>(Circle.ByCenterPointRadiusNormal(startPoint, startRadius, Vector.ByTwoPoints(startPoint, endPoint)).Samples().Concat(new[] { endPoint }));
    }

    public class Cylinder : Solid
    {
        public static Cylinder ByRadiusHeight(CoordinateSystem coordinateSystem, double radius = 1, double height = 1)
        {
            Circle c = Circle.ByCenterPointRadiusNormal(coordinateSystem.Origin, radius, coordinateSystem.ZAxis);
            // In this stub the cylinder keeps the sample points of the base circle and of that
            // circle moved up by height along the Z axis. No solid is made, unlike in Dynamo.
            return Of<Cylinder>(c.Samples().Concat(((Curve)c.Translate(coordinateSystem.ZAxis.Normalized().Scale(height))).Samples()));
        }
    }

    public class IndexGroup : DesignScriptEntity
    {
        private IndexGroup(uint[] indices) { Indices = indices; }
        internal uint[] Indices { get; }
        public uint A => Indices[0];
        public uint B => Indices[1];
        public uint C => Indices[2];
        public uint D => Indices.Length > 3 ? Indices[3] : 0;
        public uint Count => (uint)Indices.Length;
        public static IndexGroup ByIndices(uint a, uint b, uint c) => new IndexGroup(new[] { a, b, c });
        public static IndexGroup ByIndices(uint a, uint b, uint c, uint d) => new IndexGroup(new[] { a, b, c, d });
    }

    public class Mesh : DesignScriptEntity
    {
        private Mesh(Point[] vertices, IndexGroup[] faces) { VertexPositions = vertices; FaceIndices = faces; }
        public Point[] VertexPositions { get; }
        public IndexGroup[] FaceIndices { get; }
        public static Mesh ByPointsFaceIndices(IEnumerable<Point> vertexPositions, IEnumerable<IndexGroup> indices) => new Mesh(vertexPositions.ToArray(), indices.ToArray());
    }
}
