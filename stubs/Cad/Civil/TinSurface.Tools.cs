// Stand-in for Civil 3D's TIN surface (Autodesk.Civil.DatabaseServices.TinSurface) and the tools that the
// TIN surface nodes call on it. The surface is its triangles (Surface.Triangles), elevations are read from
// them. Breaklines add their points and edges, and the surface is triangulated again by NetTopologySuite's
// conforming Delaunay triangulation, which keeps every breakline edge: standard ones with their own
// elevations (weeded, then supplemented), non-destructive ones at the surface's elevations where they cross
// its edges, proximity ones joining the surface points nearest their vertices, walls as a top and a foot
// line a little to one side. Contours are cut from the triangles at each elevation and joined into
// polylines (NetTopologySuite's line merger), as are the border (the edges of one triangle only) and the
// watersheds (the border of the triangles that drain to each low point, each vertex flowing to its lowest
// neighbour). Solids stay plain: one per triangle, kept as its six corners, made in the drawing or in a
// drawing file of the host's. Cropping keeps the parts of the triangles inside the boundary that holds the
// kept location (outside every boundary when none does).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using NetTopologySuite.Operation.Linemerge;
using NetTopologySuite.Triangulate;
using NetTopologySuite.Triangulate.Polygon;
using Nts = NetTopologySuite.Geometries;
using Curve = Autodesk.AutoCAD.DatabaseServices.Curve;
using Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline;

namespace Autodesk.Civil.DatabaseServices
{
    public enum SurfaceExtractionSettingsType { Plan = 0, Model = 1 }

    public class TinSurface : Surface
    {
        private static readonly Nts.GeometryFactory Factory = new Nts.GeometryFactory();

        // The breakline edges added so far: each new triangulation keeps them all.
        private readonly List<(Point3d a, Point3d b)> edges = new List<(Point3d, Point3d)>();

        public new TinSurfaceTriangleCollection Triangles => new TinSurfaceTriangleCollection(base.Triangles);
        public SurfaceDefinitionBreaklines BreaklinesDefinition => new SurfaceDefinitionBreaklines(this);

        /// <summary>The elevation at x, y from the triangle that holds it; false outside the surface.</summary>
        internal bool TryElevationAt(double x, double y, out double z)
        {
            foreach (Point3d[] t in base.Triangles)
            {
                double d = (t[1].Y - t[2].Y) * (t[0].X - t[2].X) + (t[2].X - t[1].X) * (t[0].Y - t[2].Y);
                if (Math.Abs(d) < 1e-12)
                    continue;
                double u = ((t[1].Y - t[2].Y) * (x - t[2].X) + (t[2].X - t[1].X) * (y - t[2].Y)) / d;
                double v = ((t[2].Y - t[0].Y) * (x - t[2].X) + (t[0].X - t[2].X) * (y - t[2].Y)) / d;
                if (u >= -1e-9 && v >= -1e-9 && u + v <= 1 + 1e-9)
                {
                    z = u * t[0].Z + v * t[1].Z + (1 - u - v) * t[2].Z;
                    return true;
                }
            }
            z = 0;
            return false;
        }

        /// <summary>Adds breaklines (runs of points) and triangulates the surface's points again, keeping every breakline edge.</summary>
        internal void AddBreaklines(IEnumerable<List<Point3d>> lines)
        {
            var z = new Dictionary<(double, double), double>();
            foreach (Point3d p in base.Triangles.SelectMany(t => t))
                z[(p.X, p.Y)] = p.Z;
            foreach (List<Point3d> line in lines)
            {
                line.ForEach(p => z[(p.X, p.Y)] = p.Z);
                edges.AddRange(line.Zip(line.Skip(1), (a, b) => (a, b)).Where(e => e.a.X != e.b.X || e.a.Y != e.b.Y));
            }
            var builder = new ConformingDelaunayTriangulationBuilder();
            builder.SetSites(Factory.CreateMultiPointFromCoords(z.Keys.Select(k => new Nts.Coordinate(k.Item1, k.Item2)).ToArray()));
            builder.Constraints = Factory.CreateMultiLineString(edges.Select(e => Factory.CreateLineString(new[] { new Nts.Coordinate(e.a.X, e.a.Y), new Nts.Coordinate(e.b.X, e.b.Y) })).ToArray());
            var triangles = builder.GetTriangles(Factory).Geometries.Select(g => g.Coordinates.Take(3).Select(c => new Point3d(c.X, c.Y, Elevation(z, c.X, c.Y))).ToArray()).ToList();
            base.Triangles.Clear();
            base.Triangles.AddRange(triangles);
        }

        /// <summary>A point's own elevation; on a breakline edge where the triangulation split it, the edge's.</summary>
        private double Elevation(Dictionary<(double, double), double> z, double x, double y)
        {
            if (z.TryGetValue((x, y), out double known))
                return known;
            foreach (var (a, b) in edges)
            {
                double len = Math.Sqrt((b.X - a.X) * (b.X - a.X) + (b.Y - a.Y) * (b.Y - a.Y));
                double t = ((x - a.X) * (b.X - a.X) + (y - a.Y) * (b.Y - a.Y)) / (len * len);
                if (t >= 0 && t <= 1 && Math.Abs((x - a.X) * (b.Y - a.Y) - (y - a.Y) * (b.X - a.X)) / len < 1e-6)
                    return a.Z + (b.Z - a.Z) * t;
            }
            return TryElevationAt(x, y, out double onSurface) ? onSurface : 0;
        }

        /// <summary>The points along a curve: vertices, and on arcs points no farther than the mid-ordinate from the arc.</summary>
        internal static List<Point3d> Vertices(Curve curve, double midOrdinate)
        {
            var points = new List<Point3d>();
            switch (curve)
            {
                case Polyline3d p3:
                    points.AddRange(p3.Vertices.Select(v => v.Position));
                    if (p3.Closed) points.Add(points[0]);
                    break;
                case Polyline p:
                    int segments = p.Closed ? p.NumberOfVertices : p.NumberOfVertices - 1;
                    for (int i = 0; i < segments; i++)
                    {
                        points.Add(p.GetPoint3dAt(i));
                        if (p.GetBulgeAt(i) != 0)
                            points.AddRange(Along(p.GetArcSegmentAt(i), midOrdinate));
                    }
                    points.Add(p.Closed ? p.GetPoint3dAt(0) : p.GetPoint3dAt(p.NumberOfVertices - 1));
                    break;
                default:
                    Curve3d g = curve.GetGeCurve();
                    points.Add(g.StartPoint);
                    if (g is CircularArc3d arc)
                        points.AddRange(Along(arc, midOrdinate));
                    points.Add(g.EndPoint);
                    break;
            }
            return points;
        }

        private static IEnumerable<Point3d> Along(CircularArc3d arc, double midOrdinate)
        {
            double sweep = arc.EndAngle - arc.StartAngle;
            int n = midOrdinate <= 0 || midOrdinate >= arc.Radius ? 1 : (int)Math.Ceiling(sweep / (2 * Math.Acos(1 - midOrdinate / arc.Radius)));
            return Enumerable.Range(1, Math.Max(0, n - 1)).Select(k => arc.EvaluatePoint(arc.StartAngle + sweep * k / n));
        }

        /// <summary>The edges of the triangles that belong to one triangle only, joined into closed runs.</summary>
        private static IEnumerable<List<Point3d>> Outline(IEnumerable<Point3d[]> triangles)
        {
            var count = new Dictionary<(Point3d, Point3d), int>();
            foreach (Point3d[] t in triangles)
                for (int k = 0; k < 3; k++)
                {
                    var e = Ordered(t[k], t[(k + 1) % 3]);
                    count[e] = count.TryGetValue(e, out int c) ? c + 1 : 1;
                }
            return Join(count.Where(e => e.Value == 1).Select(e => e.Key));
        }

        private static (Point3d, Point3d) Ordered(Point3d a, Point3d b) => a.X < b.X || a.X == b.X && a.Y < b.Y ? (a, b) : (b, a);

        private static IEnumerable<List<Point3d>> Join(IEnumerable<(Point3d a, Point3d b)> segments)
        {
            var merger = new LineMerger();
            foreach (var (a, b) in segments)
                merger.Add(Factory.CreateLineString(new[] { new Nts.CoordinateZ(a.X, a.Y, a.Z), new Nts.CoordinateZ(b.X, b.Y, b.Z) }));
            return merger.GetMergedLineStrings().Cast<Nts.LineString>().Select(l => l.Coordinates.Select(c => new Point3d(c.X, c.Y, c.Z)).ToList());
        }

        /// <summary>Closed 3d polylines in model space along the runs (flat at 0 in plan).</summary>
        private ObjectIdCollection Draw(IEnumerable<List<Point3d>> runs, SurfaceExtractionSettingsType settingsType)
        {
            var ids = new ObjectIdCollection();
            foreach (List<Point3d> run in runs)
            {
                bool closed = run.Count > 2 && run[0].Equals(run[run.Count - 1]);
                var points = run.Take(closed ? run.Count - 1 : run.Count).Select(p => settingsType == SurfaceExtractionSettingsType.Plan ? new Point3d(p.X, p.Y, 0) : p).ToArray();
                ids.Add(Database.ModelSpace.AppendEntity(new Polyline3d(Poly3dType.SimplePoly, new Point3dCollection(points), closed)));
            }
            return ids;
        }

        public ObjectIdCollection ExtractBorder(SurfaceExtractionSettingsType settingsType) => Draw(Outline(base.Triangles), settingsType);

        /// <summary>Each vertex drains to its lowest lower neighbour; the triangles drain with their lowest vertex, to the low point it reaches.</summary>
        public ObjectIdCollection ExtractWatershed(SurfaceExtractionSettingsType settingsType)
        {
            var lower = new Dictionary<Point3d, Point3d>();
            foreach (Point3d[] t in base.Triangles)
                foreach (Point3d p in t)
                    foreach (Point3d q in t)
                        if (q.Z < p.Z && (!lower.TryGetValue(p, out Point3d l) || q.Z < l.Z))
                            lower[p] = q;
            Point3d Sink(Point3d p) => lower.TryGetValue(p, out Point3d q) ? Sink(q) : p;
            return Draw(base.Triangles.GroupBy(t => Sink(t.OrderBy(p => p.Z).First())).SelectMany(basin => Outline(basin)), settingsType);
        }

        public ObjectIdCollection ExtractContours(double interval)
        {
            double low = base.Triangles.SelectMany(t => t).Min(p => p.Z), high = base.Triangles.SelectMany(t => t).Max(p => p.Z);
            return Contours(Enumerable.Range((int)Math.Ceiling(low / interval), (int)(Math.Floor(high / interval) - Math.Ceiling(low / interval)) + 1).Select(k => k * interval));
        }

        public ObjectIdCollection ExtractContours(double lowElevation, double highElevation, double interval) =>
            Contours(Enumerable.Range(0, (int)Math.Floor((highElevation - lowElevation) / interval + 1e-9) + 1).Select(k => lowElevation + k * interval));

        /// <summary>At each elevation, the segments where it cuts the triangles (a vertex at it counts as above), joined into polylines at that elevation.</summary>
        private ObjectIdCollection Contours(IEnumerable<double> levels)
        {
            var ids = new ObjectIdCollection();
            foreach (double level in levels)
            {
                var segments = new HashSet<(Point3d, Point3d)>();
                foreach (Point3d[] t in base.Triangles)
                {
                    var cuts = Enumerable.Range(0, 3).Select(k => Ordered(t[k], t[(k + 1) % 3])).Where(e => e.Item1.Z >= level != e.Item2.Z >= level)
                        .Select(e => e.Item1 + (e.Item2 - e.Item1) * ((level - e.Item1.Z) / (e.Item2.Z - e.Item1.Z))).ToList();
                    if (cuts.Count == 2 && !cuts[0].Equals(cuts[1]))
                        segments.Add(Ordered(cuts[0], cuts[1]));
                }
                foreach (List<Point3d> run in Join(segments))
                {
                    bool closed = run.Count > 2 && run[0].Equals(run[run.Count - 1]);
                    var contour = new Polyline { Elevation = level, Closed = closed };
                    foreach (Point3d p in run.Take(closed ? run.Count - 1 : run.Count))
                        contour.AddVertexAt(contour.NumberOfVertices, new Point2d(p.X, p.Y), 0, 0, 0);
                    ids.Add(Database.ModelSpace.AppendEntity(contour));
                }
            }
            return ids;
        }

        /// <summary>A solid on each triangle between its corners and the corners' other elevations (none where a corner has none).</summary>
        private ObjectIdCollection Solids(Database database, string layerName, int color, Func<Point3d, double?> other)
        {
            var ids = new ObjectIdCollection();
            foreach (Point3d[] t in base.Triangles)
            {
                double?[] z = t.Select(other).ToArray();
                if (z.Any(e => e == null))
                    continue;
                var solid = new Solid3d { Layer = layerName, Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, (short)color) };
                solid.Corners.AddRange(t.Select((p, k) => new Point3d(p.X, p.Y, Math.Max(p.Z, z[k].Value))).Concat(t.Select((p, k) => new Point3d(p.X, p.Y, Math.Min(p.Z, z[k].Value)))));
                ids.Add(database.ModelSpace.AppendEntity(solid));
            }
            return ids;
        }

        /// <summary>The solids in a new drawing file of the host's at the path.</summary>
        private ObjectIdCollection SolidsToFile(string fileName, string layerName, int color, Func<Point3d, double?> other)
        {
            var file = new Database();
            if (!((LayerTable)file.LayerTableId.Object).Has(layerName))
                file.Add(new LayerTableRecord { Name = layerName }, file.LayerTableId.Object);
            ObjectIdCollection ids = Solids(file, layerName, color, other);
            DocumentCollection.WriteDrawing(file, fileName);
            return ids;
        }

        private double? Below(Point3d p, double depth) => p.Z - depth;
        private double? BottomOf(ObjectId bottomSurfaceId, Point3d p) => ((TinSurface)bottomSurfaceId.Object).TryElevationAt(p.X, p.Y, out double z) ? z : (double?)null;

        public ObjectIdCollection CreateSolidsAtDepth(double depth, string layerName, int color) => Solids(Database, layerName, color, p => Below(p, depth));
        public ObjectIdCollection CreateSolidsAtDepthToFile(double depth, string layerName, int color, ref string fileName) => SolidsToFile(fileName, layerName, color, p => Below(p, depth));
        public ObjectIdCollection CreateSolidsAtFixedElevation(double elevation, string layerName, int color) => Solids(Database, layerName, color, p => elevation);
        public ObjectIdCollection CreateSolidsAtFixedElevationToFile(double elevation, string layerName, int color, ref string fileName) => SolidsToFile(fileName, layerName, color, p => elevation);
        public ObjectIdCollection CreateSolidsAtSurface(ObjectId bottomSurfaceId, string layerName, int color) => Solids(Database, layerName, color, p => BottomOf(bottomSurfaceId, p));
        public ObjectIdCollection CreateSolidsAtSurfaceToFile(ObjectId bottomSurfaceId, string layerName, int color, ref string fileName) => SolidsToFile(fileName, layerName, color, p => BottomOf(bottomSurfaceId, p));

        /// <summary>
        /// A new surface in the drawing's model space: the parts of the surface's triangles inside the closed
        /// boundary curve that holds the kept point, or outside every boundary when none holds it, each
        /// triangulated again with its elevations on the triangle's plane.
        /// </summary>
        public static ObjectId CreateByCropping(Database database, string surfaceName, ObjectId fromSurfaceId, ObjectIdCollection boundaryIds, Point2d keepPoint)
        {
            var from = (TinSurface)fromSurfaceId.Object;
            var rings = boundaryIds.Select(id => Vertices((Curve)id.Object, 0.01)).Select(v => Factory.CreatePolygon(v.Concat(new[] { v[0] }).Select(p => new Nts.Coordinate(p.X, p.Y)).ToArray())).ToList();
            Nts.Geometry keep = rings.Where(r => r.Contains(Factory.CreatePoint(new Nts.Coordinate(keepPoint.X, keepPoint.Y)))).OrderBy(r => r.Area).FirstOrDefault();
            if (keep == null)
                keep = rings.Aggregate((Nts.Geometry)Factory.CreatePolygon(from.Triangles.Envelope()), (g, r) => g.Difference(r));
            var cropped = new TinSurface { Name = surfaceName };
            foreach (Point3d[] t in ((Surface)from).Triangles)
            {
                Nts.Geometry part = Factory.CreatePolygon(t.Concat(new[] { t[0] }).Select(p => new Nts.Coordinate(p.X, p.Y)).ToArray()).Intersection(keep);
                for (int i = 0; i < part.NumGeometries; i++)
                    if (part.GetGeometryN(i) is Nts.Polygon piece && piece.Area > 1e-9)
                        foreach (Nts.Geometry tri in ((Nts.GeometryCollection)ConstrainedDelaunayTriangulator.Triangulate(piece)).Geometries)
                            ((Surface)cropped).Triangles.Add(tri.Coordinates.Take(3).Select(c => OnPlane(t, c.X, c.Y)).ToArray());
            }
            if (((Surface)cropped).Triangles.Count == 0)
                return ObjectId.Null;
            return database.ModelSpace.AppendEntity(cropped);
        }

        private static Point3d OnPlane(Point3d[] t, double x, double y)
        {
            Vector3d n = (t[1] - t[0]).CrossProduct(t[2] - t[0]);
            return new Point3d(x, y, t[0].Z - (n.X * (x - t[0].X) + n.Y * (y - t[0].Y)) / n.Z);
        }
    }

    /// <summary>The triangles of a TIN surface.</summary>
    public class TinSurfaceTriangleCollection : IEnumerable<TinSurfaceTriangle>
    {
        private readonly List<Point3d[]> triangles;
        internal TinSurfaceTriangleCollection(List<Point3d[]> triangles) { this.triangles = triangles; }
        public int Count => triangles.Count;

        /// <summary>The host program reads a drawing's triangles into the surface.</summary>
        internal void AddRange(IEnumerable<Point3d[]> added) => triangles.AddRange(added);
        internal Nts.Coordinate[] Envelope()
        {
            var all = triangles.SelectMany(t => t).ToList();
            double x0 = all.Min(p => p.X), y0 = all.Min(p => p.Y), x1 = all.Max(p => p.X), y1 = all.Max(p => p.Y);
            return new[] { new Nts.Coordinate(x0, y0), new Nts.Coordinate(x1, y0), new Nts.Coordinate(x1, y1), new Nts.Coordinate(x0, y1), new Nts.Coordinate(x0, y0) };
        }

        public IEnumerator<TinSurfaceTriangle> GetEnumerator() => triangles.Select(t => new TinSurfaceTriangle(t)).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class TinSurfaceTriangle
    {
        internal TinSurfaceTriangle(Point3d[] corners) { Vertex1 = new TinSurfaceVertex(corners[0]); Vertex2 = new TinSurfaceVertex(corners[1]); Vertex3 = new TinSurfaceVertex(corners[2]); }
        public TinSurfaceVertex Vertex1 { get; }
        public TinSurfaceVertex Vertex2 { get; }
        public TinSurfaceVertex Vertex3 { get; }
    }

    public class TinSurfaceVertex
    {
        internal TinSurfaceVertex(Point3d location) { Location = location; }
        public Point3d Location { get; }
        public override string ToString() => Location.ToString();
    }

    public class WallBreaklineCreationData
    {
        public ObjectId SourceId { get; set; }
        public double Elevation { get; set; }
        public bool IsRightSideOffset { get; set; }
    }

    /// <summary>The breaklines of a TIN surface's definition.</summary>
    public class SurfaceDefinitionBreaklines
    {
        // How far to its side a wall's foot lies from its top.
        private const double WallOffset = 0.01;
        private readonly TinSurface surface;
        internal SurfaceDefinitionBreaklines(TinSurface surface) { this.surface = surface; }

        private static List<Point3d> Points(ObjectId id, double midOrdinate) => TinSurface.Vertices((Curve)id.Object, midOrdinate);

        /// <summary>
        /// Drops a middle vertex nearer than the weeding distance to the last one kept, or turning less than the
        /// weeding angle (degrees); then adds points so that none is farther than the maximum distance from the next.
        /// </summary>
        private static List<Point3d> Weeded(List<Point3d> points, double maxDist, double weedingDist, double weedingAngle)
        {
            var kept = new List<Point3d> { points[0] };
            for (int i = 1; i < points.Count - 1; i++)
            {
                Vector3d a = points[i] - kept[kept.Count - 1], b = points[i + 1] - points[i];
                double turn = new Vector3d(a.X, a.Y, 0).GetAngleTo(new Vector3d(b.X, b.Y, 0)) * 180 / Math.PI;
                if (a.Length >= weedingDist && (weedingAngle <= 0 || turn >= weedingAngle))
                    kept.Add(points[i]);
            }
            kept.Add(points[points.Count - 1]);
            var result = new List<Point3d> { kept[0] };
            for (int i = 1; i < kept.Count; i++)
            {
                int n = maxDist <= 0 ? 1 : Math.Max(1, (int)Math.Ceiling(kept[i - 1].DistanceTo(kept[i]) / maxDist));
                result.AddRange(Enumerable.Range(1, n).Select(k => kept[i - 1] + (kept[i] - kept[i - 1]) * ((double)k / n)));
            }
            return result;
        }

        public void AddStandardBreaklines(ObjectIdCollection entities, double midOrdinateDistance, double maximumDistance, double weedingDistance, double weedingAngle) =>
            surface.AddBreaklines(entities.Select(id => Weeded(Points(id, midOrdinateDistance), maximumDistance, weedingDistance, weedingAngle)).ToList());

        /// <summary>The line's vertices and its crossings of the triangles' edges, at the surface's elevations: the surface keeps its shape.</summary>
        public void AddNonDestructiveBreaklines(ObjectIdCollection entities, double midOrdinateDistance)
        {
            var lines = new List<List<Point3d>>();
            foreach (ObjectId id in entities)
            {
                List<Point3d> points = Points(id, midOrdinateDistance);
                var line = new List<Point3d>();
                for (int i = 0; i < points.Count; i++)
                {
                    line.Add(points[i]);
                    if (i + 1 < points.Count)
                        line.AddRange(surface.Triangles.SelectMany(t => new[] { (t.Vertex1.Location, t.Vertex2.Location), (t.Vertex2.Location, t.Vertex3.Location), (t.Vertex3.Location, t.Vertex1.Location) })
                            .Select(e => Crossing(points[i], points[i + 1], e.Item1, e.Item2)).Where(s => s > 0 && s < 1).Distinct().OrderBy(s => s)
                            .Select(s => points[i] + (points[i + 1] - points[i]) * s));
                }
                lines.Add(line.Select(p => surface.TryElevationAt(p.X, p.Y, out double z) ? new Point3d(p.X, p.Y, z) : (Point3d?)null).Where(p => p != null).Select(p => p.Value).ToList());
            }
            surface.AddBreaklines(lines);
        }

        /// <summary>Where along a to b (0 to 1) the segment meets c to d; -1 when it does not.</summary>
        private static double Crossing(Point3d a, Point3d b, Point3d c, Point3d d)
        {
            double den = (b.X - a.X) * (d.Y - c.Y) - (b.Y - a.Y) * (d.X - c.X);
            if (Math.Abs(den) < 1e-12)
                return -1;
            double s = ((c.X - a.X) * (d.Y - c.Y) - (c.Y - a.Y) * (d.X - c.X)) / den, u = ((c.X - a.X) * (b.Y - a.Y) - (c.Y - a.Y) * (b.X - a.X)) / den;
            return u >= 0 && u <= 1 ? s : -1;
        }

        /// <summary>Each vertex goes to the surface point nearest it; the points are joined in turn.</summary>
        public void AddProximityBreaklines(ObjectIdCollection entities, double midOrdinateDistance)
        {
            var points = surface.Triangles.SelectMany(t => new[] { t.Vertex1.Location, t.Vertex2.Location, t.Vertex3.Location }).Distinct().ToList();
            surface.AddBreaklines(entities.Select(id => Points(id, midOrdinateDistance)
                .Select(v => points.OrderBy(p => (p.X - v.X) * (p.X - v.X) + (p.Y - v.Y) * (p.Y - v.Y)).First()).Distinct().ToList()).ToList());
        }

        /// <summary>A wall's top runs along its line; its foot, at the wall's elevation, a little to the right or left of it.</summary>
        public void AddWallBreaklines(WallBreaklineCreationData[] walls, double midOrdinateDistance, double maximumDistance, double weedingDistance, double weedingAngle)
        {
            var lines = new List<List<Point3d>>();
            foreach (WallBreaklineCreationData wall in walls)
            {
                List<Point3d> top = Weeded(Points(wall.SourceId, midOrdinateDistance), maximumDistance, weedingDistance, weedingAngle);
                lines.Add(top);
                lines.Add(top.Select((p, i) =>
                {
                    Vector3d along = top[Math.Min(i + 1, top.Count - 1)] - top[Math.Max(i - 1, 0)];
                    Vector3d side = new Vector3d(along.Y, -along.X, 0).GetNormal() * (wall.IsRightSideOffset ? WallOffset : -WallOffset);
                    return new Point3d(p.X + side.X, p.Y + side.Y, wall.Elevation);
                }).ToList());
            }
            surface.AddBreaklines(lines);
        }
    }
}
