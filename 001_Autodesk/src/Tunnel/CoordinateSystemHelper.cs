using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;

namespace Tunnel
{
    /// <summary>
    /// The coordinate systems of a tapered ring's faces and of the ring after it. Z runs along the
    /// ring's axis; each face lies half the ring's length L from the centre and leans by the wedge
    /// angle Alpha about the X axis, so that the ring is longer (L2) on one side than on the other (L1).
    /// </summary>
    [SupressImportIntoVM]
    public static class CoordinateSystemHelper
    {
        /// <summary>The back face: half the length back along Z, leaning by -Alpha.</summary>
        public static CoordinateSystem GetStart(CoordinateSystem center, RingType ring) => Face(center, ring, -1);

        /// <summary>The front face: half the length forward along Z, leaning by +Alpha.</summary>
        public static CoordinateSystem GetEnd(CoordinateSystem center, RingType ring) => Face(center, ring, 1);

        /// <summary>The centre of the next ring, whose back face is this ring's front face.</summary>
        public static CoordinateSystem GetNext(RingType ring, RingType next)
        {
            CoordinateSystem face = ring.FrontCoordinateSystem;
            CoordinateSystem leaning = face.Rotate(face.Origin, face.XAxis, next.Alpha);
            return (CoordinateSystem)leaning.Translate(leaning.ZAxis.Normalized().Scale(next.L / 2));
        }

        private static CoordinateSystem Face(CoordinateSystem center, RingType ring, int side)
        {
            var moved = (CoordinateSystem)center.Translate(center.ZAxis.Normalized().Scale(side * ring.L / 2));
            return moved.Rotate(moved.Origin, moved.XAxis, side * ring.Alpha);
        }
    }
}
