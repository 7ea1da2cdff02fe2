// Stand-in for the curve operations of Autodesk.AutoCAD.DatabaseServices and Geometry that the
// road checks use: intersections of lines, arcs, circles and polylines (straight segments),
// distance along a polyline to a point on it, offset of a polyline, joining curves to a 3d
// polyline (arcs joined as chords every 5 degrees), 3d polylines made from points, table breaks,
// vectors between 2d points and a vector's angle on a plane. All computed for real.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.Geometry
{
    public partial struct Point2d
    {
        public Vector2d GetVectorTo(Point2d point) => point - this;
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum Intersect { OnBothOperands = 0, ExtendThis = 1, ExtendArgument = 2, ExtendBoth = 3 }

    public enum Poly3dType { SimplePoly = 0, QuadSplinePoly = 1, CubicSplinePoly = 2 }

    public enum TableBreakFlowDirection { Right = 1, Vertical = 2, Left = 4 }

    [Flags]
    public enum TableBreakOptions { None = 0, EnableBreaking = 1, RepeatTopLabels = 2, RepeatBottomLabels = 4, AllowManualPositions = 8, AllowManualHeights = 16 }

    public partial class Table
    {
        internal readonly Dictionary<int, double> BreakHeights = new Dictionary<int, double>();
        public TableBreakFlowDirection BreakFlowDirection { get; set; } = TableBreakFlowDirection.Right;
        public TableBreakOptions BreakOptions { get; set; }
        public double BreakSpacing { get; private set; }
        public void SetBreakSpacing(double spacing) => BreakSpacing = spacing;
        public void SetBreakHeight(int index, double height) => BreakHeights[index] = height;
    }

    public partial class Polyline3d
    {
        public Polyline3d() { }

        public Polyline3d(Poly3dType type, Point3dCollection vertices, bool closed)
        {
            foreach (Point3d p in vertices)
                Vertices.Add(new PolylineVertex3d(p));
            Closed = closed;
        }

        /// <summary>Its vertices are made objects of the drawing with it.</summary>
        internal void Own()
        {
            foreach (PolylineVertex3d v in Vertices.Where(v => v.Database == null))
                Database.Add(v, this);
        }
    }

    public static class CurveOperations
    {
        /// <summary>The points of a curve that stand for it when it is joined or intersected (arcs every 5 degrees).</summary>
        internal static List<Point3d> Points(Entity entity)
        {
            switch (entity)
            {
                case Line l: return new List<Point3d> { l.StartPoint, l.EndPoint };
                case Polyline3d p: return p.Vertices.Select(v => v.Position).ToList();
                case Polyline p: return Enumerable.Range(0, p.NumberOfVertices + (p.Closed ? 1 : 0)).Select(i => p.GetPoint3dAt(i % p.NumberOfVertices)).ToList();
                case Arc a:
                    int n = Math.Max(1, (int)Math.Ceiling(a.TotalAngle / (Math.PI / 36)));
                    return Enumerable.Range(0, n + 1).Select(i => a.GetGeCurve().EvaluatePoint(a.TotalAngle * i / n)).ToList();
                default: throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
            }
        }

        /// <summary>Joins curves that meet its ends: their points are added at the end they meet.</summary>
        public static void JoinEntities(this Curve curve, Entity[] entities)
        {
            if (!(curve is Polyline3d poly))
                throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNotApplicable");
            foreach (Entity e in entities)
            {
                List<Point3d> pts = Points(e);
                Point3d end = poly.EndPoint, start = poly.StartPoint;
                if (pts.Last().DistanceTo(end) < pts[0].DistanceTo(end) && pts.Last().DistanceTo(end) < 1e-4)
                    pts.Reverse();
                if (pts[0].DistanceTo(end) < 1e-4)
                    pts.Skip(1).ToList().ForEach(p => poly.Vertices.Add(new PolylineVertex3d(p)));
                else if (pts.Last().DistanceTo(start) < 1e-4 || pts[0].DistanceTo(start) < 1e-4)
                {
                    if (pts[0].DistanceTo(start) < 1e-4)
                        pts.Reverse();
                    poly.Vertices.InsertRange(0, pts.Take(pts.Count - 1).Select(p => new PolylineVertex3d(p)));
                }
                else
                    throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "eNotConnected");
            }
            if (poly.Database != null)
                poly.Own();
        }

        /// <summary>
        /// The polyline offset by a distance, left of its direction for a negative one, on its layer: each straight
        /// segment moved along its normal, each arc kept about its centre with its radius changed by the distance;
        /// neighbours meet where they cross, extended as needed; a closed polyline stays closed, its closing segment offset too.
        /// </summary>
        public static DBObjectCollection GetOffsetCurves(this Polyline polyline, double offsetDist)
        {
            int n = polyline.NumberOfVertices, m = polyline.Closed ? n : n - 1;
            var pts = Enumerable.Range(0, n).Select(polyline.GetPoint2dAt).ToList();
            // Each segment moved: its ends and, for an arc, its centre and new radius (0 for a straight segment).
            var moved = new List<(Point2d s, Point2d e, Point2d c, double r)>();
            for (int i = 0; i < m; i++)
            {
                Point2d p = pts[i], q = pts[(i + 1) % n];
                double b = polyline.GetBulgeAt(i), dx = q.X - p.X, dy = q.Y - p.Y, len = Math.Sqrt(dx * dx + dy * dy);
                if (b == 0)
                {
                    var normal = new Vector2d(dy / len * offsetDist, -dx / len * offsetDist);
                    moved.Add((p + normal, q + normal, p, 0));
                    continue;
                }
                double h = len / 2 / Math.Tan(2 * Math.Atan(b)), radius = len / (2 * Math.Sin(2 * Math.Abs(Math.Atan(b))));
                var c = new Point2d((p.X + q.X) / 2 - dy / len * h, (p.Y + q.Y) / 2 + dx / len * h);
                double k = 1 + Math.Sign(b) * offsetDist / radius;
                moved.Add((new Point2d(c.X + (p.X - c.X) * k, c.Y + (p.Y - c.Y) * k), new Point2d(c.X + (q.X - c.X) * k, c.Y + (q.Y - c.Y) * k), c, radius * k));
            }
            var result = new Polyline { layer = polyline.layer, Closed = polyline.Closed };
            for (int i = 0; i < n; i++)
            {
                Point2d v = m < n && i == 0 ? moved[0].s : m < n && i == n - 1 ? moved[n - 2].e : Meet(moved[(i + m - 1) % m], moved[i]);
                result.AddVertexAt(i, v, polyline.GetBulgeAt(i), 0, 0);
            }
            // An arc's bulge is a quarter of the angle that it now sweeps about its centre, in its own sense.
            for (int i = 0; i < m; i++)
                if (moved[i].r != 0)
                {
                    Point2d c = moved[i].c, p = result.GetPoint2dAt(i), q = result.GetPoint2dAt((i + 1) % n);
                    double b = polyline.GetBulgeAt(i), angle = Math.Atan2((p.X - c.X) * (q.Y - c.Y) - (p.Y - c.Y) * (q.X - c.X), (p.X - c.X) * (q.X - c.X) + (p.Y - c.Y) * (q.Y - c.Y));
                    if (Math.Sign(angle) != Math.Sign(b))
                        angle += Math.Sign(b) * 2 * Math.PI;
                    result.SetBulgeAt(i, Math.Tan(angle / 4));
                }
            result.Elevation = polyline.Elevation;
            var curves = new DBObjectCollection();
            curves.Add(result);
            return curves;
        }

        /// <summary>Where two moved segments meet: their common end, else the crossing of their lines or circles nearest the first one's end.</summary>
        private static Point2d Meet((Point2d s, Point2d e, Point2d c, double r) a, (Point2d s, Point2d e, Point2d c, double r) b)
        {
            if (a.e.GetDistanceTo(b.s) < 1e-9)
                return a.e;
            double fx, fy, ux, uy, h;
            if (a.r == 0 && b.r == 0)
            {
                double ax = a.e.X - a.s.X, ay = a.e.Y - a.s.Y, bx = b.e.X - b.s.X, by = b.e.Y - b.s.Y, cross = ax * by - ay * bx;
                if (Math.Abs(cross) < 1e-12)
                    return a.e;
                double t = ((b.s.X - a.s.X) * by - (b.s.Y - a.s.Y) * bx) / cross;
                return new Point2d(a.s.X + ax * t, a.s.Y + ay * t);
            }
            if (a.r == 0 || b.r == 0)
            {
                var (line, circle) = a.r == 0 ? (a, b) : (b, a);
                double len = line.s.GetDistanceTo(line.e), lx = (line.e.X - line.s.X) / len, ly = (line.e.Y - line.s.Y) / len;
                double along = (circle.c.X - line.s.X) * lx + (circle.c.Y - line.s.Y) * ly;
                fx = line.s.X + lx * along; fy = line.s.Y + ly * along; ux = lx; uy = ly;
                h = Math.Sqrt(Math.Max(0, circle.r * circle.r - (fx - circle.c.X) * (fx - circle.c.X) - (fy - circle.c.Y) * (fy - circle.c.Y)));
            }
            else
            {
                double d = a.c.GetDistanceTo(b.c), x = (d * d + a.r * a.r - b.r * b.r) / (2 * d), cx = (b.c.X - a.c.X) / d, cy = (b.c.Y - a.c.Y) / d;
                fx = a.c.X + cx * x; fy = a.c.Y + cy * x; ux = -cy; uy = cx;
                h = Math.Sqrt(Math.Max(0, a.r * a.r - x * x));
            }
            Point2d one = new Point2d(fx + ux * h, fy + uy * h), two = new Point2d(fx - ux * h, fy - uy * h);
            return one.GetDistanceTo(a.e) <= two.GetDistanceTo(a.e) ? one : two;
        }

        /// <summary>The distance along the polyline from its start to a point on it.</summary>
        public static double GetDistAtPoint(this Polyline polyline, Point3d point)
        {
            List<Point3d> pts = Points(polyline);
            double along = 0, best = double.MaxValue, at = 0;
            for (int i = 0; i + 1 < pts.Count; i++)
            {
                Vector3d d = pts[i + 1] - pts[i];
                double len = d.Length, t = len == 0 ? 0 : Math.Max(0, Math.Min(len, (point - pts[i]).DotProduct(d) / len));
                double miss = (pts[i] + d * (len == 0 ? 0 : t / len)).DistanceTo(point);
                if (miss < best) { best = miss; at = along + t; }
                along += len;
            }
            if (best > 1e-4)
                throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "eInvalidInput: point not on curve");
            return at;
        }

        /// <summary>Where two curves cross in plan (straight pieces of lines and polylines, arcs and circles).</summary>
        public static void IntersectWith(this Entity entity, Entity other, Intersect intersectType, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker)
        {
            bool extendThis = intersectType == Intersect.ExtendThis || intersectType == Intersect.ExtendBoth;
            bool extendOther = intersectType == Intersect.ExtendArgument || intersectType == Intersect.ExtendBoth;
            if (entity is Circle || entity is Arc)
            {
                IntersectWith(other, entity, intersectType == Intersect.ExtendThis ? Intersect.ExtendArgument : intersectType == Intersect.ExtendArgument ? Intersect.ExtendThis : intersectType, points, otherGraphicSystemMarker, thisGraphicSystemMarker);
                return;
            }
            List<Point3d> a = Points(entity);
            for (int i = 0; i + 1 < a.Count; i++)
            {
                if (other is Circle || other is Arc)
                {
                    Point3d c = other is Circle ci ? ci.Center : ((Arc)other).Center;
                    double r = other is Circle cr ? cr.Radius : ((Arc)other).Radius;
                    double dx = a[i + 1].X - a[i].X, dy = a[i + 1].Y - a[i].Y, fx = a[i].X - c.X, fy = a[i].Y - c.Y;
                    double qa = dx * dx + dy * dy, qb = 2 * (fx * dx + fy * dy), qc = fx * fx + fy * fy - r * r, disc = qb * qb - 4 * qa * qc;
                    if (disc < 0 || qa == 0)
                        continue;
                    foreach (double t in new[] { (-qb - Math.Sqrt(disc)) / (2 * qa), (-qb + Math.Sqrt(disc)) / (2 * qa) }.Distinct())
                    {
                        var p = new Point3d(a[i].X + t * dx, a[i].Y + t * dy, a[i].Z + t * (a[i + 1].Z - a[i].Z));
                        bool onThis = extendThis || (t >= -1e-9 && t <= 1 + 1e-9);
                        bool onOther = extendOther || !(other is Arc arc) || OnArc(arc, p);
                        if (onThis && onOther && !points.Any(q => q.DistanceTo(p) < 1e-9))
                            points.Add(p);
                    }
                    continue;
                }
                List<Point3d> b = Points(other);
                for (int j = 0; j + 1 < b.Count; j++)
                {
                    double x1 = a[i].X, y1 = a[i].Y, x2 = a[i + 1].X, y2 = a[i + 1].Y, x3 = b[j].X, y3 = b[j].Y, x4 = b[j + 1].X, y4 = b[j + 1].Y;
                    double den = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4);
                    if (Math.Abs(den) < 1e-12)
                        continue;
                    double t = ((x1 - x3) * (y3 - y4) - (y1 - y3) * (x3 - x4)) / den, u = -((x1 - x2) * (y1 - y3) - (y1 - y2) * (x1 - x3)) / den;
                    if ((extendThis || (t >= -1e-9 && t <= 1 + 1e-9)) && (extendOther || (u >= -1e-9 && u <= 1 + 1e-9)))
                    {
                        var p = new Point3d(x1 + t * (x2 - x1), y1 + t * (y2 - y1), a[i].Z + t * (a[i + 1].Z - a[i].Z));
                        if (!points.Any(q => q.DistanceTo(p) < 1e-9))
                            points.Add(p);
                    }
                }
            }
        }

        private static bool OnArc(Arc arc, Point3d p)
        {
            double angle = Math.Atan2(p.Y - arc.Center.Y, p.X - arc.Center.X) - arc.StartAngle;
            angle = ((angle % (2 * Math.PI)) + 2 * Math.PI) % (2 * Math.PI);
            return angle <= arc.TotalAngle + 1e-9;
        }

        /// <summary>The angle of the vector about the plane's normal, from the plane's x axis.</summary>
        public static double AngleOnPlane(this Vector3d vector, Plane plane)
        {
            plane.Axes(out Vector3d x, out Vector3d y);
            double a = Math.Atan2(vector.DotProduct(y), vector.DotProduct(x));
            return a < 0 ? a + 2 * Math.PI : a;
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>Walks a result buffer's values.</summary>
    public class ResultBufferEnumerator : System.Collections.Generic.IEnumerator<TypedValue>
    {
        private readonly System.Collections.Generic.IEnumerator<TypedValue> inner;
        internal ResultBufferEnumerator(System.Collections.Generic.IEnumerator<TypedValue> inner) { this.inner = inner; }
        public TypedValue Current => inner.Current;
        object System.Collections.IEnumerator.Current => inner.Current;
        public bool MoveNext() => inner.MoveNext();
        public void Reset() => inner.Reset();
        public void Dispose() => inner.Dispose();
    }
}
