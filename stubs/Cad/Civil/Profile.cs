// Stand-in for the profile part of Autodesk.Civil.DatabaseServices: a profile is given by its
// points of vertical intersection (station, elevation, and at inner ones an optional vertical
// curve: circular with a radius, symmetric parabola with a length, asymmetric parabola with two
// lengths). Tangents and curves, their stations, elevations, grades and K values are computed
// from them, and again when a circular curve's radius is set.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public enum ProfileEntityType { Tangent, Circular, ParabolaSymmetric, ParabolaAsymmetric }

    public partial class Profile : Entity
    {
        internal readonly List<ProfilePVI> Pvis = new List<ProfilePVI>();
        internal readonly List<ProfileEntity> EntityList = new List<ProfileEntity>();

        public Profile() { Entities = new ProfileEntityCollection(this); }

        public override string Name { get; set; }
        public ObjectId AlignmentId { get; set; }
        public ProfileEntityCollection Entities { get; }
        public double StartingStation => Pvis.FirstOrDefault()?.Station ?? 0;
        public double EndingStation => Pvis.LastOrDefault()?.Station ?? 0;

        public double ElevationAt(double station)
        {
            // Only the upper end of the range is checked here, so a station before the profile's
            // start is extrapolated from the first entity; Civil 3D throws for any station outside
            // the profile.
            ProfileEntity entity = EntityList.FirstOrDefault(e => station <= e.EndStation + 1e-9) ?? throw new ArgumentOutOfRangeException(nameof(station));
            return entity.ElevationAt(station);
        }

        /// <summary>Builds the tangents and curves from the points of vertical intersection.</summary>
        internal void Layout()
        {
            EntityList.Clear();
            Pvis.ForEach(p => p.Owner = this);
            double station = Pvis[0].Station, elevation = Pvis[0].Elevation;
            for (int i = 1; i < Pvis.Count; i++)
            {
                ProfilePVI pvi = Pvis[i];
                double gradeIn = Grade(i - 1), gradeOut = i + 1 < Pvis.Count ? Grade(i) : gradeIn;
                ProfileEntity curve = null;
                if (i + 1 < Pvis.Count && pvi.CurveType != null)
                {
                    curve = pvi.CurveType == ProfileEntityType.Circular ? new ProfileCircular(pvi, gradeIn, gradeOut)
                        : pvi.CurveType == ProfileEntityType.ParabolaSymmetric ? new ProfileParabolaSymmetric(pvi, gradeIn, gradeOut)
                        : (ProfileEntity)new ProfileParabolaAsymmetric(pvi, gradeIn, gradeOut);
                }
                double tangentEnd = curve?.StartStation ?? pvi.Station;
                if (tangentEnd - station > 1e-9)
                    Add(new ProfileTangent(station, elevation, tangentEnd, gradeIn));
                if (curve != null)
                {
                    Add(curve);
                    station = curve.EndStation;
                    elevation = curve.EndElevation;
                }
                else
                {
                    station = pvi.Station;
                    elevation = pvi.Elevation;
                }
            }
        }

        private double Grade(int i) => (Pvis[i + 1].Elevation - Pvis[i].Elevation) / (Pvis[i + 1].Station - Pvis[i].Station);

        private void Add(ProfileEntity entity)
        {
            entity.Profile = this;
            entity.EntityId = (uint)EntityList.Count + 1;
            EntityList.Add(entity);
        }
    }

    /// <summary>A point of vertical intersection and the vertical curve about it.</summary>
    public partial class ProfilePVI
    {
        private double elevation;
        /// <summary>
        /// Setting Station does not lay the profile out again, unlike setting Elevation, so its
        /// tangents and curves keep their old stations; Civil 3D updates the profile when a PVI
        /// moves.
        /// </summary>
        public double Station { get; set; }

        /// <summary>Set on a profile already laid out, the profile is laid out again.</summary>
        public double Elevation { get => elevation; set { elevation = value; Owner?.Layout(); } }
        /// <summary>
        /// Changing CurveType, Radius, Length1 or Length2 here does not lay the profile out again;
        /// only ProfileCircular.Radius and Elevation do. In Civil 3D, changing a vertical curve
        /// updates the profile.
        /// </summary>
        public ProfileEntityType? CurveType;
        public double Radius;
        public double Length1;
        public double Length2;
    }

    public class ProfileEntityCollection : IEnumerable<ProfileEntity>
    {
        private readonly Profile profile;
        internal ProfileEntityCollection(Profile profile) { this.profile = profile; }
        public int Count => profile.EntityList.Count;
        public ProfileEntity this[int index] => profile.EntityList[index];
        public uint FirstEntity => profile.EntityList.First().EntityId;
        public uint LastEntity => profile.EntityList.Last().EntityId;
        public ProfileEntity EntityAtId(uint entityId) => profile.EntityList.First(e => e.EntityId == entityId);
        public IEnumerator<ProfileEntity> GetEnumerator() => profile.EntityList.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class ProfileEntity
    {
        internal Profile Profile { get; set; }
        public abstract ProfileEntityType EntityType { get; }
        public uint EntityId { get; internal set; }
        public uint EntityBefore => EntityId > 1 ? EntityId - 1 : 0;
        public uint EntityAfter => EntityId < Profile.EntityList.Count ? EntityId + 1 : 0;
        public double StartStation { get; protected set; }
        public double EndStation { get; protected set; }
        public double Length => EndStation - StartStation;
        public double StartElevation => ElevationAt(StartStation);
        public double EndElevation => ElevationAt(EndStation);
        public double GradeIn { get; protected set; }
        public double GradeOut { get; protected set; }
        internal abstract double ElevationAt(double station);
    }

    public class ProfileTangent : ProfileEntity
    {
        private readonly double startElevation;

        internal ProfileTangent(double start, double startElevation, double end, double grade)
        {
            StartStation = start;
            EndStation = end;
            this.startElevation = startElevation;
            GradeIn = GradeOut = grade;
        }

        public override ProfileEntityType EntityType => ProfileEntityType.Tangent;
        public double Grade => GradeIn;
        internal override double ElevationAt(double station) => startElevation + Grade * (station - StartStation);
    }

    /// <summary>What vertical curves share: the point they turn about and whether they are a crest or a sag.</summary>
    public abstract class ProfileCurve : ProfileEntity
    {
        internal readonly ProfilePVI Pvi;

        internal ProfileCurve(ProfilePVI pvi, double gradeIn, double gradeOut)
        {
            Pvi = pvi;
            GradeIn = gradeIn;
            GradeOut = gradeOut;
        }

        public VerticalCurveType CurveType => GradeOut < GradeIn ? VerticalCurveType.Crest : VerticalCurveType.Sag;
        public double PVIStation => Pvi.Station;
        public double PVIElevation => Pvi.Elevation;

        /// <summary>Horizontal length per percent of grade change.</summary>
        public double K => Length / (Math.Abs(GradeOut - GradeIn) * 100);
    }

    /// <summary>A circular arc tangent to both grades.</summary>
    public partial class ProfileCircular : ProfileCurve
    {
        internal ProfileCircular(ProfilePVI pvi, double gradeIn, double gradeOut) : base(pvi, gradeIn, gradeOut)
        {
            double a1 = Math.Atan(gradeIn), a2 = Math.Atan(gradeOut);
            double tangent = pvi.Radius * Math.Tan(Math.Abs(a2 - a1) / 2);
            StartStation = pvi.Station - tangent * Math.Cos(a1);
            EndStation = pvi.Station + tangent * Math.Cos(a2);
        }

        public override ProfileEntityType EntityType => ProfileEntityType.Circular;

        public double Radius
        {
            get => Pvi.Radius;
            set { Pvi.Radius = value; Profile.Layout(); }
        }

        internal override double ElevationAt(double station)
        {
            double a1 = Math.Atan(GradeIn), side = CurveType == VerticalCurveType.Sag ? 1 : -1;
            double startElevation = Pvi.Elevation - GradeIn * (Pvi.Station - StartStation);
            double cx = StartStation - side * Radius * Math.Sin(a1), cy = startElevation + side * Radius * Math.Cos(a1);
            return cy - side * Math.Sqrt(Radius * Radius - (station - cx) * (station - cx));
        }
    }

    public partial class ProfileParabolaSymmetric : ProfileCurve
    {
        internal ProfileParabolaSymmetric(ProfilePVI pvi, double gradeIn, double gradeOut) : base(pvi, gradeIn, gradeOut)
        {
            StartStation = pvi.Station - pvi.Length1 / 2;
            EndStation = pvi.Station + pvi.Length1 / 2;
        }

        public override ProfileEntityType EntityType => ProfileEntityType.ParabolaSymmetric;

        internal override double ElevationAt(double station)
        {
            double d = station - StartStation;
            return Pvi.Elevation - GradeIn * Length / 2 + GradeIn * d + (GradeOut - GradeIn) * d * d / (2 * Length);
        }
    }

    /// <summary>Two parabolas of lengths Length1 before and Length2 after the point, with a common grade where they meet.</summary>
    public class ProfileParabolaAsymmetric : ProfileCurve
    {
        internal ProfileParabolaAsymmetric(ProfilePVI pvi, double gradeIn, double gradeOut) : base(pvi, gradeIn, gradeOut)
        {
            StartStation = pvi.Station - pvi.Length1;
            EndStation = pvi.Station + pvi.Length2;
        }

        public override ProfileEntityType EntityType => ProfileEntityType.ParabolaAsymmetric;
        public double AsymmetricLength1 => Pvi.Length1;
        public double AsymmetricLength2 => Pvi.Length2;

        internal override double ElevationAt(double station)
        {
            double l1 = Pvi.Length1, l2 = Pvi.Length2;
            double offset = (GradeOut - GradeIn) * l1 * l2 / (2 * (l1 + l2));
            if (station <= Pvi.Station)
            {
                double d = station - StartStation;
                return Pvi.Elevation - GradeIn * l1 + GradeIn * d + offset * d * d / (l1 * l1);
            }
            double e = station - Pvi.Station, middle = GradeIn + 2 * offset / l1;
            return Pvi.Elevation + offset + middle * e + (GradeOut - middle) * e * e / (2 * l2);
        }
    }
}
