// Stand-in for what the road checks read of Autodesk.Civil.DatabaseServices alignments and
// profiles beyond their geometry: points at a station and offset and the station and offset of a
// point, the closest point, the alignment as a polyline, offset alignments (lines and arcs
// offset exactly, spirals by their end radii), the profiles and views of an alignment, its
// superelevation curves with their critical stations as the drawing gives them; profiles made by
// layout from fixed tangents, their grades, radii of symmetric parabolas (length over grade
// change), lowest and highest elevations. All computed for real.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;

namespace Autodesk.Civil
{
    /// <summary>Whether a vertical curve is a crest or a sag (the plug-ins name it in Autodesk.Civil).</summary>
    public enum VerticalCurveType { Crest = 770, Sag = 771 }
}

namespace Autodesk.Civil.DatabaseServices
{
    public enum SuperelevationCriticalStationType
    {
        NormalCrownStart, LevelCrownStart, ReverseCrownStart, FullSuperElevationReached, FullSuperElevationEnded,
        SECriticalStart, SECriticalEnd, DaylightFullSuperElevationEnded, NormalCrownEnd,
        EndNormalCrown, LevelCrown, ReverseCrown, BeginNormalCrown,
        None, NormalCrownFull, BeginLevelCrown, EndLevelCrown, BeginSuper, EndSuper, FullSuper, BeginReverseCurve, EndReverseCurve
    }

    public enum SuperelevationTransitionRegionType { Normal = 0, Backward = 1, TransitionIn = 2, TransitionOut = 3 }

    public partial class SuperelevationCriticalStation
    {
        public double Station { get; set; }
        public SuperelevationCriticalStationType StationType { get; set; }
        public SuperelevationTransitionRegionType TransitionRegionType { get; set; }
    }

    /// <summary>A curve's superelevation: its critical stations in the order the drawing gives them.</summary>
    public partial class SuperelevationCurve
    {
        public string Name { get; set; }
        public List<SuperelevationCriticalStation> CriticalStations { get; } = new List<SuperelevationCriticalStation>();
    }

    public partial class Alignment
    {
        public List<SuperelevationCurve> SuperelevationCurves { get; } = new List<SuperelevationCurve>();
        public ObjectIdCollection GetProfileIds() => new ObjectIdCollection(Database.Objects.OfType<Profile>().Where(p => p.AlignmentId == ObjectId).Select(p => p.ObjectId).ToArray());
        public ObjectIdCollection GetProfileViewIds() => new ObjectIdCollection(Database.Objects.OfType<ProfileView>().Where(v => v.AlignmentId == ObjectId).Select(v => v.ObjectId).ToArray());

        private AlignmentSubEntity SubAt(double station) =>
            EntityList.SelectMany(e => e.Subs).FirstOrDefault(s => station <= s.EndStation + 1e-9 && station >= s.StartStation - 1e-9)
            ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: station " + station + " off the alignment");

        /// <summary>The point at a station and offset (positive to the right of the direction of travel).</summary>
        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            AlignmentSubEntity sub = SubAt(station);
            double s = station - sub.StartStation, dir = sub.DirectionAt(s);
            Point2d p = sub.PointAt(s);
            easting = p.X + offset * Math.Sin(dir);
            northing = p.Y - offset * Math.Cos(dir);
        }

        /// <summary>The station and offset of a point: where its perpendicular meets the alignment.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            double best = double.MaxValue, at = StartingStation;
            for (int i = 0; i <= 2000; i++)
            {
                double st = StartingStation + Length * i / 2000, x = 0, y = 0;
                PointLocation(st, 0, ref x, ref y);
                double d = (x - easting) * (x - easting) + (y - northing) * (y - northing);
                if (d < best) { best = d; at = st; }
            }
            double lo = Math.Max(StartingStation, at - Length / 2000), hi = Math.Min(EndingStation, at + Length / 2000);
            for (int k = 0; k < 60; k++)
            {
                double a = lo + (hi - lo) / 3, b = hi - (hi - lo) / 3, xa = 0, ya = 0, xb = 0, yb = 0;
                PointLocation(a, 0, ref xa, ref ya);
                PointLocation(b, 0, ref xb, ref yb);
                if ((xa - easting) * (xa - easting) + (ya - northing) * (ya - northing) < (xb - easting) * (xb - easting) + (yb - northing) * (yb - northing)) hi = b; else lo = a;
            }
            station = (lo + hi) / 2;
            AlignmentSubEntity sub = SubAt(station);
            double dir = sub.DirectionAt(station - sub.StartStation);
            Point2d p = sub.PointAt(station - sub.StartStation);
            offset = (easting - p.X) * Math.Sin(dir) - (northing - p.Y) * Math.Cos(dir);
        }

        public Point3d GetClosestPointTo(Point3d givenPoint, bool extend)
        {
            double station = 0, offset = 0, x = 0, y = 0;
            StationOffset(givenPoint.X, givenPoint.Y, ref station, ref offset);
            PointLocation(station, 0, ref x, ref y);
            return new Point3d(x, y, 0);
        }

        /// <summary>A polyline along the alignment (a vertex every metre of curve), added to the drawing.</summary>
        public ObjectId GetPolyline()
        {
            var polyline = new Polyline();
            var stations = new List<double>();
            foreach (AlignmentSubEntity sub in EntityList.SelectMany(e => e.Subs))
            {
                int n = sub is AlignmentSubEntityLine ? 1 : Math.Max(1, (int)Math.Ceiling(sub.Length));
                stations.AddRange(Enumerable.Range(0, n).Select(i => sub.StartStation + sub.Length * i / n));
            }
            stations.Add(EndingStation);
            foreach (double st in stations)
            {
                double x = 0, y = 0;
                PointLocation(st, 0, ref x, ref y);
                polyline.AddVertexAt(polyline.NumberOfVertices, new Point2d(x, y), 0, 0, 0);
            }
            return Database.ModelSpace.AppendEntity(polyline);
        }

        /// <summary>An alignment at an offset from its parent (positive to the right).</summary>
        public static ObjectId CreateOffsetAlignment(string alignmentName, ObjectId parentAlignmentId, double offset, ObjectId styleId)
        {
            var parent = (Alignment)parentAlignmentId.Object;
            var copy = new Alignment { Name = alignmentName, StyleId = styleId, CriteriaFileName = parent.CriteriaFileName };
            double R(double r, bool clockwise) => double.IsInfinity(r) ? r : r + (clockwise ? offset : -offset);
            foreach (AlignmentEntity e in parent.EntityList)
            {
                var subs = e.Subs.Select(s =>
                {
                    switch (s)
                    {
                        case AlignmentSubEntityArc a:
                            var arc = new AlignmentSubEntityArc { Clockwise = a.Clockwise, Radius = R(a.Radius, a.Clockwise) };
                            arc.Length = a.Length * arc.Radius / a.Radius;
                            return (AlignmentSubEntity)arc;
                        case AlignmentSubEntitySpiral p:
                            return new AlignmentSubEntitySpiral { Clockwise = p.Clockwise, Length = p.Length, RadiusIn = R(p.RadiusIn, p.Clockwise), RadiusOut = R(p.RadiusOut, p.Clockwise) };
                        default:
                            return new AlignmentSubEntityLine { Length = s.Length };
                    }
                }).ToList();
                copy.AddEntity(e is AlignmentLine ? new AlignmentLine((AlignmentSubEntityLine)subs[0]) : e is AlignmentArc ? new AlignmentArc((AlignmentSubEntityArc)subs[0])
                    : e is AlignmentSpiral ? (AlignmentEntity)new AlignmentSpiral((AlignmentSubEntitySpiral)subs[0]) : e is AlignmentSCS ? new AlignmentSCS(subs)
                    : e is AlignmentSTS ? new AlignmentSTS(subs) : e is AlignmentSCSCS ? new AlignmentSCSCS(subs) : (AlignmentEntity)new AlignmentSCSSCS(subs));
            }
            double x = 0, y = 0;
            parent.PointLocation(parent.StartingStation, offset, ref x, ref y);
            copy.SetStart(parent.StartingStation, new Point2d(x, y), parent.StartDirectionOfChain);
            return parent.Database.ModelSpace.AppendEntity(copy);
        }
    }

    public partial class Profile
    {
        public bool DesignSpeedBased { get; set; }
        public string DesignCheckSetName { get; set; }
        public bool UseDesignCheckSet { get; set; }
        public double Length => EndingStation - StartingStation;
        public ProfilePVICollection PVIs => new ProfilePVICollection(this);

        private IEnumerable<double> Elevations => EntityList.SelectMany(e => Enumerable.Range(0, 21).Select(i => e.ElevationAt(e.StartStation + e.Length * i / 20)));
        public double ElevationMin => Elevations.DefaultIfEmpty().Min();
        public double ElevationMax => Elevations.DefaultIfEmpty().Max();

        /// <summary>The grade at a station: the slope of the entity there.</summary>
        public double GradeAt(double station)
        {
            ProfileEntity e = EntityList.FirstOrDefault(x => station <= x.EndStation + 1e-9) ?? throw new ArgumentOutOfRangeException(nameof(station));
            double h = Math.Min(0.01, Math.Max(1e-6, e.Length / 2));
            double a = Math.Max(e.StartStation, station - h), b = Math.Min(e.EndStation, station + h);
            return (e.ElevationAt(b) - e.ElevationAt(a)) / (b - a);
        }

        /// <summary>Makes an empty layout profile of the named alignment, on the named layer, in the drawing's profile style of that name.</summary>
        public static ObjectId CreateByLayout(string profileName, CivilDocument civilDocument, string alignmentName, string layerName, string styleName, string labelSetName)
        {
            Database db = AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
            Alignment alignment = db.Objects.OfType<Alignment>().FirstOrDefault(a => a.Name == alignmentName) ?? throw new ArgumentException("no alignment " + alignmentName);
            return db.ModelSpace.AppendEntity(new Profile { Name = profileName, AlignmentId = alignment.ObjectId, Layer = layerName, StyleId = civilDocument.Styles.ProfileStyles[styleName] });
        }
    }

    public partial class ProfileCircular
    {
        public double GradeChange => GradeOut - GradeIn;
    }

    public partial class ProfileParabolaSymmetric
    {
        public double GradeChange => GradeOut - GradeIn;

        /// <summary>The radius at the vertex: length over grade change; setting it changes the length.</summary>
        public double Radius
        {
            get => Length / Math.Abs(GradeChange);
            set { Pvi.Length1 = value * Math.Abs(GradeChange); Profile.Layout(); }
        }
    }

    public static class ProfileLayout
    {
        public static void Clear(this ProfileEntityCollection entities) { Of(entities).Pvis.Clear(); Of(entities).EntityList.Clear(); }

        /// <summary>
        /// A tangent between two points (station, elevation), given in either order: an entity of
        /// its own, kept in station order, so tangents added out of order or with a step between
        /// them stay as they are. Its ends are the profile's points of intersection.
        /// </summary>
        public static ProfileTangent AddFixedTangent(this ProfileEntityCollection entities, Point2d startPoint, Point2d endPoint)
        {
            Profile profile = Of(entities);
            Point2d a = startPoint.X <= endPoint.X ? startPoint : endPoint, b = startPoint.X <= endPoint.X ? endPoint : startPoint;
            var tangent = new ProfileTangent(a.X, a.Y, b.X, b.X - a.X > 1e-9 ? (b.Y - a.Y) / (b.X - a.X) : 0) { Profile = profile };
            profile.EntityList.Add(tangent);
            profile.EntityList.Sort((x, y) => x.StartStation.CompareTo(y.StartStation));
            for (int i = 0; i < profile.EntityList.Count; i++)
                profile.EntityList[i].EntityId = (uint)i + 1;
            foreach (Point2d p in new[] { a, b })
            {
                if (!profile.Pvis.Any(v => Math.Abs(v.Station - p.X) <= 1e-9 && Math.Abs(v.Elevation - p.Y) <= 1e-9))
                    profile.Pvis.Add(new ProfilePVI { Station = p.X, Elevation = p.Y, Owner = profile });
            }
            profile.Pvis.Sort((x, y) => x.Station.CompareTo(y.Station));
            return tangent;
        }

        private static Profile Of(ProfileEntityCollection entities) =>
            (Profile)typeof(ProfileEntityCollection).GetField("profile", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(entities);
    }
}
