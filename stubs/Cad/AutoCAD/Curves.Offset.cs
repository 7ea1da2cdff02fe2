// Stand-in for the offset of 2d and 3d polylines (Curve.GetOffsetCurves), done by the lightweight
// polyline's offset (Curves.Roads.cs) in the polyline's plane, on the polyline's layer: a 3d polyline
// must lie in a plane of constant Z, as the host refuses non-planar ones.
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public static class PolylineOffsets
    {
        public static DBObjectCollection GetOffsetCurves(this Polyline2d polyline, double offsetDist)
        {
            var flat = new Polyline { Closed = polyline.Closed, Elevation = polyline.Elevation, Normal = polyline.Normal };
            flat.ConvertFrom(polyline, false);
            var result = new Polyline2d { Closed = polyline.Closed, Elevation = polyline.Elevation, Normal = polyline.Normal, layer = polyline.layer };
            var offset = (Polyline)flat.GetOffsetCurves(offsetDist)[0];
            for (int i = 0; i < offset.NumberOfVertices; i++)
                result.Vertices.Add(new Vertex2d { Position = new Point3d(offset.GetPoint2dAt(i).X, offset.GetPoint2dAt(i).Y, polyline.Elevation), Bulge = offset.GetBulgeAt(i) });
            return new DBObjectCollection { result };
        }

        public static DBObjectCollection GetOffsetCurves(this Polyline3d polyline, double offsetDist)
        {
            double z = polyline.Vertices[0].Position.Z;
            if (polyline.Vertices.Any(v => System.Math.Abs(v.Position.Z - z) > 1e-9))
                throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "eNonPlanarEntity");
            var flat = new Polyline { Elevation = z };
            for (int i = 0; i < polyline.Vertices.Count; i++)
                flat.AddVertexAt(i, new Point2d(polyline.Vertices[i].Position.X, polyline.Vertices[i].Position.Y), 0, 0, 0);
            var offset = (Polyline)flat.GetOffsetCurves(offsetDist)[0];
            var points = new Point3dCollection(Enumerable.Range(0, offset.NumberOfVertices).Select(i => new Point3d(offset.GetPoint2dAt(i).X, offset.GetPoint2dAt(i).Y, z)).ToArray());
            return new DBObjectCollection { new Polyline3d(Poly3dType.SimplePoly, points, polyline.Closed) { layer = polyline.layer } };
        }
    }
}
