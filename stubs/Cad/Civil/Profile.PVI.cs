// Stand-in for what Dynamo's PVI node reads of Autodesk.Civil.DatabaseServices.ProfilePVI beyond
// its station and elevation: the grades on either side, computed from the profile's points, its
// type, and the sight distances as they are set on it.

namespace Autodesk.Civil.DatabaseServices
{
    public enum PVIType { Tangent = 1, Curve = 2 }

    public partial class ProfilePVI
    {
        internal Profile Owner;
        private int Index => Owner.Pvis.IndexOf(this);
        private double Grade(int i) => (Owner.Pvis[i + 1].Elevation - Owner.Pvis[i].Elevation) / (Owner.Pvis[i + 1].Station - Owner.Pvis[i].Station);

        /// <summary>The grade of the tangent that ends at the point; the first point takes the one after it.</summary>
        public double GradeIn => Grade(System.Math.Max(0, Index - 1));

        /// <summary>The grade of the tangent that starts at the point; the last point takes the one before it.</summary>
        public double GradeOut => Grade(System.Math.Min(Owner.Pvis.Count - 2, Index));
        public PVIType PVIType => CurveType == null ? PVIType.Tangent : PVIType.Curve;
        public double HeadlightSightDistance { get; set; }
        public double PassingSightDistance { get; set; }
        public double StoppingSightDistance { get; set; }
    }
}
