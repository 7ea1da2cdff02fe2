// Stand-in for Dynamo for Civil 3D's Civil nodes (Autodesk.Civil.DynamoNodes): the wrappers of
// alignments, profiles, surfaces, sites, corridors and pipe networks, selection by name, and the
// stations, offsets and coordinate systems along an alignment, worked out from the CAD host
// stand-in's alignment and profile geometry.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Db = Autodesk.Civil.DatabaseServices;
using Document = Autodesk.AutoCAD.DynamoNodes.Document;
using DynObject = Autodesk.AutoCAD.DynamoNodes.Object;
using ObjectBase = Autodesk.AutoCAD.DynamoNodes.ObjectBase;
using SelectionByQuery = Autodesk.AutoCAD.DynamoNodes.SelectionByQuery;

namespace Autodesk.Civil.DynamoNodes
{
    /// <summary>The wrapper of a Civil 3D entity.</summary>
    public class CivilObject : DynObject
    {
        protected CivilObject(Entity entity, bool isDynamoOwned) : base(entity, isDynamoOwned) { }

        public string Name => AcObject.GetType().GetProperty("Name")?.GetValue(AcObject) as string;

        public override string ToString() => GetType().Name + "(Name = " + Name + ")";
    }

    public class Alignment : CivilObject
    {
        internal Alignment(Db.Alignment alignment, bool isDynamoOwned) : base(alignment, isDynamoOwned) { }

        private Db.Alignment Db => (Db.Alignment)AcObject;
        public double StartStation => Db.StartingStation;
        public double EndStation => Db.EndingStation;
        public double Length => Db.Length;

        /// <summary>The profiles drawn for this alignment.</summary>
        public IList<Profile> Profiles
        {
            get
            {
                using (var tr = InternalObjectId.Database.TransactionManager.StartTransaction())
                {
                    var space = (BlockTableRecord)tr.GetObject(InternalObjectId.Database.CurrentSpaceId, OpenMode.ForRead);
                    return space.Cast<ObjectId>().Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<Db.Profile>()
                        .Where(p => p.AlignmentId == InternalObjectId).Select(p => new Profile(p, false)).ToList();
                }
            }
        }

        /// <summary>The point and direction (radians from the X axis) of the chain at a station.</summary>
        internal void Locate(double station, out AutoCAD.Geometry.Point2d point, out double direction)
        {
            Db.AlignmentSubEntity sub = Db.EntityList.SelectMany(e => e.Subs).LastOrDefault(s => s.StartStation <= station + 1e-9) ?? Db.EntityList.SelectMany(e => e.Subs).FirstOrDefault();
            if (sub == null || station < StartStation - 1e-6 || station > EndStation + 1e-6)
                throw new ArgumentOutOfRangeException(nameof(station), "Station " + station + " is off the alignment");
            point = sub.PointAt(station - sub.StartStation);
            direction = sub.DirectionAt(station - sub.StartStation);
        }

        /// <summary>Origin at the station and offset (positive to the right); X to the right, Y along the alignment, Z up.</summary>
        public CoordinateSystem CoordinateSystemByStationOffset(double station, double offset)
        {
            Locate(station, out AutoCAD.Geometry.Point2d p, out double a);
            Vector y = Vector.ByCoordinates(Math.Cos(a), Math.Sin(a), 0), x = Vector.ByCoordinates(Math.Sin(a), -Math.Cos(a), 0);
            return CoordinateSystem.ByOriginVectors(Point.ByCoordinates(p.X + x.X * offset, p.Y + x.Y * offset, 0), x, y, Vector.ZAxis());
        }

        public Point PointByStationOffset(double station, double offset) => CoordinateSystemByStationOffset(station, offset).Origin;

        /// <summary>The station and offset of the alignment's point nearest to the given point.</summary>
        [MultiReturn("Station", "Offset")]
        public Dictionary<string, double> StationOffsetByPoint(Point point)
        {
            double best = StartStation, distance = double.MaxValue;
            double Distance(double s) { Locate(s, out AutoCAD.Geometry.Point2d p, out _); return Math.Sqrt((p.X - point.X) * (p.X - point.X) + (p.Y - point.Y) * (p.Y - point.Y)); }
            int n = Math.Max(16, (int)(Length / 1.0));
            for (int i = 0; i <= n; i++)
            {
                double s = StartStation + Length * i / n, d = Distance(s);
                if (d < distance) { distance = d; best = s; }
            }
            double lo = Math.Max(StartStation, best - Length / n), hi = Math.Min(EndStation, best + Length / n);
            for (int k = 0; k < 80; k++)
            {
                double m1 = lo + (hi - lo) / 3, m2 = hi - (hi - lo) / 3;
                if (Distance(m1) < Distance(m2)) hi = m2; else lo = m1;
            }
            double station = (lo + hi) / 2;
            Locate(station, out AutoCAD.Geometry.Point2d q, out double a);
            double offset = (point.X - q.X) * Math.Sin(a) - (point.Y - q.Y) * Math.Cos(a);
            return new Dictionary<string, double> { ["Station"] = station, ["Offset"] = offset };
        }
    }

    public class Profile : CivilObject
    {
        internal Profile(Db.Profile profile, bool isDynamoOwned) : base(profile, isDynamoOwned) { }

        private Db.Profile Db => (Db.Profile)AcObject;
        public double StartStation => Db.StartingStation;
        public double EndStation => Db.EndingStation;
        public double ElevationByStation(double station) => Db.ElevationAt(station);

        /// <summary>The profile's points of vertical intersection, each in the PVI wrapper of the node library that defines one.</summary>
        public IList<object> PVIs
        {
            get
            {
                Type pvi = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType("Autodesk.Civil.DynamoNodes.PVI")).First(t => t != null);
                return Db.PVIs.Select(p => Activator.CreateInstance(pvi, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public, null, new object[] { p }, null)).ToList();
            }
        }

        /// <summary>The alignment's system at the station, raised to the profile's elevation; along the grade when asked.</summary>
        public CoordinateSystem CoordinateSystemByStation(double station, bool vertical = true)
        {
            var alignment = new Alignment((Db.Alignment)Db.AlignmentId.GetObject(OpenMode.ForRead), false);
            CoordinateSystem cs = alignment.CoordinateSystemByStationOffset(station, 0);
            Point origin = Point.ByCoordinates(cs.Origin.X, cs.Origin.Y, ElevationByStation(station));
            if (vertical)
                return CoordinateSystem.ByOriginVectors(origin, cs.XAxis, cs.YAxis, cs.ZAxis);
            double h = 0.01, s0 = Math.Max(StartStation, station - h), s1 = Math.Min(EndStation, station + h);
            double grade = (ElevationByStation(s1) - ElevationByStation(s0)) / (s1 - s0);
            return CoordinateSystem.ByOriginVectors(origin, cs.XAxis, cs.YAxis.Add(Vector.ZAxis().Scale(grade)));
        }
    }

    public class Surface : CivilObject
    {
        internal Surface(Db.Surface surface, bool isDynamoOwned) : base(surface, isDynamoOwned) { }
    }

    public class TinSurface : Surface
    {
        internal TinSurface(Db.TinSurface surface, bool isDynamoOwned) : base(surface, isDynamoOwned) { }
    }

    public class Corridor : CivilObject
    {
        internal Corridor(Db.Corridor corridor, bool isDynamoOwned) : base(corridor, isDynamoOwned) { }
    }

    public class Site : DynObject
    {
        internal Site(Db.Site site, bool isDynamoOwned) : base(site, isDynamoOwned) { }
        public string Name => ((Db.Site)AcObject).Name;
        public override string ToString() => "Site(Name = " + Name + ")";
    }

    public static class Selection
    {
        /// <summary>The first object of the kind with that name in the document, as its wrapper; null when there is none.</summary>
        internal static T ByName<T, TDb>(string name, Document document) where T : class where TDb : DBObject
        {
            Database db = document.AcDocument.Database;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                TDb found = db.Objects.Select(o => o.ObjectId).ToList().Select(id => tr.GetObject(id, OpenMode.ForRead)).OfType<TDb>()
                    .FirstOrDefault(o => (o.GetType().GetProperty("Name")?.GetValue(o) as string) == name);
                return found == null ? null : ObjectDescriptors.GetDescriptorById(found.ObjectId).DynamoCreator(found, false) as T;
            }
        }

        public static Alignment AlignmentByName(string alignmentName, Document document) => ByName<Alignment, Db.Alignment>(alignmentName, document);
        public static Profile ProfileByName(string profileName, Document document) => ByName<Profile, Db.Profile>(profileName, document);
        public static Surface SurfaceByName(string surfaceName, Document document) => ByName<Surface, Db.Surface>(surfaceName, document);
        public static Corridor CorridorByName(string corridorName, Document document) => ByName<Corridor, Db.Corridor>(corridorName, document);
        public static Site SiteByName(string siteName, Document document) => ByName<Site, Db.Site>(siteName, document);
    }

    internal static class Registration
    {

        /// <summary>The bridge's own wrappers for the objects it knows.</summary>
        internal static void Register()
        {
            ObjectDescriptors.Register(typeof(Db.Alignment), (o, owned) => new Alignment((Db.Alignment)o, owned));
            ObjectDescriptors.Register(typeof(Db.Profile), (o, owned) => new Profile((Db.Profile)o, owned));
            ObjectDescriptors.Register(typeof(Db.Surface), (o, owned) => new Surface((Db.Surface)o, owned));
            ObjectDescriptors.Register(typeof(Db.TinSurface), (o, owned) => new TinSurface((Db.TinSurface)o, owned));
            ObjectDescriptors.Register(typeof(Db.Corridor), (o, owned) => new Corridor((Db.Corridor)o, owned));
            ObjectDescriptors.Register(typeof(Db.Site), (o, owned) => new Site((Db.Site)o, owned));
        }
    }
}

namespace Autodesk.Civil.DynamoNodes.PipeNetworks
{
    public class PipeNetwork
    {
        public PipeNetwork(Db.Network network, bool external) { Internal = network; }

        [SupressImportIntoVM]
        public Db.Network Internal { get; }
        public string Name => Internal.Name;

        public static PipeNetwork ByName(Document document, string name)
        {
            Database db = document.AcDocument.Database;
            Db.Network network = db.Objects.OfType<Db.Network>().FirstOrDefault(n => n.Name == name);
            return network == null ? null : new PipeNetwork(network, false);
        }

        /// <summary>The network's parts ("Pipes", "Structures"), each a list of the wrapper type registered for them.</summary>
        [MultiReturn("Pipes", "Structures")]
        public Dictionary<string, object> GetPipesStructures()
        {
            object Parts(string kind)
            {
                var parts = Internal.Database.Objects.Where(o => o.GetType().Name == kind && Equals(o.GetType().GetProperty("NetworkId")?.GetValue(o), Internal.ObjectId))
                    .Select(o => ObjectDescriptors.GetDescriptorById(o.ObjectId).DynamoCreator(o, false)).ToList();
                Type type = parts.Select(p => p.GetType()).Distinct().Count() == 1 ? parts[0].GetType() : typeof(object);
                var list = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(type));
                parts.ForEach(p => list.Add(p));
                return list;
            }
            return new Dictionary<string, object> { ["Pipes"] = Parts("Pipe"), ["Structures"] = Parts("Structure") };
        }

        public override string ToString() => "PipeNetwork(Name = " + Name + ")";
    }

    public class PartsList
    {
        public PartsList(Db.Styles.PartsList partsList, bool external) { Internal = partsList; }

        [SupressImportIntoVM]
        public Db.Styles.PartsList Internal { get; }
        public string Name => Internal.Name;
        public int Count => Internal.Count;
        public override string ToString() => "PartsList(Name = " + Name + ")";
    }

    public class PartFamily
    {
        public PartFamily(Db.Styles.PartFamily partFamily, PartsList partsList, bool external) { Internal = partFamily; PartsList = partsList; }

        [SupressImportIntoVM]
        public Db.Styles.PartFamily Internal { get; }
        public PartsList PartsList { get; }
        public string Name => Internal.Name;
        public int Count => Internal.Count;
        public override string ToString() => "PartFamily(Name = " + Name + ")";
    }
}
