// Stand-in for the Civil 3D objects (Autodesk.Civil.DatabaseServices) that Dynamo's Civil nodes
// wrap and that no other stand-in holds yet: surfaces, sites, corridors, pipe networks and the
// parts lists with their families. Each holds its name and what is set on it.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>A surface: its name and triangles.</summary>
    public class Surface : Entity
    {
        /// <summary>
        /// Holds civil objects as records of what is set on them and answers queries from that
        /// state, with networks and sites finding their parts by filtering the drawing's objects on
        /// their network or site id. A surface tests a ray against its stored triangles and returns
        /// the nearest hit at or beyond the start point, throwing eNoIntersections when it meets
        /// none. A parcel's area and perimeter come from its first loop, with arc segments taken
        /// through their bulge, and its centroid is the mean of that loop's start points. A section
        /// view maps drawing points to offset and elevation from its origin.
        /// </summary>
        internal readonly List<Point3d[]> Triangles = new List<Point3d[]>();
        public override string Name { get; set; }

        /// <summary>Where the ray from the point along the direction first meets the triangles; eNoIntersections when it meets none.</summary>
        public Point3d GetIntersectionPoint(Point3d startPoint, Vector3d direction)
        {
            double best = double.MaxValue;
            foreach (Point3d[] t in Triangles)
            {
                // Moller-Trumbore ray and triangle test.
                Vector3d e1 = t[1] - t[0], e2 = t[2] - t[0], p = direction.CrossProduct(e2);
                double det = e1.DotProduct(p);
                if (Math.Abs(det) < 1e-12)
                    continue;
                Vector3d s = startPoint - t[0], q = s.CrossProduct(e1);
                double u = s.DotProduct(p) / det, v = direction.DotProduct(q) / det, d = e2.DotProduct(q) / det;
                if (u >= 0 && v >= 0 && u + v <= 1 && d >= 0 && d < best)
                    best = d;
            }
            if (best == double.MaxValue)
                throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.NotApplicable, "eNoIntersections");
            return startPoint + direction * best;
        }
    }

    public class Site : DBObject
    {
        public string Name { get; set; }
        public ObjectIdCollection GetFeatureLineIds() => new ObjectIdCollection(Database.Objects.OfType<FeatureLine>().Where(f => f.SiteId == ObjectId).Select(f => f.ObjectId).ToArray());
    }

    /// <summary>A parcel: its loops of segments (each from a point, with the bulge of an arc or 0), on a site; area and perimeter from its first loop.</summary>
    public class Parcel : Entity
    {
        internal readonly List<List<(Point2d start, double bulge)>> Loops = new List<List<(Point2d, double)>>();
        internal readonly Dictionary<string, object> UserDefinedValues = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public override string Name { get; set; }
        public int Number { get; set; }
        public Parcel() { StyleName = "Standard"; }
        public ObjectId SiteId { get; set; }
        public Point3d AreaSelectionLabelLocation { get; set; }
        public object AcadObject => new AECC.Interop.Land.AeccParcel(this);

        /// <summary>The segments of a loop: start, end, bulge.</summary>
        internal IEnumerable<(Point2d start, Point2d end, double bulge)> Segments(int loop) =>
            Loops[loop].Select((v, i) => (v.start, Loops[loop][(i + 1) % Loops[loop].Count].start, v.bulge));

        /// <summary>The polygon's area and, for each arc, the area between its chord and the arc.</summary>
        public double Area => Loops.Count == 0 ? 0 : Math.Abs(Segments(0).Sum(s =>
        {
            double c = s.start.GetDistanceTo(s.end), a = 4 * Math.Atan(s.bulge), r = s.bulge == 0 ? 0 : c / (2 * Math.Sin(a / 2));
            return (s.start.X * s.end.Y - s.end.X * s.start.Y) / 2 + (s.bulge == 0 ? 0 : r * r / 2 * (a - Math.Sin(a)));
        }));

        public double Perimeter => Loops.Count == 0 ? 0 : Segments(0).Sum(s =>
        {
            double c = s.start.GetDistanceTo(s.end), a = 4 * Math.Atan(s.bulge);
            return s.bulge == 0 ? c : Math.Abs(a * c / (2 * Math.Sin(a / 2)));
        });

        public Point3d Centroid => Loops.Count == 0 ? default(Point3d) : new Point3d(Loops[0].Average(v => v.start.X), Loops[0].Average(v => v.start.Y), 0);
    }

    public partial class Corridor : Entity
    {
        public override string Name { get; set; }
        public BaselineCollection Baselines { get; } = new BaselineCollection();
    }

    public class Network : DBObject
    {
        public string Name { get; set; }
        public ObjectIdCollection GetPipeIds() => Parts<Pipe>();
        public ObjectIdCollection GetStructureIds() => Parts<Structure>();
        private ObjectIdCollection Parts<T>() where T : Part => new ObjectIdCollection(Database.Objects.OfType<T>().Where(p => p.NetworkId == ObjectId).Select(p => p.ObjectId).ToArray());
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    /// <summary>A parts list: the ids of its part families.</summary>
    public class PartsList : StyleBase
    {
        internal readonly List<ObjectId> Families = new List<ObjectId>();
        public int Count => Families.Count;
        public ObjectId this[int index] => Families[index];
    }

    public class PartSize : DBObject
    {
        public string Name { get; set; }
        public PartDataRecord SizeDataRecord { get; } = new PartDataRecord();
    }

    /// <summary>A part family: the ids of its part sizes.</summary>
    public class PartFamily : DBObject
    {
        internal readonly List<ObjectId> Sizes = new List<ObjectId>();
        public string Name { get; set; }
        public DomainType Domain { get; set; }
        public int Count => Sizes.Count;
        public int PartSizeCount => Sizes.Count;
        public ObjectId this[int index] => Sizes[index];
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class ProfileView : Entity { public override string Name { get; set; } }

    /// <summary>A section view: its graph's origin is the drawing point of offset 0 at its lowest elevation.</summary>
    public class SectionView : Entity
    {
        public override string Name { get; set; }
        public ObjectId SampleLineId { get; set; }
        public Point3d Origin { get; set; }
        public double OffsetLeft { get; set; } = -10;
        public double OffsetRight { get; set; } = 10;
        public double ElevationMin { get; set; }
        public double ElevationMax { get; set; } = 10;
        public double VerticalExaggeration { get; set; } = 1;

        public void FindOffsetAndElevationAtXY(double X, double Y, ref double offset, ref double elevation)
        {
            offset = X - Origin.X;
            elevation = ElevationMin + (Y - Origin.Y) / VerticalExaggeration;
        }

        public override Extents3d GeometricExtents => new Extents3d(new Point3d(Origin.X + OffsetLeft, Origin.Y, Origin.Z),
            new Point3d(Origin.X + OffsetRight, Origin.Y + (ElevationMax - ElevationMin) * VerticalExaggeration, Origin.Z));
    }

    public enum SectionSourceType { TinSurface = 1, Corridor = 2, CorridorSurface = 3, Pipe = 4, Structure = 5, Material = 6 }

    public class SectionPoint
    {
        public SectionPoint(Point3d location, int segmentTo) { Location = location; SegmentTo = segmentTo; }
        public Point3d Location { get; }

        /// <summary>The index of the point its segment goes to; -1 where a run of segments ends.</summary>
        public int SegmentTo { get; }
    }

    public class SectionPointCollection : List<SectionPoint> { }

    /// <summary>A section of a surface, corridor or pipe network along a sample line.</summary>
    public class Section : Entity
    {
        public override string Name { get; set; }
        public ObjectId SourceId { get; set; }
        public string SourceName { get; set; }
        public SectionSourceType SourceType { get; set; }
        public virtual SectionPointCollection SectionPoints { get; } = new SectionPointCollection();
    }

    public partial class SampleLineGroup : DBObject
    {
        public string Name { get; set; }
        public ObjectId ParentAlignmentId { get; set; }
    }

    /// <summary>A sample line: its station along its group's alignment; its sections are the objects it owns.</summary>
    public partial class SampleLine : Entity
    {
        public override string Name { get; set; }
        public double Station { get; set; }
        public ObjectId GroupId { get; set; }
        public ObjectIdCollection GetSectionIds() => new ObjectIdCollection(Database.OwnedBy(this).OfType<Section>().Select(x => x.ObjectId).ToArray());
    }
    /// <summary>A point of a subassembly or corridor section: codes, index and where it lies.</summary>
    public class Point
    {
        public string[] Codes { get; set; } = new string[0];
        public int Index { get; set; }
        public double Station { get; set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
        public bool IsHidden { get; set; }
        public bool IsLoopPoint { get; set; }
        public Point3d Location { get; set; }
        public void GetXYZ(ref double x, ref double y, ref double z) { x = Location.X; y = Location.Y; z = Location.Z; }
    }

    public class Link
    {
        public string[] Codes { get; set; } = new string[0];
        public int Index { get; set; }
        public List<Point> Points { get; } = new List<Point>();
    }

    public class Shape
    {
        public string[] Codes { get; set; } = new string[0];
        public int Index { get; set; }
        public List<Link> Links { get; } = new List<Link>();
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>The constraints of a free spiral-curve-spiral-curve-spiral group: what fixes it, its spiral values (A or length) and radii.</summary>
    public class SCSCSConstraints
    {
        private SCSCSConstraints(string by, object value, params double[] parameters) { By = by; Value = value; Parameters = parameters; }
        public string By { get; }
        public object Value { get; }
        public double[] Parameters { get; }
        public bool IsParamAValue { get; private set; }
        public static SCSCSConstraints CreateByArc1Angle(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc1Angle", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByArc1Length(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc1Length", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByArc2Angle(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc2Angle", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByArc2Length(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc2Length", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByTan1Length(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Tan1Length", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByTan2Length(double value, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Tan2Length", value, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByArc1PassPt(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc1PassPt", point, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByArc2PassPt(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("Arc2PassPt", point, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByEndPoint(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("EndPoint", point, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
        public static SCSCSConstraints CreateByStartPoint(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue) => new SCSCSConstraints("StartPoint", point, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param) { IsParamAValue = isParamAValue };
    }

    /// <summary>The constraints of a free spiral-curve-spiral-spiral-curve-spiral group: what fixes it, its spiral values (A or length) and radii.</summary>
    public class SCSSCSConstraints
    {
        private SCSSCSConstraints(string by, object value, params double[] parameters) { By = by; Value = value; Parameters = parameters; }
        public string By { get; }
        public object Value { get; }
        public double[] Parameters { get; }
        public bool IsParamAValue { get; private set; }
        public static SCSSCSConstraints CreateByArc1Angle(double value, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc1Angle", value, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByArc1Length(double value, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc1Length", value, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByArc2Angle(double value, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc2Angle", value, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByArc2Length(double value, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc2Length", value, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByArc1PassPt(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc1PassPt", point, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByArc2PassPt(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("Arc2PassPt", point, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByEndPoint(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("EndPoint", point, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
        public static SCSSCSConstraints CreateByStartPoint(Point2d point, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue) => new SCSSCSConstraints("StartPoint", point, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param) { IsParamAValue = isParamAValue };
    }
}
