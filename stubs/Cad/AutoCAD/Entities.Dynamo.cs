// Stand-in for the drawing entities of Autodesk.AutoCAD.DatabaseServices that the node library
// reads and makes: points, lines, arcs, circles and lightweight polylines compute their points,
// segments, lengths and transformations for real; ellipses, helices, splines, 2d/3d polylines and
// solids hold what is set on them, a pipe's body its centre line and radius (no solid modelling:
// ACIS output is refused).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Drawing entities whose geometry comes from the Geometry types. Curve derives extents, end
    /// points and distance lookups from GetGeCurve, which lines, arcs, circles, ellipses and
    /// splines override. The lightweight Polyline works out its own bulge arithmetic for segments,
    /// extents, transforms, explode and reverse, and refuses GetGeCurve.
    /// </summary>
    public class DBObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<DBObject> items = new List<DBObject>();
        public int Count => items.Count;
        public DBObject this[int index] => items[index];
        public int Add(DBObject value) { items.Add(value); return items.Count - 1; }
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public void Dispose() { }
    }

    public class DBPoint : Entity
    {
        public DBPoint() { }
        public DBPoint(Point3d position) { Position = position; }
        public Point3d Position { get; set; }
        public override Extents3d GeometricExtents => new Extents3d(Position, Position);
    }

    public abstract class Curve : Entity
    {
        /// <summary>The box around points along the curve.</summary>
        public override Extents3d GeometricExtents => Box(Enumerable.Range(0, 65).Select(i => { Curve3d c = GetGeCurve(); Interval d = c.GetInterval(); return c.EvaluatePoint(d.LowerBound + d.Length * i / 64); }));
        internal static Extents3d Box(IEnumerable<Point3d> points) => new Extents3d(new Point3d(points.Min(p => p.X), points.Min(p => p.Y), points.Min(p => p.Z)), new Point3d(points.Max(p => p.X), points.Max(p => p.Y), points.Max(p => p.Z)));

        public abstract Curve3d GetGeCurve();
        public virtual Point3d StartPoint => GetGeCurve().StartPoint;
        public virtual Point3d EndPoint => GetGeCurve().EndPoint;
        public virtual bool Closed => StartPoint.DistanceTo(EndPoint) < 1e-9;
        /// <summary>
        /// This is always true in this stub, even for a helix or a 3d polyline, whereas AutoCAD
        /// reports whether the curve lies in one plane.
        /// </summary>
        public virtual bool IsPlanar => true;

        /// <summary>The point at a distance along the curve from its start.</summary>
        public virtual Point3d GetPointAtDist(double value)
        {
            // The parameter is bisected 60 times, so a distance below zero or past the length
            // gives the nearest end here; AutoCAD throws for such a distance.
            Curve3d c = GetGeCurve();
            Interval i = c.GetInterval();
            double lo = i.LowerBound, hi = i.UpperBound;
            for (int k = 0; k < 60; k++)
            {
                double m = (lo + hi) / 2;
                if (c.GetLength(i.LowerBound, m, 0) < value) lo = m; else hi = m;
            }
            return c.EvaluatePoint((lo + hi) / 2);
        }

        /// <summary>Plane axes of an entity's normal (the arbitrary-axis rule).</summary>
        internal static void Axes(Vector3d normal, out Vector3d x, out Vector3d y) => new Plane(Point3d.Origin, normal).Axes(out x, out y);
    }

    public class Line : Curve
    {
        public Line() { }
        public Line(Point3d pointer1, Point3d pointer2) { StartPoint = pointer1; EndPoint = pointer2; }
        public new Point3d StartPoint { get; set; }
        public new Point3d EndPoint { get; set; }
        public double Length => StartPoint.DistanceTo(EndPoint);
        public override Curve3d GetGeCurve() => new LineSegment3d(StartPoint, EndPoint);
        public override void TransformBy(Matrix3d transform) { StartPoint = StartPoint.TransformBy(transform); EndPoint = EndPoint.TransformBy(transform); }
    }

    /// <summary>An arc: centre, radius, normal, angles in radians from the normal's plane x axis, counter-clockwise.</summary>
    public class Arc : Curve
    {
        public Arc() { }
        public Arc(Point3d center, double radius, double startAngle, double endAngle) { Center = center; Radius = radius; StartAngle = startAngle; EndAngle = endAngle; }
        public Arc(Point3d center, Vector3d normal, double radius, double startAngle, double endAngle) : this(center, radius, startAngle, endAngle) { Normal = normal; }
        public Point3d Center { get; set; }
        public double Radius { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public double StartAngle { get; set; }
        public double EndAngle { get; set; }
        public double TotalAngle { get { double a = (EndAngle - StartAngle) % (2 * Math.PI); return a <= 0 ? a + 2 * Math.PI : a; } }
        public double Length => Radius * TotalAngle;

        public override Curve3d GetGeCurve()
        {
            Axes(Normal, out Vector3d x, out Vector3d y);
            return new CircularArc3d(Center, Normal, x * Math.Cos(StartAngle) + y * Math.Sin(StartAngle), Radius, 0, TotalAngle);
        }

        public override void TransformBy(Matrix3d transform)
        {
            Curve3d c = GetGeCurve();
            var arc = new CircularArc3d(c.StartPoint.TransformBy(transform), c.EvaluatePoint(TotalAngle / 2).TransformBy(transform), c.EndPoint.TransformBy(transform));
            Center = arc.Center; Radius = arc.Radius; Normal = arc.Normal;
            Axes(Normal, out Vector3d x, out Vector3d y);
            StartAngle = Math.Atan2(arc.ReferenceVector.DotProduct(y), arc.ReferenceVector.DotProduct(x));
            EndAngle = StartAngle + arc.EndAngle;
        }
    }

    public class Circle : Curve
    {
        public Circle() { }
        public Circle(Point3d center, Vector3d normal, double radius) { Center = center; Normal = normal; Radius = radius; }
        public Point3d Center { get; set; }
        public double Radius { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public override Curve3d GetGeCurve() { Axes(Normal, out Vector3d x, out _); return new CircularArc3d(Center, Normal, x, Radius, 0, 2 * Math.PI); }
    }

    public class Ellipse : Curve
    {
        public Point3d Center { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public Vector3d MajorAxis { get; set; }
        public double RadiusRatio { get; set; } = 1;
        public double StartAngle { get; set; }
        public double EndAngle { get; set; } = 2 * Math.PI;
        public Vector3d MinorAxis => Normal.GetNormal().CrossProduct(MajorAxis) * RadiusRatio;
        public double MajorRadius => MajorAxis.Length;
        public double MinorRadius => MajorAxis.Length * RadiusRatio;
        public override Curve3d GetGeCurve() => new EllipticalArc3d(Center, MajorAxis, MinorAxis, MajorRadius, MinorRadius, StartAngle, EndAngle);
    }

    public class Helix : Curve
    {
        public Point3d AxisPoint { get; set; }
        public Vector3d AxisVector { get; set; } = Vector3d.ZAxis;
        public Point3d StartPoint0 { get; set; }
        public double TurnHeight { get; set; }
        public double Turns { get; set; }
        public override Point3d StartPoint => StartPoint0;
        public Point3d GetAxisPoint() => AxisPoint;
        public override Curve3d GetGeCurve() => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
    }

    public class Spline : Curve
    {
        internal readonly List<Point3d> ControlPoints = new List<Point3d>();
        public int Degree { get; set; } = 3;
        public int NumControlPoints => ControlPoints.Count;
        public Point3d GetControlPointAt(int index) => ControlPoints[index];
        /// <summary>
        /// Degree is not passed on, so this curve does not follow the spline's degree or knots as
        /// it does in AutoCAD.
        /// </summary>
        public override Curve3d GetGeCurve() => new NurbCurve3d(new Point3dCollection(ControlPoints.ToArray()));
    }

    /// <summary>A lightweight polyline: 2d vertices with bulges in the plane of its normal, at its elevation.</summary>
    public class Polyline : Curve
    {
        private readonly List<(Point2d point, double bulge, double startWidth, double endWidth)> vertices = new List<(Point2d, double, double, double)>();

        public Polyline() { }
        public Polyline(int vertices) { }
        public int NumberOfVertices => vertices.Count;
        public new bool Closed { get; set; }
        public double Elevation { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;

        public void AddVertexAt(int index, Point2d pt, double bulge, double startWidth, double endWidth) => vertices.Insert(index, (pt, bulge, startWidth, endWidth));
        public void RemoveVertexAt(int index) => vertices.RemoveAt(index);
        public Point2d GetPoint2dAt(int index) => vertices[index].point;
        public double GetBulgeAt(int index) => vertices[index].bulge;
        public void SetBulgeAt(int index, double bulge) { var v = vertices[index]; vertices[index] = (v.point, bulge, v.startWidth, v.endWidth); }
        public void SetPointAt(int index, Point2d pt) { var v = vertices[index]; vertices[index] = (pt, v.bulge, v.startWidth, v.endWidth); }

        private Matrix3d ToWorld => Matrix3d.PlaneToWorld(new Plane(Point3d.Origin, Normal));
        public Point3d GetPoint3dAt(int index) => new Point3d(vertices[index].point.X, vertices[index].point.Y, Elevation).TransformBy(ToWorld);

        public LineSegment3d GetLineSegmentAt(int index) => new LineSegment3d(GetPoint3dAt(index), GetPoint3dAt((index + 1) % vertices.Count));

        /// <summary>The arc of a segment with a bulge (tan of a quarter of its angle, positive counter-clockwise).</summary>
        public CircularArc3d GetArcSegmentAt(int index)
        {
            Point2d p = vertices[index].point, q = vertices[(index + 1) % vertices.Count].point;
            double b = vertices[index].bulge, dx = q.X - p.X, dy = q.Y - p.Y, c = Math.Sqrt(dx * dx + dy * dy);
            if (b == 0 || c == 0)
                return null;
            double s = b * c / 2;
            var mid = new Point3d((p.X + q.X) / 2 + dy / c * s, (p.Y + q.Y) / 2 - dx / c * s, Elevation);
            return new CircularArc3d(GetPoint3dAt(index), mid.TransformBy(ToWorld), GetPoint3dAt((index + 1) % vertices.Count));
        }

        public double Length => Enumerable.Range(0, Closed ? vertices.Count : Math.Max(0, vertices.Count - 1)).Sum(i => vertices[i].bulge == 0 ? GetLineSegmentAt(i).Length : GetArcSegmentAt(i).GetLength(0, GetArcSegmentAt(i).EndAngle, 0));
        public override Point3d StartPoint => GetPoint3dAt(0);
        public override Point3d EndPoint => Closed ? GetPoint3dAt(0) : GetPoint3dAt(vertices.Count - 1);
        public override Curve3d GetGeCurve() => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
        public override Extents3d GeometricExtents => Box(Enumerable.Range(0, vertices.Count).Select(GetPoint3dAt)
            .Concat(Enumerable.Range(0, Closed ? vertices.Count : vertices.Count - 1).Where(i => vertices[i].bulge != 0).Select(i => GetArcSegmentAt(i)).Select(a => a.EvaluatePoint(a.EndAngle / 2))));

        public override void TransformBy(Matrix3d transform)
        {
            var world = Enumerable.Range(0, vertices.Count).Select(i => GetPoint3dAt(i).TransformBy(transform)).ToList();
            Vector3d n = Normal.TransformBy(transform);
            bool mirrored = Vector3d.XAxis.TransformBy(transform).CrossProduct(Vector3d.YAxis.TransformBy(transform)).DotProduct(Vector3d.ZAxis.TransformBy(transform)) < 0;
            Normal = n.GetNormal();
            Matrix3d toPlane = ToWorld.Inverse();
            for (int i = 0; i < world.Count; i++)
            {
                Point3d local = world[i].TransformBy(toPlane);
                Elevation = local.Z;
                var v = vertices[i];
                vertices[i] = (new Point2d(local.X, local.Y), mirrored ? -v.bulge : v.bulge, v.startWidth, v.endWidth);
            }
        }

        /// <summary>A line for each straight segment, an arc for each bulged one.</summary>
        public override void Explode(DBObjectCollection entitySet)
        {
            for (int i = 0; i < (Closed ? vertices.Count : vertices.Count - 1); i++)
            {
                Point2d p = vertices[i].point, q = vertices[(i + 1) % vertices.Count].point;
                double b = vertices[i].bulge;
                if (b == 0)
                {
                    entitySet.Add(new Line(GetPoint3dAt(i), GetPoint3dAt((i + 1) % vertices.Count)) { Layer = Layer });
                    continue;
                }
                double a = 4 * Math.Atan(b), c = p.GetDistanceTo(q), h = c / 2 / Math.Tan(a / 2);
                var center = new Point2d((p.X + q.X) / 2 - (q.Y - p.Y) / c * h, (p.Y + q.Y) / 2 + (q.X - p.X) / c * h);
                double from = Math.Atan2(p.Y - center.Y, p.X - center.X), to = Math.Atan2(q.Y - center.Y, q.X - center.X);
                entitySet.Add(new Arc(new Point3d(center.X, center.Y, Elevation), Normal, c / (2 * Math.Sin(Math.Abs(a) / 2)), b > 0 ? from : to, b > 0 ? to : from) { Layer = Layer });
            }
        }

        /// <summary>The same vertices in the other order, each bulge moved to the segment it now starts and negated.</summary>
        public void ReverseCurve()
        {
            int n = vertices.Count;
            var old = vertices.ToList();
            for (int i = 0; i < n; i++)
            {
                var v = old[n - 1 - i];
                double bulge = n - 2 - i >= 0 ? -old[n - 2 - i].bulge : (Closed ? -old[n - 1].bulge : 0);
                vertices[i] = (v.point, bulge, v.endWidth, v.startWidth);
            }
        }

        /// <summary>Takes the vertices of a 2d polyline.</summary>
        public void ConvertFrom(Entity entity, bool transferId)
        {
            // Widths become zero and transferId is ignored here. AutoCAD keeps the vertex widths
            // and, with transferId true, gives the 2d polyline's id to this polyline.
            var pl = (Polyline2d)entity;
            vertices.Clear();
            vertices.AddRange(pl.Vertices.Select(v => (new Point2d(v.Position.X, v.Position.Y), v.Bulge, 0.0, 0.0)));
            Closed = pl.Closed;
            Elevation = pl.Elevation;
            Normal = pl.Normal;
        }
    }

    public class Vertex2d : Entity
    {
        public Point3d Position { get; set; }
        public double Bulge { get; set; }
    }

    public class Polyline2d : Curve
    {
        internal readonly List<Vertex2d> Vertices = new List<Vertex2d>();
        public new bool Closed { get; set; }
        public double Elevation { get; set; }
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public override Curve3d GetGeCurve() => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
    }

    public class PolylineVertex3d : Entity
    {
        public PolylineVertex3d() { }
        public PolylineVertex3d(Point3d position) { Position = position; }
        public Point3d Position { get; set; }
    }

    /// <summary>A 3d polyline: enumerating it gives the ids of its vertices.</summary>
    public partial class Polyline3d : Curve, IEnumerable
    {
        internal readonly List<PolylineVertex3d> Vertices = new List<PolylineVertex3d>();
        public new bool Closed { get; set; }

        public ObjectId AppendVertex(PolylineVertex3d vertex)
        {
            Vertices.Add(vertex);
            Database?.Add(vertex, this);
            return vertex.ObjectId;
        }

        /// <summary>The vertices' ids; the vertices themselves while the polyline is in no drawing.</summary>
        public IEnumerator GetEnumerator() => Vertices.Select(v => v.Database == null ? v : (object)v.ObjectId).GetEnumerator();
        public override Point3d StartPoint => Vertices[0].Position;
        public override Point3d EndPoint => Vertices[Vertices.Count - 1].Position;
        public override Curve3d GetGeCurve() => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
    }

    /// <summary>No solid modelling here: a body swept along a centre line (a pipe's) is kept as that line and its radius.</summary>
    public partial class Solid3d : Entity
    {
        internal List<Point3d> Path { get; } = new List<Point3d>();
        internal double Radius { get; set; }

        /// <summary>The circle where the plane cuts the centre line; a plain region where it cuts none.</summary>
        public Region GetSection(Plane plane)
        {
            var region = new Region();
            for (int i = 0; i + 1 < Path.Count && region.Curves.Count == 0; i++)
            {
                double a = (Path[i] - plane.PointOnPlane).DotProduct(plane.Normal), b = (Path[i + 1] - plane.PointOnPlane).DotProduct(plane.Normal);
                if (a * b <= 0 && a != b)
                    region.Curves.Add(new Circle(Path[i] + (Path[i + 1] - Path[i]) * (a / (a - b)), plane.Normal, Radius));
            }
            return region;
        }

        /// <summary>The faces that end each run of the centre line (caps and joints), each bounded by its circle.</summary>
        public override void Explode(DBObjectCollection entitySet)
        {
            for (int i = 0; i < Path.Count; i++)
            {
                new Plane(Path[i], Path[Math.Min(i + 1, Path.Count - 1)] - Path[Math.Max(i - 1, 0)]).Axes(out Vector3d x, out _);
                var face = new Surface();
                face.Curves.Add(new Ellipse { Center = Path[i], Normal = Path[Math.Min(i + 1, Path.Count - 1)] - Path[Math.Max(i - 1, 0)], MajorAxis = x * Radius });
                entitySet.Add(face);
            }
        }
    }

    public class Solid : Entity { }

    public class Body : Entity
    {
        /// <summary>No solid modelling here: ACIS output is refused.</summary>
        public static void AcisOut(string fileName, DBObjectCollection entities) => throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable: no ACIS modeller");
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class LayerTable : SymbolTable { }

    public class LayerTableRecord : SymbolTableRecord
    {
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7);
        public bool IsOff { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsHidden { get; set; }
        public bool IsLocked { get; set; }
        public bool IsPlottable { get; set; } = true;
        public bool IsReconciled { get; set; }
        /// <summary>
        /// This is computed live from the drawing's entities here, whereas in AutoCAD the value is
        /// meaningful only after Database.GenerateUsageData has run.
        /// </summary>
        public bool IsUsed => Database.Objects.OfType<Entity>().Any(e => e.Layer == Name);
        public string PlotStyleName { get; set; } = "Normal";
        public Colors.Transparency Transparency { get; set; } = new Colors.Transparency(255);
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>The host's run-time class of an object: its name is the host's prefix and the class name.</summary>
    public class RXClass
    {
        internal RXClass(string name) { Name = name; }
        public string Name { get; }
        /// <summary>
        /// The name is "AcDb" plus the .NET type name, so some names differ from AutoCAD's. For
        /// example, DBPoint, Polyline3d and Solid3d give AcDbDBPoint, AcDbPolyline3d and
        /// AcDbSolid3d, where AutoCAD has AcDbPoint, AcDb3dPolyline and AcDb3dSolid.
        /// </summary>
        public static RXClass GetClass(Type type) => new RXClass("AcDb" + type.Name);
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>A surface entity: no modelling here, it only holds its place and the curves that bound it.</summary>
    public class Surface : Entity
    {
        internal List<Curve> Curves { get; } = new List<Curve>();
        public override void Explode(DBObjectCollection entitySet) => Curves.ForEach(c => entitySet.Add(c));
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>A region: kept plain, as the curves that bound it.</summary>
    public class Region : Entity
    {
        internal List<Curve> Curves { get; } = new List<Curve>();
        public override void Explode(DBObjectCollection entitySet) => Curves.ForEach(c => entitySet.Add(c));
    }
}
