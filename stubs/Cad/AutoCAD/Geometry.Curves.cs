// Stand-in for Autodesk.AutoCAD.Geometry's vectors, matrices, planes and curves: vectors,
// matrices, planes, lines and circular arcs compute for real; elliptical arcs, splines, NURBS and
// analytic surfaces only hold what is set on them.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.AutoCAD.Geometry
{
    public partial struct Point2d
    {
        public static Point2d Origin => new Point2d(0, 0);
        public static Vector2d operator -(Point2d a, Point2d b) => new Vector2d(a.X - b.X, a.Y - b.Y);
        public static Point2d operator +(Point2d a, Vector2d v) => new Point2d(a.X + v.X, a.Y + v.Y);
    }

    public partial struct Point3d
    {
        public static Point3d Origin => new Point3d(0, 0, 0);
        public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Point3d operator +(Point3d a, Vector3d v) => new Point3d(a.X + v.X, a.Y + v.Y, a.Z + v.Z);
        public static Point3d operator -(Point3d a, Vector3d v) => new Point3d(a.X - v.X, a.Y - v.Y, a.Z - v.Z);
        public double DistanceTo(Point3d p) => (p - this).Length;
        public Vector3d GetAsVector() => new Vector3d(X, Y, Z);
        public Vector3d GetVectorTo(Point3d p) => p - this;
        public Point3d TransformBy(Matrix3d m) => m.Apply(this);

        /// <summary>The point in the plane's own x, y (the plane's axes follow the arbitrary-axis rule).</summary>
        public Point2d Convert2d(Plane plane)
        {
            plane.Axes(out Vector3d x, out Vector3d y);
            Vector3d v = this - plane.PointOnPlane;
            return new Point2d(v.DotProduct(x), v.DotProduct(y));
        }
    }

    public struct Vector2d
    {
        public Vector2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
        public double Length => Math.Sqrt(X * X + Y * Y);
        public double Angle => Math.Atan2(Y, X) < 0 ? Math.Atan2(Y, X) + 2 * Math.PI : Math.Atan2(Y, X);
        public override string ToString() => FormattableString.Invariant($"({X},{Y})");
    }

    public struct Vector3d
    {
        public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public static Vector3d XAxis => new Vector3d(1, 0, 0);
        public static Vector3d YAxis => new Vector3d(0, 1, 0);
        public static Vector3d ZAxis => new Vector3d(0, 0, 1);
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
        public bool IsZeroLength() => Length < 1e-10;
        public Vector3d GetNormal() => Length == 0 ? this : this / Length;
        public double DotProduct(Vector3d v) => X * v.X + Y * v.Y + Z * v.Z;
        public Vector3d CrossProduct(Vector3d v) => new Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);
        public double GetAngleTo(Vector3d v) => Math.Acos(Math.Max(-1, Math.Min(1, DotProduct(v) / (Length * v.Length))));
        public Vector3d TransformBy(Matrix3d m) => m.Apply(Point3d.Origin + this) - m.Apply(Point3d.Origin);
        public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3d operator -(Vector3d a) => new Vector3d(-a.X, -a.Y, -a.Z);
        public static Vector3d operator *(Vector3d a, double f) => new Vector3d(a.X * f, a.Y * f, a.Z * f);
        public static Vector3d operator *(double f, Vector3d a) => a * f;
        public static Vector3d operator /(Vector3d a, double f) => new Vector3d(a.X / f, a.Y / f, a.Z / f);
        public override string ToString() => FormattableString.Invariant($"({X},{Y},{Z})");
    }

    public struct CoordinateSystem3d
    {
        public CoordinateSystem3d(Point3d origin, Vector3d xAxis, Vector3d yAxis) { Origin = origin; Xaxis = xAxis; Yaxis = yAxis; }
        public Point3d Origin { get; }
        public Vector3d Xaxis { get; }
        public Vector3d Yaxis { get; }
        public Vector3d Zaxis => Xaxis.CrossProduct(Yaxis).GetNormal() * Xaxis.Length;
    }

    /// <summary>An affine transformation: the images of the x, y, z axes and of the origin.</summary>
    public struct Matrix3d
    {
        private readonly Vector3d x, y, z;
        private readonly Point3d o;
        private readonly bool set;

        private Matrix3d(Vector3d x, Vector3d y, Vector3d z, Point3d o) { this.x = x; this.y = y; this.z = z; this.o = o; set = true; }

        /// <summary>From the 16 values of the 4x4 matrix, row by row (the last row 0, 0, 0, 1).</summary>
        public Matrix3d(double[] data) : this(new Vector3d(data[0], data[4], data[8]), new Vector3d(data[1], data[5], data[9]), new Vector3d(data[2], data[6], data[10]), new Point3d(data[3], data[7], data[11])) { }

        private Vector3d X => set ? x : Vector3d.XAxis;
        private Vector3d Y => set ? y : Vector3d.YAxis;
        private Vector3d Z => set ? z : Vector3d.ZAxis;

        public static Matrix3d Identity => new Matrix3d(Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin);
        public static Matrix3d Displacement(Vector3d v) => new Matrix3d(Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin + v);
        public static Matrix3d Scaling(double f, Point3d center) => new Matrix3d(Vector3d.XAxis * f, Vector3d.YAxis * f, Vector3d.ZAxis * f, center - (center - Point3d.Origin) * f);

        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            Vector3d k = axis.GetNormal();
            Vector3d R(Vector3d v) => v * Math.Cos(angle) + k.CrossProduct(v) * Math.Sin(angle) + k * (k.DotProduct(v) * (1 - Math.Cos(angle)));
            return Displacement(center - Point3d.Origin) * new Matrix3d(R(Vector3d.XAxis), R(Vector3d.YAxis), R(Vector3d.ZAxis), Point3d.Origin) * Displacement(Point3d.Origin - center);
        }

        /// <summary>Maps the first coordinate system onto the second.</summary>
        public static Matrix3d AlignCoordinateSystem(Point3d fromOrigin, Vector3d fromXAxis, Vector3d fromYAxis, Vector3d fromZAxis, Point3d toOrigin, Vector3d toXAxis, Vector3d toYAxis, Vector3d toZAxis) =>
            new Matrix3d(toXAxis, toYAxis, toZAxis, toOrigin) * new Matrix3d(fromXAxis, fromYAxis, fromZAxis, fromOrigin).Inverse();

        public static Matrix3d PlaneToWorld(Plane plane)
        {
            plane.Axes(out Vector3d px, out Vector3d py);
            return new Matrix3d(px, py, plane.Normal.GetNormal(), plane.PointOnPlane);
        }

        public static Matrix3d WorldToPlane(Plane plane) => PlaneToWorld(plane).Inverse();
        public static Matrix3d PlaneToWorld(Vector3d normal) => PlaneToWorld(new Plane(Point3d.Origin, normal));
        public static Matrix3d WorldToPlane(Vector3d normal) => WorldToPlane(new Plane(Point3d.Origin, normal));

        public CoordinateSystem3d CoordinateSystem3d => new CoordinateSystem3d(o, X, Y);

        public double GetScale() => X.Length;

        internal Point3d Apply(Point3d p) => (set ? o : Point3d.Origin) + X * p.X + Y * p.Y + Z * p.Z;

        public Matrix3d Inverse()
        {
            Vector3d a = X, b = Y, c = Z;
            double det = a.DotProduct(b.CrossProduct(c));
            Vector3d r0 = b.CrossProduct(c) / det, r1 = c.CrossProduct(a) / det, r2 = a.CrossProduct(b) / det;
            Vector3d t = (set ? o : Point3d.Origin) - Point3d.Origin;
            return new Matrix3d(new Vector3d(r0.X, r1.X, r2.X), new Vector3d(r0.Y, r1.Y, r2.Y), new Vector3d(r0.Z, r1.Z, r2.Z),
                new Point3d(-r0.DotProduct(t), -r1.DotProduct(t), -r2.DotProduct(t)));
        }

        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            Point3d origin = a.Apply(b.Apply(Point3d.Origin));
            return new Matrix3d(a.Apply(Point3d.Origin + b.X) - a.Apply(Point3d.Origin), a.Apply(Point3d.Origin + b.Y) - a.Apply(Point3d.Origin), a.Apply(Point3d.Origin + b.Z) - a.Apply(Point3d.Origin), origin);
        }

        public Matrix3d PostMultiplyBy(Matrix3d m) => this * m;
        public Matrix3d PreMultiplyBy(Matrix3d m) => m * this;
    }

    public class Plane
    {
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }
        public Plane(Point3d origin, Vector3d normal) { PointOnPlane = origin; Normal = normal.GetNormal(); }
        public Point3d PointOnPlane { get; }
        public Vector3d Normal { get; }

        /// <summary>The arbitrary-axis rule: world Y x normal when the normal is near Z, else world Z x normal.</summary>
        internal void Axes(out Vector3d x, out Vector3d y)
        {
            Vector3d n = Normal;
            x = (Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Vector3d.YAxis : Vector3d.ZAxis).CrossProduct(n).GetNormal();
            y = n.CrossProduct(x).GetNormal();
        }
    }

    public sealed class Interval : IDisposable
    {
        /// <summary>
        /// The tolerance argument is neither used nor kept. AutoCAD's Interval stores it as its
        /// Tolerance.
        /// </summary>
        public Interval(double lowerBound, double upperBound, double tolerance) { LowerBound = lowerBound; UpperBound = upperBound; }
        public double LowerBound { get; }
        public double UpperBound { get; }
        public double Length => UpperBound - LowerBound;
        public void Dispose() { }
    }

    public abstract class Entity2d : IDisposable
    {
        /// <summary>
        /// Dispose does nothing in this stub. AutoCAD's geometry entities release their native
        /// object here.
        /// </summary>
        public void Dispose() { }
    }

    /// <summary>A 2d curve on a parameter interval.</summary>
    public abstract class Curve2d : Entity2d
    {
        internal abstract double Start { get; }
        internal abstract double End { get; }
        public abstract Point2d EvaluatePoint(double param);
        public virtual Point2d StartPoint => EvaluatePoint(Start);
        public virtual Point2d EndPoint => EvaluatePoint(End);
        public bool HasStartPoint => !double.IsInfinity(Start);
        public bool HasEndPoint => !double.IsInfinity(End);
        public Interval GetInterval() => new Interval(Start, End, 0);
        public bool IsClosed() => StartPoint.GetDistanceTo(EndPoint) < 1e-9;
        /// <summary>
        /// The length is the sum of 256 chords between evenly spaced parameters, so on curved spans
        /// it comes out slightly short. AutoCAD measures the curve itself.
        /// </summary>
        public virtual double GetLength(double fromParameter, double toParameter) => Steps(fromParameter, toParameter).Zip(Steps(fromParameter, toParameter).Skip(1), (a, b) => a.GetDistanceTo(b)).Sum();
        private IEnumerable<Point2d> Steps(double a, double b) => Enumerable.Range(0, 257).Select(i => EvaluatePoint(a + (b - a) * i / 256));

        /// <summary>
        /// The nearest of 1025 evenly spaced samples is returned, so the answer is only as fine as
        /// 1/1024 of the interval. For a LineSegment2d, a point at parameter 0.3 comes back as
        /// 307/1024, about 0.2998. AutoCAD projects the point onto the curve instead.
        /// </summary>
        public double GetParameterOf(Point2d point)
        {
            double best = Start, d = double.MaxValue;
            for (int i = 0; i <= 1024; i++)
            {
                double t = Start + (End - Start) * i / 1024, e = EvaluatePoint(t).GetDistanceTo(point);
                if (e < d) { d = e; best = t; }
            }
            return best;
        }
    }

    public abstract class LinearEntity2d : Curve2d
    {
        protected LinearEntity2d(Point2d start, Point2d end) { P = start; Q = end; }
        internal Point2d P, Q;
        public Vector2d Direction => new Vector2d((Q.X - P.X) / P.GetDistanceTo(Q), (Q.Y - P.Y) / P.GetDistanceTo(Q));
        public override Point2d EvaluatePoint(double param) => new Point2d(P.X + (Q.X - P.X) * param, P.Y + (Q.Y - P.Y) * param);
    }

    public class Line2d : LinearEntity2d
    {
        public Line2d(Point2d point1, Point2d point2) : base(point1, point2) { }
        internal override double Start => double.NegativeInfinity;
        internal override double End => double.PositiveInfinity;
    }

    public class LineSegment2d : LinearEntity2d
    {
        public LineSegment2d(Point2d startPoint, Point2d endPoint) : base(startPoint, endPoint) { }
        internal override double Start => 0;
        internal override double End => 1;
        public double Length => P.GetDistanceTo(Q);
    }

    /// <summary>A circular arc by centre, radius and angles from the reference vector, counter-clockwise unless clockwise.</summary>
    public class CircularArc2d : Curve2d
    {
        public CircularArc2d(Point2d center, double radius, double startAngle, double endAngle, Vector2d referenceVector, bool isClockWise)
        {
            Center = center; Radius = radius; IsClockWise = isClockWise;
            double r = referenceVector.Length == 0 ? 0 : referenceVector.Angle;
            StartAngle = startAngle; EndAngle = endAngle; reference = r;
        }

        /// <summary>Through three points, from the first by the second to the third.</summary>
        public CircularArc2d(Point2d startPoint, Point2d point, Point2d endPoint)
        {
            double ax = startPoint.X, ay = startPoint.Y, bx = point.X, by = point.Y, cx = endPoint.X, cy = endPoint.Y;
            double d = 2 * (ax * (by - cy) + bx * (cy - ay) + cx * (ay - by));
            double ux = ((ax * ax + ay * ay) * (by - cy) + (bx * bx + by * by) * (cy - ay) + (cx * cx + cy * cy) * (ay - by)) / d;
            double uy = ((ax * ax + ay * ay) * (cx - bx) + (bx * bx + by * by) * (ax - cx) + (cx * cx + cy * cy) * (bx - ax)) / d;
            Center = new Point2d(ux, uy);
            Radius = Center.GetDistanceTo(startPoint);
            IsClockWise = (bx - ax) * (cy - ay) - (by - ay) * (cx - ax) < 0;
            double a0 = Math.Atan2(ay - uy, ax - ux), a1 = Math.Atan2(cy - uy, cx - ux);
            if (IsClockWise) { double t = a0; a0 = a1; a1 = t; }
            while (a1 <= a0) a1 += 2 * Math.PI;
            StartAngle = a0; EndAngle = a1;
        }

        private readonly double reference;
        public Point2d Center { get; }
        public double Radius { get; }
        public double StartAngle { get; }
        public double EndAngle { get; }
        public bool IsClockWise { get; }
        internal override double Start => 0;
        internal override double End => EndAngle - StartAngle;

        /// <summary>The parameter is the angle swept from the start point.</summary>
        public override Point2d EvaluatePoint(double param)
        {
            double a = reference + (IsClockWise ? EndAngle - param : StartAngle + param);
            return new Point2d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a));
        }

        public override double GetLength(double fromParameter, double toParameter) => Math.Abs(toParameter - fromParameter) * Radius;
    }

    public class EllipticalArc2d : Curve2d
    {
        public EllipticalArc2d(Point2d center, Vector2d majorAxis, Vector2d minorAxis, double majorRadius, double minorRadius, double startAngle, double endAngle)
        {
            Center = center; MajorAxis = majorAxis; MinorAxis = minorAxis; MajorRadius = majorRadius; MinorRadius = minorRadius; StartAng = startAngle; EndAng = endAngle;
        }
        public Point2d Center { get; }
        public Vector2d MajorAxis { get; }
        public Vector2d MinorAxis { get; }
        public double MajorRadius { get; }
        public double MinorRadius { get; }
        private double StartAng { get; }
        private double EndAng { get; }
        internal override double Start => StartAng;
        internal override double End => EndAng;
        public override Point2d EvaluatePoint(double param) => new Point2d(
            Center.X + MajorRadius * Math.Cos(param) * MajorAxis.X / MajorAxis.Length + MinorRadius * Math.Sin(param) * MinorAxis.X / MinorAxis.Length,
            Center.Y + MajorRadius * Math.Cos(param) * MajorAxis.Y / MajorAxis.Length + MinorRadius * Math.Sin(param) * MinorAxis.Y / MinorAxis.Length);
    }

    /// <summary>A 2d spline kept as its points; evaluated along the polyline that joins them.</summary>
    public class SplineEntity2d : Curve2d
    {
        internal List<Point2d> Points = new List<Point2d>();
        public int Degree { get; set; } = 3;
        public int NumControlPoints => Points.Count;
        public Point2d GetControlPointAt(int index) => Points[index];
        internal override double Start => 0;
        /// <summary>
        /// The parameter runs from 0 to one less than the number of points, one unit per segment (0
        /// to 2 with three points), or 0 to 1 with a single point. AutoCAD's spline parameter runs
        /// over the spline's knot vector.
        /// </summary>
        internal override double End => Math.Max(1, Points.Count - 1);
        public override Point2d EvaluatePoint(double param)
        {
            int i = Math.Max(0, Math.Min(Points.Count - 2, (int)Math.Floor(param)));
            double f = param - i;
            return Points.Count == 1 ? Points[0] : new Point2d(Points[i].X + (Points[i + 1].X - Points[i].X) * f, Points[i].Y + (Points[i + 1].Y - Points[i].Y) * f);
        }
    }

    public class NurbCurve2d : SplineEntity2d
    {
        /// <summary>
        /// The fit points are stored as the control points, so GetControlPointAt returns the fit
        /// points. AutoCAD computes the control points of a spline that passes through the fit
        /// points.
        /// </summary>
        public NurbCurve2d(Point2d[] fitPoints) { Points.AddRange(fitPoints); }
        public int NumFitPoints => Points.Count;
        public Point2d GetFitPointAt(int index) => Points[index];
    }

    public class CubicSplineCurve2d : SplineEntity2d
    {
        public CubicSplineCurve2d(Point2d[] fitPoints) { Points.AddRange(fitPoints); }
        public int NumFitPoints => Points.Count;
        public Point2d GetFitPointAt(int index) => Points[index];
    }

    public abstract class Entity3d : IDisposable
    {
        public void Dispose() { }
    }

    /// <summary>A 3d curve on a parameter interval.</summary>
    public abstract class Curve3d : Entity3d
    {
        internal abstract double Start { get; }
        internal abstract double End { get; }
        public abstract Point3d EvaluatePoint(double param);
        public virtual Point3d StartPoint => EvaluatePoint(Start);
        public virtual Point3d EndPoint => EvaluatePoint(End);
        public bool HasStartPoint => !double.IsInfinity(Start);
        public bool HasEndPoint => !double.IsInfinity(End);
        public Interval GetInterval() => new Interval(Start, End, 0);
        public bool IsClosed() => StartPoint.DistanceTo(EndPoint) < 1e-9;
        /// <summary>
        /// The tolerance argument is ignored. The length is the sum of 256 chords, so curved spans
        /// come out slightly short, unlike AutoCAD, which measures the curve to the given
        /// tolerance.
        /// </summary>
        public virtual double GetLength(double fromParameter, double toParameter, double tolerance) => Enumerable.Range(0, 256).Sum(i => EvaluatePoint(fromParameter + (toParameter - fromParameter) * i / 256).DistanceTo(EvaluatePoint(fromParameter + (toParameter - fromParameter) * (i + 1) / 256)));

        /// <summary>
        /// As in the 2d curve, this is the nearest of 1025 evenly spaced samples, so the result is
        /// only as fine as 1/1024 of the interval. AutoCAD projects the point onto the curve
        /// instead.
        /// </summary>
        public double GetParameterOf(Point3d point)
        {
            double best = Start, d = double.MaxValue;
            for (int i = 0; i <= 1024; i++)
            {
                double t = Start + (End - Start) * i / 1024, e = EvaluatePoint(t).DistanceTo(point);
                if (e < d) { d = e; best = t; }
            }
            return best;
        }
    }

    public abstract class LinearEntity3d : Curve3d
    {
        protected LinearEntity3d(Point3d start, Point3d end) { P = start; Q = end; }
        internal Point3d P, Q;
        public Vector3d Direction => (Q - P).GetNormal();
        public override Point3d EvaluatePoint(double param) => P + (Q - P) * param;

        /// <summary>The foot of the perpendicular from the point, within the line's interval.</summary>
        public new double GetParameterOf(Point3d point) => Math.Max(Start, Math.Min(End, (point - P).DotProduct(Q - P) / (Q - P).DotProduct(Q - P)));
        public double GetDistanceTo(Point3d point) => (point - EvaluatePoint(GetParameterOf(point))).Length;
    }

    public class Line3d : LinearEntity3d
    {
        public Line3d(Point3d point1, Point3d point2) : base(point1, point2) { }
        internal override double Start => double.NegativeInfinity;
        internal override double End => double.PositiveInfinity;
    }

    public class LineSegment3d : LinearEntity3d
    {
        public LineSegment3d(Point3d startPoint, Point3d endPoint) : base(startPoint, endPoint) { }
        internal override double Start => 0;
        internal override double End => 1;
        public double Length => P.DistanceTo(Q);
    }

    /// <summary>A circular arc in space: centre, normal, radius, reference direction, sweep counter-clockwise about the normal.</summary>
    public class CircularArc3d : Curve3d
    {
        public CircularArc3d(Point3d center, Vector3d normal, Vector3d referenceVector, double radius, double startAngle, double endAngle)
        {
            Center = center; Normal = normal.GetNormal(); ReferenceVector = referenceVector.GetNormal(); Radius = radius; StartAngle = startAngle; EndAngle = endAngle;
        }

        public CircularArc3d(Point3d point1, Point3d point2, Point3d point3)
        {
            Vector3d a = point2 - point1, b = point3 - point1, n = a.CrossProduct(b);
            Vector3d c = (b.CrossProduct(n) * a.DotProduct(a) + n.CrossProduct(a) * b.DotProduct(b)) / (2 * n.DotProduct(n));
            Center = point1 + c;
            Normal = n.GetNormal();
            ReferenceVector = (point1 - Center).GetNormal();
            Radius = (point1 - Center).Length;
            Vector3d e = point3 - Center, y = Normal.CrossProduct(ReferenceVector);
            double sweep = Math.Atan2(e.DotProduct(y), e.DotProduct(ReferenceVector));
            StartAngle = 0;
            EndAngle = sweep <= 0 ? sweep + 2 * Math.PI : sweep;
        }

        public Point3d Center { get; }
        public Vector3d Normal { get; }
        public Vector3d ReferenceVector { get; }
        public double Radius { get; }
        public double StartAngle { get; }
        public double EndAngle { get; }
        internal override double Start => StartAngle;
        internal override double End => EndAngle;

        public override Point3d EvaluatePoint(double param) => Center + ReferenceVector * (Radius * Math.Cos(param)) + Normal.CrossProduct(ReferenceVector) * (Radius * Math.Sin(param));
        public override double GetLength(double fromParameter, double toParameter, double tolerance) => Math.Abs(toParameter - fromParameter) * Radius;
    }

    public class EllipticalArc3d : Curve3d
    {
        public EllipticalArc3d(Point3d center, Vector3d majorAxis, Vector3d minorAxis, double majorRadius, double minorRadius, double startAngle, double endAngle)
        {
            Center = center; MajorAxis = majorAxis.GetNormal(); MinorAxis = minorAxis.GetNormal(); MajorRadius = majorRadius; MinorRadius = minorRadius; StartAng = startAngle; EndAng = endAngle;
        }
        public Point3d Center { get; }
        public Vector3d MajorAxis { get; }
        public Vector3d MinorAxis { get; }
        public double MajorRadius { get; }
        public double MinorRadius { get; }
        private double StartAng { get; }
        private double EndAng { get; }
        internal override double Start => StartAng;
        internal override double End => EndAng;
        public override Point3d EvaluatePoint(double param) => Center + MajorAxis * (MajorRadius * Math.Cos(param)) + MinorAxis * (MinorRadius * Math.Sin(param));
    }

    /// <summary>A 3d spline kept as its points; evaluated along the polyline that joins them.</summary>
    public class SplineEntity3d : Curve3d
    {
        internal List<Point3d> Points = new List<Point3d>();
        public int Degree { get; set; } = 3;
        public int NumberOfControlPoints => Points.Count;
        public Point3d ControlPointAt(int index) => Points[index];
        internal override double Start => 0;
        internal override double End => Math.Max(1, Points.Count - 1);
        public override Point3d EvaluatePoint(double param)
        {
            int i = Math.Max(0, Math.Min(Points.Count - 2, (int)Math.Floor(param)));
            return Points.Count == 1 ? Points[0] : Points[i] + (Points[i + 1] - Points[i]) * (param - i);
        }
    }

    public class NurbCurve3d : SplineEntity3d
    {
        /// <summary>
        /// The fit points are kept as the control points, so ControlPointAt returns them unchanged.
        /// AutoCAD computes control points for a spline through the fit points.
        /// </summary>
        public NurbCurve3d(Point3dCollection fitPoints) { Points.AddRange(fitPoints); }
        public int NumFitPoints => Points.Count;
        public Point3d GetFitPointAt(int index) => Points[index];
    }

    public class CubicSplineCurve3d : SplineEntity3d
    {
        public CubicSplineCurve3d(Point3dCollection fitPoints) { Points.AddRange(fitPoints); }
        public int NumberOfFitPoints => Points.Count;
        public Point3d FitPointAt(int index) => Points[index];
    }

    public class Point3dCollection : List<Point3d>
    {
        public Point3dCollection() { }
        public Point3dCollection(Point3d[] points) : base(points) { }
    }

    public class Point2dCollection : List<Point2d>
    {
        public Point2dCollection() { }
        public Point2dCollection(Point2d[] points) : base(points) { }
    }

    public class NurbSurface : Entity3d
    {
        public Point3dCollection ControlPoints { get; } = new Point3dCollection();
        public int NumControlPointsInU { get; set; }
        public int NumControlPointsInV { get; set; }
        public int DegreeInU { get; set; }
        public int DegreeInV { get; set; }
    }

    public class Sphere : Entity3d
    {
        public Sphere(double radius, Point3d center) { Radius = radius; Center = center; }
        public Point3d Center { get; }
        public double Radius { get; }
    }

    public class Cone : Entity3d
    {
        public Cone(Point3d baseCenter, Point3d apex, double baseRadius) { BaseCenter = baseCenter; Apex = apex; BaseRadius = baseRadius; }
        public Point3d BaseCenter { get; }
        public Point3d Apex { get; }
        public double BaseRadius { get; }
    }

    public class Cylinder : Entity3d
    {
        public Cylinder(double radius, Point3d origin, Vector3d axisOfSymmetry, Interval height) { Radius = radius; Origin = origin; AxisOfSymmetry = axisOfSymmetry; Height = height; }
        public double Radius { get; }
        public Point3d Origin { get; }
        public Vector3d AxisOfSymmetry { get; }
        public Interval Height { get; }
    }
}
