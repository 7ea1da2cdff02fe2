// Stand-in for Civil 3D's feature lines (Autodesk.Civil.DatabaseServices.FeatureLine): a 3d line
// through PI points (its plan vertices) and elevation points (on its straight segments), made
// from a curve of the drawing (arcs of a polyline become their chords); distances in plan and in
// 3d, grades, deflection angles, elevations from a surface and point insertion computed for real.
// A curve's parameter runs from 0 at the first point to 1 at each next point. Also the sites'
// feature lines, the drawing's sites and the planarity of 3d polylines.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus;

namespace Autodesk.Civil.DatabaseServices
{
    public enum FeatureLinePointType { PIPoint = 1, ElevationPoint = 2, AllPoints = 3 }

    public class FeatureLine : Curve
    {
        private readonly List<(Point3d Point, bool IsPI)> points = new List<(Point3d, bool)>();

        public string Name { get; set; }
        public string StyleName { get; set; } = "Standard";
        public ObjectId SiteId { get; set; }

        /// <summary>A feature line along the curve, in the curve's block and layer, on the site (none: siteless); a curve with no length in plan makes none.</summary>
        public static ObjectId Create(string name, ObjectId curveId) => Create(name, curveId, ObjectId.Null);

        public static ObjectId Create(string name, ObjectId curveId, ObjectId siteId)
        {
            var curve = curveId.GetObject(OpenMode.ForRead) as Curve ?? throw new AcException(ErrorStatus.InvalidInput, "eInvalidInput");
            var line = new FeatureLine { Name = name, SiteId = siteId, Layer = curve.Layer };
            IEnumerable<Point3d> vertices =
                curve is Polyline p ? Enumerable.Range(0, p.NumberOfVertices).Select(p.GetPoint3dAt).Concat(p.Closed ? new[] { p.GetPoint3dAt(0) } : new Point3d[0])
                : curve is Polyline3d p3 ? p3.Vertices.Select(v => v.Position).Concat(p3.Closed ? new[] { p3.Vertices[0].Position } : new Point3d[0])
                : new[] { curve.StartPoint, curve.EndPoint };
            line.points.AddRange(vertices.Select(v => (v, true)));
            if (line.Length2D < 1e-9) throw new AcException(ErrorStatus.InvalidInput, "eInvalidInput");
            ((BlockTableRecord)curve.OwnerId.GetObject(OpenMode.ForWrite)).AppendEntity(line);
            return line.ObjectId;
        }

        public int PointsCount => points.Count;
        public int PIPointsCount => points.Count(p => p.IsPI);
        public int ElevationPointsCount => points.Count(p => !p.IsPI);
        public double Length2D => Enumerable.Range(0, points.Count - 1).Sum(i => Plan(i));
        public double Length3D => Enumerable.Range(0, points.Count - 1).Sum(i => points[i].Point.DistanceTo(points[i + 1].Point));
        public double MaxElevation => points.Max(p => p.Point.Z);
        public double MinElevation => points.Min(p => p.Point.Z);
        public double MaxGrade => Enumerable.Range(0, points.Count - 1).Max(Grade);
        public double MinGrade => Enumerable.Range(0, points.Count - 1).Min(Grade);

        /// <summary>The 3d polyline through all the points.</summary>
        public Curve BaseCurve => new Polyline3d(Poly3dType.SimplePoly, new Point3dCollection(points.Select(p => p.Point).ToArray()), false);

        public override Point3d StartPoint => points[0].Point;
        public override Point3d EndPoint => points[points.Count - 1].Point;
        public override Curve3d GetGeCurve() => throw new AcException(ErrorStatus.NotApplicable, "eNotApplicable");
        public override Extents3d GeometricExtents => Box(points.Select(p => p.Point));

        public Point3dCollection GetPoints(FeatureLinePointType type) => new Point3dCollection(points
            .Where(p => type == FeatureLinePointType.AllPoints || p.IsPI == (type == FeatureLinePointType.PIPoint)).Select(p => p.Point).ToArray());

        public void SetPointElevation(int index, double elevation)
        {
            if (index < 0 || index >= points.Count) throw new AcException(ErrorStatus.InvalidInput, "eInvalidIndex");
            points[index] = (new Point3d(points[index].Point.X, points[index].Point.Y, elevation), points[index].IsPI);
        }

        /// <summary>Each point takes the surface's elevation; with intermediate points, elevation points are added where segments cross the surface's triangle edges.</summary>
        public void AssignElevationsFromSurface(ObjectId surfaceId, bool includeIntermediateGradeBreaks)
        {
            var surface = (Surface)surfaceId.GetObject(OpenMode.ForRead);
            double Z(Point3d p) => surface.GetIntersectionPoint(new Point3d(p.X, p.Y, -1e9), Vector3d.ZAxis).Z;
            if (includeIntermediateGradeBreaks)
                for (int i = points.Count - 2; i >= 0; i--)
                {
                    Point3d a = points[i].Point, b = points[i + 1].Point;
                    var cuts = surface.Triangles.SelectMany(t => Enumerable.Range(0, 3).Select(k => Cut(a, b, t[k], t[(k + 1) % 3])))
                        .Where(t => t > 1e-9 && t < 1 - 1e-9).Distinct().OrderByDescending(t => t).ToList();
                    foreach (double t in cuts)
                        points.Insert(i + 1, (a + (b - a) * t, false));
                }
            for (int i = 0; i < points.Count; i++)
                SetPointElevation(i, Z(points[i].Point));
        }

        public void InsertPIPoint(Point3d point) => Insert(point, true);
        public void InsertElevationPoint(Point3d point) => Insert(point, false);

        public override Point3d GetPointAtDist(double value) => GetPointAtParameter(ParameterAtPlanDistance(value));
        public double GetDistAtPoint(Point3d point) => Along(point, Plan);
        public double Get3dDistanceAtPoint(Point3d point) => Along(point, i => points[i].Point.DistanceTo(points[i + 1].Point));

        public double GetParameterAtPoint(Point3d point)
        {
            (int i, double t) = Nearest(point);
            return i + t;
        }

        public Point3d GetPointAtParameter(double value)
        {
            if (value < -1e-9 || value > points.Count - 1 + 1e-9) throw new AcException(ErrorStatus.InvalidInput, "eInvalidInput");
            int i = Math.Min((int)Math.Floor(value), points.Count - 2);
            return points[i].Point + (points[i + 1].Point - points[i].Point) * (value - i);
        }

        public Vector3d GetFirstDerivative(Point3d point) => Segment(Nearest(point).i);

        /// <summary>The grade of the segment that ends at the point (or holds it).</summary>
        public double GetGradeInAtPoint(Point3d point)
        {
            (int i, double t) = Nearest(point);
            return Grade(t < 1e-9 && i > 0 ? i - 1 : i);
        }

        /// <summary>The grade of the segment that starts at the point (or holds it).</summary>
        public double GetGradeOutAtPoint(Point3d point)
        {
            (int i, double t) = Nearest(point);
            return Grade(t > 1 - 1e-9 && i < points.Count - 2 ? i + 1 : i);
        }

        /// <summary>The change of direction in plan at a point of the line, in radians; 0 within a segment.</summary>
        public double GetDeflectionAngleAtPoint(Point3d point)
        {
            (int i, double t) = Nearest(point);
            int at = t < 1e-9 ? i : t > 1 - 1e-9 ? i + 1 : -1;
            if (at <= 0 || at >= points.Count - 1)
                return 0;
            Vector3d a = Segment(at - 1), b = Segment(at);
            return Math.Abs(Math.Atan2(a.X * b.Y - a.Y * b.X, a.X * b.X + a.Y * b.Y));
        }

        private Vector3d Segment(int i) => points[i + 1].Point - points[i].Point;
        private double Plan(int i) => Math.Sqrt(Math.Pow(Segment(i).X, 2) + Math.Pow(Segment(i).Y, 2));
        private double Grade(int i) => Plan(i) == 0 ? 0 : Segment(i).Z / Plan(i);

        /// <summary>The segment and its parameter (0 to 1) nearest the point in plan.</summary>
        private (int i, double t) Nearest(Point3d p)
        {
            (int i, double t, double d) best = (0, 0, double.MaxValue);
            for (int i = 0; i + 1 < points.Count; i++)
            {
                Vector3d s = Segment(i);
                double len = s.X * s.X + s.Y * s.Y;
                double t = len == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - points[i].Point.X) * s.X + (p.Y - points[i].Point.Y) * s.Y) / len));
                double dx = points[i].Point.X + s.X * t - p.X, dy = points[i].Point.Y + s.Y * t - p.Y, d = dx * dx + dy * dy;
                if (d < best.d - 1e-12)
                    best = (i, t, d);
            }
            return (best.i, best.t);
        }

        private double Along(Point3d point, Func<int, double> length)
        {
            (int i, double t) = Nearest(point);
            return Enumerable.Range(0, i).Sum(length) + length(i) * t;
        }

        private double ParameterAtPlanDistance(double distance)
        {
            if (distance < -1e-9 || distance > Length2D + 1e-9) throw new AcException(ErrorStatus.InvalidInput, "eInvalidInput");
            for (int i = 0; i + 1 < points.Count; i++)
            {
                if (distance <= Plan(i) || i == points.Count - 2)
                    return i + (Plan(i) == 0 ? 0 : Math.Min(1, distance / Plan(i)));
                distance -= Plan(i);
            }
            return 0;
        }

        private void Insert(Point3d point, bool isPI)
        {
            (int i, double t) = Nearest(point);
            int at = t < 1e-9 ? i : t > 1 - 1e-9 ? i + 1 : -1;
            if (at >= 0)
                points[at] = (point, isPI || points[at].IsPI);
            else
                points.Insert(i + 1, (point, isPI));
        }

        /// <summary>Where segment a-b crosses edge c-d in plan, as a fraction of a-b; NaN when it does not.</summary>
        private static double Cut(Point3d a, Point3d b, Point3d c, Point3d d)
        {
            double rx = b.X - a.X, ry = b.Y - a.Y, sx = d.X - c.X, sy = d.Y - c.Y, den = rx * sy - ry * sx;
            if (Math.Abs(den) < 1e-12) return double.NaN;
            double t = ((c.X - a.X) * sy - (c.Y - a.Y) * sx) / den, u = ((c.X - a.X) * ry - (c.Y - a.Y) * rx) / den;
            return u >= 0 && u <= 1 ? t : double.NaN;
        }
    }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        public ObjectIdCollection GetSiteIds() => new ObjectIdCollection(database.Objects.OfType<Autodesk.Civil.DatabaseServices.Site>().Select(s => s.ObjectId).ToArray());
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Polyline3d
    {
        /// <summary>Whether its vertices lie in one plane.</summary>
        public override bool IsPlanar
        {
            get
            {
                var p = Vertices.Select(v => v.Position).ToList();
                Vector3d n = Enumerable.Range(1, Math.Max(0, p.Count - 2)).Select(i => (p[i] - p[0]).CrossProduct(p[i + 1] - p[0])).FirstOrDefault(v => v.Length > 1e-9);
                return n.Length <= 1e-9 || p.All(q => Math.Abs((q - p[0]).DotProduct(n.GetNormal())) < 1e-6);
            }
        }
    }
}
