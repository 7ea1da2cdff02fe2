// Stand-in for what Dynamo's profile view nodes use of Autodesk.Civil.DatabaseServices.ProfileView
// beyond the road checks: a view made from an alignment's id at a point (named, with a band set
// and a style), the name of its alignment, a station range that holds what is set on it and
// is the alignment's own until then, and the graph's extents.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public partial class ProfileView
    {
        private double? stationStart, stationEnd;
        public double StationEnd { get => stationEnd ?? (AlignmentId.Object as Alignment)?.EndingStation ?? 0; set => stationEnd = value; }
        public string AlignmentName => (AlignmentId.Object as Alignment)?.Name;
        public ObjectId BandSetStyleId { get; set; }

        /// <summary>The graph: from its origin over the station range and the elevation range, at 1:1.</summary>
        public override Extents3d GeometricExtents => new Extents3d(Location, new Point3d(Location.X + StationEnd - StationStart, Location.Y + ElevationMax - ElevationMin, Location.Z));

        /// <summary>Makes a view of the alignment's profiles at the point, named after the alignment and the views it has.</summary>
        public static ObjectId Create(ObjectId alignmentId, Point3d insertionPoint)
        {
            var alignment = (Alignment)alignmentId.Object;
            int count = alignment.Database.Objects.OfType<ProfileView>().Count(v => v.AlignmentId == alignmentId);
            return Create(alignmentId, insertionPoint, alignment.Name + " - (" + (count + 1) + ")", ObjectId.Null, ObjectId.Null);
        }

        public static ObjectId Create(ObjectId alignmentId, Point3d insertionPoint, string profileViewName, ObjectId bandSetId, ObjectId profileViewStyleId)
        {
            var alignment = (Alignment)alignmentId.Object;
            var view = new ProfileView { Name = profileViewName, AlignmentId = alignmentId, Location = insertionPoint, BandSetStyleId = bandSetId, StyleId = profileViewStyleId };
            return alignment.Database.ModelSpace.AppendEntity(view);
        }
    }
}
