// Stand-in for the alignment part of Autodesk.Civil.DatabaseServices: an alignment is a chain of
// entities laid end to end from its start point, direction and station (an entity placed on its
// own, as a fixed one is, starts at its own point and direction); each entity is one or
// more sub-entities (line, circular arc, clothoid). Stations, points, directions, lengths, radii
// and spiral parameters are computed from that chain, and again whenever a radius or a length is
// set. Design speeds and cant (curves and their critical stations) are kept as the drawing gives them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public enum AlignmentEntityType
    {
        Line = 257, Arc = 258, Spiral = 259, SpiralCurveSpiral = 260, SpiralLineSpiral = 261, SpiralLine = 262,
        LineSpiral = 263, SpiralCurve = 264, CurveSpiral = 265, SpiralCurveSpiralCurveSpiral = 268,
        SpiralCurveSpiralSpiralCurveSpiral = 269, SpiralSpiral = 266, SpiralSpiralCurve = 267, CurveSpiralSpiral = 270,
        SpiralSpiralCurveSpiralSpiral = 271, CurveLineCurve = 272, CurveReverseCurve = 273, CurveCurveReverseCurve = 274,
        MultipleSegments = 275
    }

    public enum AlignmentSubEntityType { Line, Arc, Spiral }

    /// <summary>Which way a spiral turns.</summary>
    public enum SpiralDirectionType { DirectionLeft, DirectionRight }

    public enum AlignmentStationType { CurveStart = 770, CurveEnd = 771 }

    /// <summary>Where a critical station of a cant curve lies: where the cant starts to rise, where the full cant starts and ends, where it is back to none.</summary>
    public enum CANTCriticalStationType { RunoutStart = 768, RunoutEnd = 769, CurveStart = 770, CurveEnd = 771 }

    public partial class Alignment : Entity
    {
        internal readonly List<AlignmentEntity> EntityList = new List<AlignmentEntity>();
        internal readonly List<CANTCurve> CantCurveList = new List<CANTCurve>();
        private double startStation;
        private Point2d startPoint;
        private double startDirection;

        public Alignment()
        {
            Entities = new AlignmentEntityCollection(this);
            DesignSpeeds = new DesignSpeedCollection();
        }

        public override string Name { get; set; }
        public string Description { get; set; }

        /// <summary>The design criteria file (XML) assigned to the alignment.</summary>
        public string CriteriaFileName { get; set; }
        public AlignmentEntityCollection Entities { get; }
        public DesignSpeedCollection DesignSpeeds { get; }
        public IReadOnlyList<CANTCurve> CANTCurves => CantCurveList;
        public CANTCriticalStationCollection CANTCriticalStaitons => new CANTCriticalStationCollection(CantCurveList.SelectMany(c => c.CANTCriticalStations).OrderBy(s => s.Station));

        public double StartingStation => startStation;
        public double Length => EntityList.Sum(e => e.Subs.Sum(s => s.Length));
        public double EndingStation => startStation + Length;
        public ObjectIdCollection GetSampleLineGroupIds() => new ObjectIdCollection(Database.Objects.OfType<SampleLineGroup>().Where(g => g.ParentAlignmentId == ObjectId).Select(g => g.ObjectId).ToArray());

        /// <summary>Sets where the alignment starts: station, point and direction (radians from the X axis, anticlockwise).</summary>
        internal void SetStart(double station, Point2d point, double direction)
        {
            startStation = station;
            startPoint = point;
            startDirection = direction;
            Layout();
        }

        internal Point2d StartPointOfChain => startPoint;
        internal double StartDirectionOfChain => startDirection;

        internal void AddEntity(AlignmentEntity entity)
        {
            entity.Owner = this;
            entity.EntityId = EntityList.Count == 0 ? 1 : EntityList.Max(e => e.EntityId) + 1;
            EntityList.Add(entity);
            Layout();
        }

        /// <summary>Lays every sub-entity after the one before it: station, point and direction.</summary>
        internal void Layout()
        {
            double station = startStation, direction = startDirection;
            Point2d point = startPoint;
            foreach (AlignmentSubEntity sub in EntityList.SelectMany(e => e.Subs))
            {
                sub.StartStation = station;
                sub.StartPoint = sub.Origin ?? point;
                sub.StartDirection = sub.Heading ?? direction;
                point = sub.PointAt(sub.Length);
                direction = sub.DirectionAt(sub.Length);
                station += sub.Length;
            }
        }

        /// <summary>Cross slopes (station, slope as a fraction) as the drawing gives them.</summary>
        internal readonly SortedList<double, double> CrossSlopes = new SortedList<double, double>();

        /// <summary>The cross slope at a station, linear between the drawing's stations and held beyond them; one slope for both sides.</summary>
        public double GetCrossSlopeAtStation(double station, SuperelevationCrossSegmentType segmentType, bool isLeft)
        {
            if (CrossSlopes.Count == 0)
                throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.NotApplicable, "The alignment has no superelevation data.");
            int after = CrossSlopes.Keys.TakeWhile(k => k < station).Count();
            if (after == 0 || after == CrossSlopes.Count)
                return CrossSlopes.Values[after == 0 ? 0 : after - 1];
            double s0 = CrossSlopes.Keys[after - 1], s1 = CrossSlopes.Keys[after];
            return CrossSlopes.Values[after - 1] + (CrossSlopes.Values[after] - CrossSlopes.Values[after - 1]) * (station - s0) / (s1 - s0);
        }
    }

    public partial class AlignmentEntityCollection : IEnumerable<AlignmentEntity>
    {
        private readonly Alignment alignment;
        internal AlignmentEntityCollection(Alignment alignment) { this.alignment = alignment; }
        public int Count => alignment.EntityList.Count;
        public AlignmentEntity this[int index] => alignment.EntityList[index];
        public AlignmentEntity GetEntityByOrder(int index) => alignment.EntityList[index];
        public AlignmentEntity EntityAtId(int entityId) => alignment.EntityList.First(e => e.EntityId == entityId);
        public int FirstEntity => alignment.EntityList.First().EntityId;
        public int LastEntity => alignment.EntityList.Last().EntityId;
        public IEnumerator<AlignmentEntity> GetEnumerator() => alignment.EntityList.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>One entity of the alignment: its sub-entities in order.</summary>
    public abstract class AlignmentEntity
    {
        internal readonly List<AlignmentSubEntity> Subs = new List<AlignmentSubEntity>();

        protected AlignmentEntity(IEnumerable<AlignmentSubEntity> subs)
        {
            Subs.AddRange(subs);
            Subs.ForEach(s => s.Entity = this);
        }

        internal Alignment Owner { get; set; }
        public int EntityId { get; internal set; }
        public abstract AlignmentEntityType EntityType { get; }
        public int SubEntityCount => Subs.Count;
        public AlignmentSubEntity this[int index] => Subs[index];

        /// <summary>The ids of the entities before and after this one along the chain; 0 at either end.</summary>
        public int EntityBefore => Owner.EntityList.IndexOf(this) > 0 ? Owner.EntityList[Owner.EntityList.IndexOf(this) - 1].EntityId : 0;
        public int EntityAfter => Owner.EntityList.IndexOf(this) < Owner.EntityList.Count - 1 ? Owner.EntityList[Owner.EntityList.IndexOf(this) + 1].EntityId : 0;
    }

    /// <summary>What every entity has: where it starts and ends along the alignment.</summary>
    public abstract class AlignmentCurve : AlignmentEntity
    {
        protected AlignmentCurve(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public double StartStation => Subs[0].StartStation;
        public double EndStation => Subs[Subs.Count - 1].EndStation;
        public double Length => Subs.Sum(s => s.Length);
        public Point2d StartPoint => Subs[0].StartPoint;
        public Point2d EndPoint => Subs[Subs.Count - 1].EndPoint;

        /// <summary>The highest design speed in force along the entity; 0 when none is.</summary>
        public double HighestDesignSpeed => Owner == null ? 0 : Owner.DesignSpeeds
            .Where(s => s.Station < EndStation && (s.Station > StartStation || s == Owner.DesignSpeeds.GetDesignSpeed(StartStation)))
            .Select(s => s.Value).DefaultIfEmpty(0).Max();
        protected T Nth<T>(int n) where T : AlignmentSubEntity => Subs.OfType<T>().ElementAtOrDefault(n);
    }

    public class AlignmentLine : AlignmentCurve
    {
        public AlignmentLine(AlignmentSubEntityLine line) : base(new[] { line }) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.Line;
        public double Direction => Subs[0].StartDirection;
    }

    public class AlignmentArc : AlignmentCurve
    {
        public AlignmentArc(AlignmentSubEntityArc arc) : base(new[] { arc }) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.Arc;
        private AlignmentSubEntityArc Arc => (AlignmentSubEntityArc)Subs[0];
        public double Radius { get => Arc.Radius; set => Arc.Radius = value; }
        public bool Clockwise => Arc.Clockwise;
        public Point2d CenterPoint => Arc.CenterPoint;
    }

    public class AlignmentSpiral : AlignmentCurve
    {
        public AlignmentSpiral(AlignmentSubEntitySpiral spiral) : base(new[] { spiral }) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.Spiral;
        private AlignmentSubEntitySpiral Spiral => (AlignmentSubEntitySpiral)Subs[0];
        public new double Length { get => Spiral.Length; set => Spiral.Length = value; }
        public double A => Spiral.A;
        public double RadiusIn => Spiral.RadiusIn;
        public double RadiusOut => Spiral.RadiusOut;
        public SpiralType SpiralDefinition => Spiral.SpiralDefinition;
        public SpiralDirectionType Direction => Spiral.Direction;
    }

    /// <summary>Spiral, arc, spiral; either spiral may be missing (SpiralCurve, CurveSpiral).</summary>
    public class AlignmentSCS : AlignmentCurve
    {
        public AlignmentSCS(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public AlignmentSubEntitySpiral SpiralIn => Subs[0] as AlignmentSubEntitySpiral;
        public AlignmentSubEntityArc Arc => Nth<AlignmentSubEntityArc>(0);
        public AlignmentSubEntitySpiral SpiralOut => Subs[Subs.Count - 1] as AlignmentSubEntitySpiral;
        public override AlignmentEntityType EntityType => SpiralIn == null ? AlignmentEntityType.CurveSpiral
            : SpiralOut == null ? AlignmentEntityType.SpiralCurve : AlignmentEntityType.SpiralCurveSpiral;
    }

    /// <summary>Spiral, line, spiral; either spiral may be missing (SpiralLine, LineSpiral).</summary>
    public class AlignmentSTS : AlignmentCurve
    {
        public AlignmentSTS(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public AlignmentSubEntitySpiral SpiralIn => Subs[0] as AlignmentSubEntitySpiral;
        public AlignmentSubEntityLine Tangent => Nth<AlignmentSubEntityLine>(0);
        public AlignmentSubEntitySpiral SpiralOut => Subs[Subs.Count - 1] as AlignmentSubEntitySpiral;
        public override AlignmentEntityType EntityType => SpiralIn == null ? AlignmentEntityType.LineSpiral
            : SpiralOut == null ? AlignmentEntityType.SpiralLine : AlignmentEntityType.SpiralLineSpiral;
    }

    /// <summary>Spiral, arc, spiral, arc, spiral.</summary>
    public class AlignmentSCSCS : AlignmentCurve
    {
        public AlignmentSCSCS(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.SpiralCurveSpiralCurveSpiral;
        public AlignmentSubEntitySpiral Spiral1 => Nth<AlignmentSubEntitySpiral>(0);
        public AlignmentSubEntityArc Arc1 => Nth<AlignmentSubEntityArc>(0);
        public AlignmentSubEntitySpiral Spiral2 => Nth<AlignmentSubEntitySpiral>(1);
        public AlignmentSubEntityArc Arc2 => Nth<AlignmentSubEntityArc>(1);
        public AlignmentSubEntitySpiral Spiral3 => Nth<AlignmentSubEntitySpiral>(2);
    }

    /// <summary>Spiral, arc, spiral, spiral, arc, spiral (a reverse curve).</summary>
    public class AlignmentSCSSCS : AlignmentCurve
    {
        public AlignmentSCSSCS(IEnumerable<AlignmentSubEntity> subs) : base(subs) { }
        public override AlignmentEntityType EntityType => AlignmentEntityType.SpiralCurveSpiralSpiralCurveSpiral;
        public AlignmentSubEntitySpiral Spiral1 => Nth<AlignmentSubEntitySpiral>(0);
        public AlignmentSubEntityArc Arc1 => Nth<AlignmentSubEntityArc>(0);
        public AlignmentSubEntitySpiral Spiral2 => Nth<AlignmentSubEntitySpiral>(1);
        public AlignmentSubEntitySpiral Spiral3 => Nth<AlignmentSubEntitySpiral>(2);
        public AlignmentSubEntityArc Arc2 => Nth<AlignmentSubEntityArc>(1);
        public AlignmentSubEntitySpiral Spiral4 => Nth<AlignmentSubEntitySpiral>(3);
    }

    /// <summary>A piece of the chain whose curvature varies linearly along it (constant for lines and arcs).</summary>
    public abstract class AlignmentSubEntity
    {
        internal AlignmentEntity Entity { get; set; }
        public abstract AlignmentSubEntityType SubEntityType { get; }
        public double StartStation { get; internal set; }
        public double EndStation => StartStation + Length;
        public virtual double Length { get; set; }
        public Point2d StartPoint { get; internal set; }
        public Point2d EndPoint => PointAt(Length);
        internal double StartDirection { get; set; }

        /// <summary>A direction of its own where the sub-entity does not go on from the one before (a polyline's kink); else null.</summary>
        internal double? Heading { get; set; }

        /// <summary>A start point of its own where the sub-entity does not start where the one before ends (a fixed entity); else null.</summary>
        internal Point2d? Origin { get; set; }

        /// <summary>Signed curvature (positive turning left) at the start and at the end.</summary>
        internal abstract double CurvatureIn { get; }
        internal abstract double CurvatureOut { get; }

        internal double DirectionAt(double s) => StartDirection + CurvatureIn * s + (Length > 0 ? (CurvatureOut - CurvatureIn) * s * s / (2 * Length) : 0);

        /// <summary>The point at distance s from the start: the integral of the direction (Simpson's rule).</summary>
        internal Point2d PointAt(double s)
        {
            const int n = 64;
            double h = s / n, x = 0, y = 0;
            for (int i = 0; i <= n; i++)
            {
                double w = i == 0 || i == n ? 1 : i % 2 == 1 ? 4 : 2;
                double a = DirectionAt(i * h);
                x += w * Math.Cos(a);
                y += w * Math.Sin(a);
            }
            return new Point2d(StartPoint.X + x * h / 3, StartPoint.Y + y * h / 3);
        }

        internal void Changed() => Entity?.Owner?.Layout();
    }

    public class AlignmentSubEntityLine : AlignmentSubEntity
    {
        public override AlignmentSubEntityType SubEntityType => AlignmentSubEntityType.Line;
        internal override double CurvatureIn => 0;
        internal override double CurvatureOut => 0;
        public double Direction => StartDirection;
    }

    public class AlignmentSubEntityArc : AlignmentSubEntity
    {
        private double radius;

        public override AlignmentSubEntityType SubEntityType => AlignmentSubEntityType.Arc;
        public bool Clockwise { get; set; }
        internal override double CurvatureIn => (Clockwise ? -1 : 1) / radius;
        internal override double CurvatureOut => CurvatureIn;
        public Point2d CenterPoint => new Point2d(StartPoint.X - radius * Math.Sin(StartDirection) * (Clockwise ? -1 : 1), StartPoint.Y + radius * Math.Cos(StartDirection) * (Clockwise ? -1 : 1));

        /// <summary>Setting the radius keeps the arc's angle, and the spirals beside it in its entity end on the new radius.</summary>
        public double Radius
        {
            get => radius;
            set
            {
                double old = radius;
                if (Entity != null && old > 0)
                {
                    int at = Entity.Subs.IndexOf(this);
                    if (at > 0 && Entity.Subs[at - 1] is AlignmentSubEntitySpiral before && Math.Abs(before.RadiusOut - old) < 1e-9)
                        before.RadiusOut = value;
                    if (at < Entity.Subs.Count - 1 && Entity.Subs[at + 1] is AlignmentSubEntitySpiral after && Math.Abs(after.RadiusIn - old) < 1e-9)
                        after.RadiusIn = value;
                    Length = Length * value / old;
                }
                radius = value;
                Changed();
            }
        }

        public override double Length { get => base.Length; set { base.Length = value; Changed(); } }
    }

    public class AlignmentSubEntitySpiral : AlignmentSubEntity
    {
        public override AlignmentSubEntityType SubEntityType => AlignmentSubEntityType.Spiral;
        public bool Clockwise { get; set; }

        /// <summary>Radius where the spiral starts and ends; infinite at a straight end.</summary>
        public double RadiusIn { get; set; } = double.PositiveInfinity;
        public double RadiusOut { get; set; } = double.PositiveInfinity;
        public SpiralType SpiralDefinition { get; set; } = SpiralType.Clothoid;
        public SpiralDirectionType Direction => Clockwise ? SpiralDirectionType.DirectionRight : SpiralDirectionType.DirectionLeft;

        internal override double CurvatureIn => (Clockwise ? -1 : 1) / RadiusIn;
        internal override double CurvatureOut => (Clockwise ? -1 : 1) / RadiusOut;

        /// <summary>The clothoid parameter: A² = length / change of curvature.</summary>
        public double A => Math.Sqrt(Length / Math.Abs(1 / RadiusOut - 1 / RadiusIn));

        public override double Length { get => base.Length; set { base.Length = value; Changed(); } }
    }

    public class DesignSpeed
    {
        internal DesignSpeedCollection Collection { get; set; }
        public double Station { get; set; }
        public double Value { get; set; }
        public string Comment { get; set; }

        /// <summary>The speed's position along the alignment, counted from 1.</summary>
        public int SpeedNumber => Collection == null ? 0 : Collection.IndexOf(this) + 1;
    }

    /// <summary>The design speeds of an alignment, kept in station order.</summary>
    public class DesignSpeedCollection : IEnumerable<DesignSpeed>
    {
        private readonly List<DesignSpeed> speeds = new List<DesignSpeed>();

        public int Count => speeds.Count;
        public DesignSpeed this[int index] => speeds[index];
        internal int IndexOf(DesignSpeed speed) => speeds.IndexOf(speed);

        public DesignSpeed Add(double station, double value)
        {
            var speed = new DesignSpeed { Collection = this, Station = station, Value = value };
            int at = speeds.FindIndex(s => s.Station > station);
            speeds.Insert(at < 0 ? speeds.Count : at, speed);
            return speed;
        }

        public void Remove(int index)
        {
            speeds[index].Collection = null;
            speeds.RemoveAt(index);
        }

        /// <summary>The speed in force at a station: the last one that starts at or before it; Nothing before the first.</summary>
        public DesignSpeed GetDesignSpeed(double station) => speeds.LastOrDefault(s => s.Station <= station);

        public IEnumerator<DesignSpeed> GetEnumerator() => speeds.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class CANTCriticalStation
    {
        public double Station { get; set; }
        public CANTCriticalStationType StationType { get; set; }

        /// <summary>Cant applied at the station, in metres.</summary>
        public double AppliedCANT { get; set; }
    }

    public class CANTCriticalStationCollection : IEnumerable<CANTCriticalStation>
    {
        private readonly List<CANTCriticalStation> stations;
        internal CANTCriticalStationCollection(IEnumerable<CANTCriticalStation> stations) { this.stations = stations.ToList(); }
        public int Count => stations.Count;
        public CANTCriticalStation this[int index] => stations[index];

        /// <summary>The critical station nearest to the station, within the tolerance; Nothing when there is none.</summary>
        public CANTCriticalStation GetCriticalStationAt(double station, double tolerance) =>
            stations.Where(s => Math.Abs(s.Station - station) <= tolerance).OrderBy(s => Math.Abs(s.Station - station)).FirstOrDefault();

        public IEnumerator<CANTCriticalStation> GetEnumerator() => stations.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A stretch of the alignment with cant, from its start to its end station.</summary>
    public class CANTCurve
    {
        internal readonly List<CANTCriticalStation> Stations = new List<CANTCriticalStation>();
        public double StartStation { get; set; }
        public double EndStation { get; set; }
        public CANTCriticalStationCollection CANTCriticalStations => new CANTCriticalStationCollection(Stations.OrderBy(s => s.Station));
    }
}
