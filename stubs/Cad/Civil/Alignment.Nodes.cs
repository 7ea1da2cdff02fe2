// Stand-in for what Dynamo's alignment nodes use of Autodesk.Civil.DatabaseServices beyond the
// road checks: station and offset with a tolerance or out of range, station sets (points of
// intersection, geometry and inflection points, superelevation stations), the instantaneous radius,
// reversing the chain, exploding it into polylines, alignments made from a polyline or empty,
// offset alignment data, station equations, sample lines, superelevation critical stations, rail
// cant at a station (linear between the critical stations), and profiles made by layout, from
// their PVIs or by sampling a surface. Computed from the alignment's chain where the nodes read
// the result; what the drawing gives is held as it is.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentType { Centerline = 1, Offset = 2, CurbReturn = 3, Utility = 4, Rail = 5 }

    public enum StationTypes { GeometryPoint, Pi, Superelevation, CurveIncrement, CurveInflection, OffsetTargetCurve, RangeStart, RangeEnd }

    public enum StationEquationType { Increasing, Decreasing }

    public enum RailAlignmentPivotType { Center, CenterOfTrack, LeftRail, RightRail }

    public enum OffsetAlignmentLockMode { LockToNominalOffset, UnlockFromNominalOffset }

    public enum OffsetAlignmentSide { Left, Right }

    public enum OffsetAlignmentUpdateMode { Dynamic, Static }

    public enum ProfileType { EG, FG, CurbReturn, OffsetProfile, File, QuickProfile, CorridorFeature }

    /// <summary>A station of a station set: where it is along the alignment and in the drawing.</summary>
    public class Station
    {
        public double RawStation { get; set; }
        public Point3d Location { get; set; }
        public StationTypes StationType { get; set; }
    }

    public class StationEquation
    {
        public double RawStationBack { get; set; }
        public double StationBack { get; set; }
        public double StationAhead { get; set; }
        public StationEquationType EquationType { get; set; }
    }

    /// <summary>How an offset alignment follows its parent.</summary>
    public class OffsetAlignmentInfo
    {
        public ObjectId ParentAlignmentId { get; set; }
        public double NominalOffset { get; set; }
        public OffsetAlignmentSide Side => NominalOffset < 0 ? OffsetAlignmentSide.Left : OffsetAlignmentSide.Right;
        public OffsetAlignmentLockMode LockMode { get; set; }
        public bool LockToStartStation { get; set; }
        public bool LockToEndStation { get; set; }
        public OffsetAlignmentUpdateMode UpdateMode { get; set; }
    }

    /// <summary>The cant at one station: applied cant, rise of each rail and the point the section turns about.</summary>
    public class CantInfo
    {
        public double AppliedCANT { get; set; }
        public double LeftRailElevationDifference { get; set; }
        public double RightRailElevationDifference { get; set; }
        public RailAlignmentPivotType Pivot { get; set; }
    }

    public class RailAlignmentInfo
    {
        internal Alignment Alignment;
        public double TrackWidth { get; set; }
        public RailAlignmentPivotType Pivot { get; set; }

        /// <summary>The cant at a station, linear between the cant critical stations and none outside them.</summary>
        public CantInfo GetCantInfoAtStation(double station)
        {
            var stations = Alignment.CANTCriticalStaitons.ToList();
            CANTCriticalStation before = stations.LastOrDefault(s => s.Station <= station), after = stations.FirstOrDefault(s => s.Station > station);
            if (before == null || after == null)
                return new CantInfo { Pivot = Pivot, AppliedCANT = before != null && Math.Abs(before.Station - station) < 1e-9 ? before.AppliedCANT : 0 };
            double t = (station - before.Station) / (after.Station - before.Station);
            double Lerp(double a, double b) => a + (b - a) * t;
            return new CantInfo
            {
                Pivot = Pivot,
                AppliedCANT = Lerp(before.AppliedCANT, after.AppliedCANT),
                LeftRailElevationDifference = Lerp(before.LeftRailElevationDifference, after.LeftRailElevationDifference),
                RightRailElevationDifference = Lerp(before.RightRailElevationDifference, after.RightRailElevationDifference),
            };
        }
    }

    public partial class CANTCriticalStation
    {
        public double LeftRailElevationDifference { get; set; }
        public double RightRailElevationDifference { get; set; }
    }

    /// <summary>What makes an alignment from a polyline: the polyline, whether curves join its tangents, whether it is erased after.</summary>
    public class PolylineOptions
    {
        public ObjectId PlineId { get; set; }
        public bool AddCurvesBetweenTangents { get; set; }
        public bool EraseExistingEntities { get; set; }
    }

    /// <summary>The superelevation critical stations of an alignment, in station order: those of its superelevation curves and those added.</summary>
    public class SuperelevationCriticalStationCollection : IEnumerable<SuperelevationCriticalStation>
    {
        private readonly Alignment alignment;
        private readonly List<SuperelevationCriticalStation> stations;
        internal SuperelevationCriticalStationCollection(Alignment alignment) { this.alignment = alignment; stations = alignment.criticalStations; }
        public int Count => stations.Count;

        public SuperelevationCriticalStation Add(double station, SuperelevationCriticalStationType stationType, SuperelevationAttainmentRegionType regionType)
        {
            var added = new SuperelevationCriticalStation { Station = station, StationType = stationType, Region = regionType };
            int at = stations.FindIndex(s => s.Station > station);
            stations.Insert(at < 0 ? stations.Count : at, added);
            return added;
        }

        public void Remove(SuperelevationCriticalStation station)
        {
            stations.Remove(station);
            alignment.SuperelevationCurves.ForEach(c => c.CriticalStations.Remove(station));
        }

        /// <summary>The critical station nearest to the station within the tolerance; Nothing when there is none.</summary>
        public SuperelevationCriticalStation GetCriticalStationAt(double station, double tolerance) =>
            stations.Where(s => Math.Abs(s.Station - station) <= tolerance).OrderBy(s => Math.Abs(s.Station - station)).FirstOrDefault();

        public IEnumerator<SuperelevationCriticalStation> GetEnumerator() => stations.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Alignment
    {
        internal readonly List<SuperelevationCriticalStation> criticalStations = new List<SuperelevationCriticalStation>();
        public AlignmentType AlignmentType { get; set; } = AlignmentType.Centerline;
        public List<StationEquation> StationEquations { get; } = new List<StationEquation>();
        public OffsetAlignmentInfo OffsetAlignmentInfo { get; set; }
        public bool IsOffsetAlignment => OffsetAlignmentInfo != null;
        public RailAlignmentInfo RailAlignmentInfo => new RailAlignmentInfo { Alignment = this, TrackWidth = TrackWidth, Pivot = Pivot };
        public double TrackWidth { get; set; }
        public RailAlignmentPivotType Pivot { get; set; }
        public SuperelevationCriticalStationCollection SuperelevationCriticalStations => new SuperelevationCriticalStationCollection(this);

        public ObjectIdCollection GetChildOffsetAlignmentIds() =>
            new ObjectIdCollection(Database.Objects.OfType<Alignment>().Where(a => a.OffsetAlignmentInfo?.ParentAlignmentId == ObjectId).Select(a => a.ObjectId).ToArray());

        /// <summary>The point at a station and offset and the direction there (radians from the X axis).</summary>
        public void PointLocation(double station, double offset, double tolerance, out double xCoordinate, out double yCoordinate, out double direction)
        {
            double x = 0, y = 0;
            PointLocation(Math.Abs(station - StartingStation) <= tolerance ? StartingStation : Math.Abs(station - EndingStation) <= tolerance ? EndingStation : station, offset, ref x, ref y);
            xCoordinate = x;
            yCoordinate = y;
            direction = DirectionAtStation(station);
        }

        /// <summary>The station and offset of a point, and whether its foot lies beyond either end.</summary>
        public void StationOffsetAcceptOutOfRange(double easting, double northing, out double station, out double offset, out bool isOutOfRange)
        {
            double s = 0, o = 0;
            StationOffset(easting, northing, ref s, ref o);
            double x = 0, y = 0;
            PointLocation(s, o, ref x, ref y);
            isOutOfRange = Math.Abs(x - easting) + Math.Abs(y - northing) > 1e-6;
            station = s;
            offset = o;
        }

        private IEnumerable<AlignmentSubEntity> Chain => EntityList.SelectMany(e => e.Subs);

        private double DirectionAtStation(double station)
        {
            AlignmentSubEntity sub = Chain.FirstOrDefault(s => station <= s.EndStation + 1e-9) ?? Chain.Last();
            return sub.DirectionAt(Math.Max(0, Math.Min(sub.Length, station - sub.StartStation)));
        }

        /// <summary>The radius at a station: the inverse of the curvature there; infinite on a line.</summary>
        public double GetInstantaneousRadius(double station)
        {
            AlignmentSubEntity sub = Chain.FirstOrDefault(s => station <= s.EndStation + 1e-9 && station >= s.StartStation - 1e-9)
                ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: station " + station + " off the alignment");
            double k = sub.CurvatureIn + (sub.Length > 0 ? (sub.CurvatureOut - sub.CurvatureIn) * (station - sub.StartStation) / sub.Length : 0);
            return Math.Abs(k) < 1e-12 ? double.PositiveInfinity : 1 / Math.Abs(k);
        }

        private Station At(double station, StationTypes type)
        {
            double x = 0, y = 0;
            PointLocation(station, 0, ref x, ref y);
            return new Station { RawStation = station, Location = new Point3d(x, y, 0), StationType = type };
        }

        /// <summary>The stations of one kind, in station order.</summary>
        public Station[] GetStationSet(StationTypes type)
        {
            var subs = Chain.ToList();
            switch (type)
            {
                case StationTypes.Pi:
                    // Where the tangents at the ends of each curved entity meet.
                    var pis = new List<Station>();
                    foreach (AlignmentEntity e in EntityList.Where(e => !(e is AlignmentLine)))
                    {
                        AlignmentSubEntity first = e.Subs[0], last = e.Subs[e.Subs.Count - 1];
                        double a1 = first.StartDirection, a2 = last.DirectionAt(last.Length);
                        double det = Math.Cos(a1) * Math.Sin(a2) - Math.Sin(a1) * Math.Cos(a2);
                        if (Math.Abs(det) < 1e-12)
                            continue;
                        Point2d p = first.StartPoint, q = last.EndPoint;
                        double t = ((q.X - p.X) * Math.Sin(a2) - (q.Y - p.Y) * Math.Cos(a2)) / det;
                        var pi = new Point3d(p.X + t * Math.Cos(a1), p.Y + t * Math.Sin(a1), 0);
                        double station = 0, offset = 0;
                        StationOffset(pi.X, pi.Y, ref station, ref offset);
                        pis.Add(new Station { RawStation = station, Location = pi, StationType = type });
                    }
                    return pis.ToArray();
                case StationTypes.GeometryPoint:
                case StationTypes.CurveIncrement:
                    return subs.Select(s => s.StartStation).Concat(new[] { EndingStation }).Select(s => At(s, type)).ToArray();
                case StationTypes.CurveInflection:
                    // Where the turning changes side from one sub-entity to the next.
                    return subs.Zip(subs.Skip(1), (a, b) => (a, b)).Where(p => p.a.CurvatureOut * p.b.CurvatureIn < 0 || (p.a.CurvatureOut == 0 && p.b.CurvatureIn == 0 && p.a.CurvatureIn * p.b.CurvatureOut < 0))
                        .Select(p => At(p.b.StartStation, type)).ToArray();
                case StationTypes.Superelevation:
                    return criticalStations.Select(s => s.Station).OrderBy(s => s).Select(s => At(s, type)).ToArray();
                default:
                    // Offset targets and widening regions are not held: no stations.
                    return new Station[0];
            }
        }

        /// <summary>Runs the chain the other way: it starts where it ended, each arc and spiral turning the other way.</summary>
        public void Reverse()
        {
            AlignmentSubEntity last = Chain.Last();
            Point2d end = last.EndPoint;
            double direction = last.DirectionAt(last.Length) + Math.PI;
            foreach (AlignmentSubEntity s in Chain.Where(s => s.Heading != null))
                s.Heading = s.DirectionAt(s.Length) + Math.PI;
            // An entity placed on its own starts, the other way, where it ended.
            foreach (AlignmentEntity e in EntityList.Where(e => e.Subs[0].Origin != null))
            {
                AlignmentSubEntity first = e.Subs[0], final = e.Subs[e.Subs.Count - 1];
                Point2d at = final.EndPoint;
                double heading = final.DirectionAt(final.Length) + Math.PI;
                first.Origin = null;
                first.Heading = null;
                final.Origin = at;
                final.Heading = heading;
            }
            EntityList.Reverse();
            foreach (AlignmentEntity e in EntityList)
            {
                e.Subs.Reverse();
                foreach (AlignmentSubEntity s in e.Subs)
                {
                    if (s is AlignmentSubEntityArc arc)
                        arc.Clockwise = !arc.Clockwise;
                    else if (s is AlignmentSubEntitySpiral spiral)
                    {
                        spiral.Clockwise = !spiral.Clockwise;
                        double r = spiral.RadiusIn;
                        spiral.RadiusIn = spiral.RadiusOut;
                        spiral.RadiusOut = r;
                    }
                }
            }
            SetStart(StartingStation, end, direction);
        }

        /// <summary>One polyline for each entity: lines and arcs exactly, spirals through a point every metre.</summary>
        public override void Explode(DBObjectCollection entitySet)
        {
            foreach (AlignmentEntity e in EntityList)
            {
                var polyline = new Polyline { Layer = Layer };
                foreach (AlignmentSubEntity s in e.Subs)
                {
                    if (s is AlignmentSubEntitySpiral)
                    {
                        int n = Math.Max(2, (int)Math.Ceiling(s.Length));
                        for (int i = 0; i < n; i++)
                            polyline.AddVertexAt(polyline.NumberOfVertices, s.PointAt(s.Length * i / n), 0, 0, 0);
                    }
                    else
                        polyline.AddVertexAt(polyline.NumberOfVertices, s.StartPoint, s is AlignmentSubEntityArc ? Math.Tan((s.DirectionAt(s.Length) - s.StartDirection) / 4) : 0, 0, 0);
                }
                polyline.AddVertexAt(polyline.NumberOfVertices, e.Subs[e.Subs.Count - 1].EndPoint, 0, 0, 0);
                entitySet.Add(polyline);
            }
        }

        private static Database ActiveDatabase => AcadApp.DocumentManager.MdiActiveDocument.Database;

        /// <summary>The name, or the name with the first " (n)" that no alignment of the drawing has.</summary>
        public static string GetNextUniqueName(string baseName)
        {
            var names = new HashSet<string>(ActiveDatabase.Objects.OfType<Alignment>().Select(a => a.Name));
            if (!names.Contains(baseName))
                return baseName;
            int n = 1;
            while (names.Contains(baseName + " (" + n + ")"))
                n++;
            return baseName + " (" + n + ")";
        }

        /// <summary>An empty alignment of the type, in model space.</summary>
        public static ObjectId Create(CivilDocument document, string alignmentName, ObjectId siteId, ObjectId layerId, ObjectId styleId, ObjectId labelSetId, AlignmentType alignmentType)
        {
            var alignment = new Alignment { Name = alignmentName, StyleId = styleId, AlignmentType = alignmentType };
            if (layerId.Object is LayerTableRecord layer)
                alignment.Layer = layer.Name;
            return ActiveDatabase.ModelSpace.AppendEntity(alignment);
        }

        /// <summary>
        /// An alignment along a polyline's segments: a line for each straight one, an arc for each bulge; with curves
        /// between tangents, an arc of the drawing's default radius tangent to both lines at each vertex between two
        /// straight segments, the lines trimmed where it touches them; in the drawing's alignment style of that name (none where no name is given).
        /// </summary>
        public static ObjectId Create(CivilDocument document, PolylineOptions options, string alignmentName, string siteName, string layerName, string styleName, string labelSetName)
        {
            DBObject source = options.PlineId.Object;
            var vertices = source is Polyline2d pl2d ? pl2d.Vertices.Select(v => (point: new Point2d(v.Position.X, v.Position.Y), bulge: v.Bulge)).ToList()
                : source is Polyline pl ? Enumerable.Range(0, pl.NumberOfVertices).Select(i => (point: pl.GetPoint2dAt(i), bulge: pl.GetBulgeAt(i))).ToList()
                : throw new ArgumentException("The polyline options name no polyline");
            double curveRadius = document.Settings.GetSettings<Autodesk.Civil.Settings.SettingsAlignment>().DefaultRadius;
            double Chord(int i) => Math.Atan2(vertices[i + 1].point.Y - vertices[i].point.Y, vertices[i + 1].point.X - vertices[i].point.X);
            // The turn (anticlockwise positive) at a vertex where a curve joins two straight segments; else none.
            double Turn(int i) => options.AddCurvesBetweenTangents && i > 0 && i < vertices.Count - 1 && vertices[i - 1].bulge == 0 && vertices[i].bulge == 0
                ? Math.IEEERemainder(Chord(i) - Chord(i - 1), 2 * Math.PI) : 0;
            var alignment = new Alignment { Name = alignmentName, Layer = layerName, StyleId = string.IsNullOrEmpty(styleName) ? ObjectId.Null : document.Styles.AlignmentStyles[styleName] };
            Point2d start = vertices[0].point;
            double direction = 0;
            for (int i = 0; i < vertices.Count - 1; i++)
            {
                Point2d p = vertices[i].point, q = vertices[i + 1].point;
                double bulge = vertices[i].bulge, chord = p.GetDistanceTo(q), angle = 4 * Math.Atan(bulge);
                double chordDirection = Math.Atan2(q.Y - p.Y, q.X - p.X);
                if (i == 0)
                    direction = chordDirection - angle / 2;
                // Each segment keeps its own direction, so the alignment turns at the polyline's kinks.
                if (bulge == 0)
                {
                    double turn = Turn(i + 1);
                    alignment.AddEntity(new AlignmentLine(new AlignmentSubEntityLine { Length = chord - curveRadius * (Math.Tan(Math.Abs(Turn(i)) / 2) + Math.Tan(Math.Abs(turn) / 2)), Heading = chordDirection }));
                    if (turn != 0)
                    {
                        var curve = new AlignmentSubEntityArc { Clockwise = turn < 0, Length = curveRadius * Math.Abs(turn) };
                        curve.Radius = curveRadius;
                        alignment.AddEntity(new AlignmentArc(curve));
                    }
                }
                else
                {
                    double radius = chord / (2 * Math.Sin(Math.Abs(angle) / 2));
                    var arc = new AlignmentSubEntityArc { Clockwise = bulge < 0, Length = radius * Math.Abs(angle), Heading = chordDirection - angle / 2 };
                    arc.Radius = radius;
                    alignment.AddEntity(new AlignmentArc(arc));
                }
            }
            alignment.SetStart(0, start, direction);
            ObjectId id = ActiveDatabase.ModelSpace.AppendEntity(alignment);
            if (options.EraseExistingEntities)
                source.Erase();
            return id;
        }
    }

    public static class AlignmentEntityCollectionStations
    {
        /// <summary>The entity that holds the station.</summary>
        public static AlignmentEntity EntityAtStation(this AlignmentEntityCollection entities, double station) =>
            entities.FirstOrDefault(e => e.Subs.Any(s => station >= s.StartStation - 1e-9 && station <= s.EndStation + 1e-9))
            ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: station " + station + " off the alignment");
    }

    public partial class SampleLineGroup
    {
        public static ObjectId Create(string groupName, ObjectId parentAlignmentId)
        {
            var alignment = (Alignment)parentAlignmentId.Object;
            return alignment.Database.Add(new SampleLineGroup { Name = groupName, ParentAlignmentId = parentAlignmentId }, alignment).ObjectId;
        }
    }

    public partial class SampleLine
    {
        public Point2dCollection Vertices { get; private set; } = new Point2dCollection();

        /// <summary>A sample line through the points; its station is where it crosses its group's alignment.</summary>
        public static ObjectId Create(string sampleLineName, ObjectId groupId, Point2dCollection points)
        {
            var group = (SampleLineGroup)groupId.Object;
            var alignment = (Alignment)group.ParentAlignmentId.Object;
            Point2d middle = new Point2d((points[0].X + points[points.Count - 1].X) / 2, (points[0].Y + points[points.Count - 1].Y) / 2);
            double station = 0, offset = 0;
            alignment.StationOffset(middle.X, middle.Y, ref station, ref offset);
            var line = new SampleLine { Name = sampleLineName, GroupId = groupId, Station = station, Vertices = points };
            return alignment.Database.ModelSpace.AppendEntity(line);
        }
    }

    public partial class Profile
    {
        public ProfileType ProfileType { get; set; } = ProfileType.FG;

        /// <summary>Makes an empty layout profile of the alignment.</summary>
        public static ObjectId CreateByLayout(string profileName, ObjectId alignmentId, ObjectId layerId, ObjectId styleId, ObjectId labelSetId)
        {
            var alignment = (Alignment)alignmentId.Object;
            var profile = new Profile { Name = profileName, AlignmentId = alignmentId, StyleId = styleId };
            if (layerId.Object is LayerTableRecord layer)
                profile.Layer = layer.Name;
            return alignment.Database.ModelSpace.AppendEntity(profile);
        }

        /// <summary>An existing-ground profile: the surface's elevation along the alignment at the offset, a point every metre between the stations.</summary>
        public static ObjectId CreateFromSurface(string profileName, CivilDocument civilDocument, string alignmentName, string surfaceName, string layerName, string styleName, string labelSetName, double offset, double sampleStart, double sampleEnd)
        {
            Database db = ActiveDatabase;
            Alignment alignment = db.Objects.OfType<Alignment>().FirstOrDefault(a => a.Name == alignmentName) ?? throw new ArgumentException("no alignment " + alignmentName);
            Surface surface = db.Objects.OfType<Surface>().FirstOrDefault(s => s.Name == surfaceName) ?? throw new ArgumentException("no surface " + surfaceName);
            double start = Math.Max(alignment.StartingStation, sampleStart), end = Math.Min(alignment.EndingStation, sampleEnd);
            var profile = new Profile { Name = profileName, AlignmentId = alignment.ObjectId, Layer = layerName, StyleId = civilDocument.Styles.ProfileStyles[styleName], ProfileType = ProfileType.EG };
            int n = Math.Max(1, (int)Math.Ceiling(end - start));
            for (int i = 0; i <= n; i++)
            {
                double station = start + (end - start) * i / n, x = 0, y = 0;
                alignment.PointLocation(station, offset, ref x, ref y);
                try
                {
                    Point3d hit = surface.GetIntersectionPoint(new Point3d(x, y, 1e6), -Vector3d.ZAxis);
                    profile.Pvis.Add(new ProfilePVI { Station = station, Elevation = hit.Z });
                }
                catch (Autodesk.AutoCAD.Runtime.Exception) { }
            }
            if (profile.Pvis.Count > 1)
                profile.Layout();
            return db.ModelSpace.AppendEntity(profile);
        }

        private static Database ActiveDatabase => AcadApp.DocumentManager.MdiActiveDocument.Database;
    }

    /// <summary>A profile's points of vertical intersection, in station order; adding one lays the profile out again.</summary>
    public class ProfilePVICollection : IEnumerable<ProfilePVI>
    {
        private readonly Profile profile;
        internal ProfilePVICollection(Profile profile) { this.profile = profile; }
        public int Count => profile.Pvis.Count;

        private ProfilePVI Add(ProfilePVI pvi)
        {
            int at = profile.Pvis.FindIndex(p => p.Station > pvi.Station);
            profile.Pvis.Insert(at < 0 ? profile.Pvis.Count : at, pvi);
            if (profile.Pvis.Count > 1)
                profile.Layout();
            return pvi;
        }

        public ProfilePVI AddPVI(double station, double elevation) => Add(new ProfilePVI { Station = station, Elevation = elevation });
        public ProfilePVI AddPVIArc(double station, double elevation, double radius) => Add(new ProfilePVI { Station = station, Elevation = elevation, CurveType = ProfileEntityType.Circular, Radius = radius });
        public ProfilePVI AddPVISymParabola(double station, double elevation, double length) => Add(new ProfilePVI { Station = station, Elevation = elevation, CurveType = ProfileEntityType.ParabolaSymmetric, Length1 = length });
        public ProfilePVI AddPVIAsymParabola(double station, double elevation, double length1, double length2) => Add(new ProfilePVI { Station = station, Elevation = elevation, CurveType = ProfileEntityType.ParabolaAsymmetric, Length1 = length1, Length2 = length2 });

        public IEnumerator<ProfilePVI> GetEnumerator() => profile.Pvis.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class ProfileLabelSetStyle : StyleBase { }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public static class PolylineConversions
    {
        /// <summary>A transaction whose objects are opened and closed one by one: here a transaction like any other.</summary>
        public static Transaction StartOpenCloseTransaction(this TransactionManager manager) => manager.StartTransaction();

        /// <summary>The polyline as a 2d polyline: the same vertices, bulges, elevation and normal.</summary>
        public static Polyline2d ConvertTo(this Polyline polyline, bool transferId)
        {
            var converted = new Polyline2d { Closed = polyline.Closed, Elevation = polyline.Elevation, Normal = polyline.Normal, Layer = polyline.Layer };
            for (int i = 0; i < polyline.NumberOfVertices; i++)
                converted.Vertices.Add(new Vertex2d { Position = new Point3d(polyline.GetPoint2dAt(i).X, polyline.GetPoint2dAt(i).Y, polyline.Elevation), Bulge = polyline.GetBulgeAt(i) });
            return converted;
        }
    }
}
