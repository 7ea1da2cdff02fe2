// The drawing file's solids ("Solid3d": "corners", six [x, y, z], three on top then three below) and
// the surfaces written back ("Surface": name and "triangles", as Drawing.cs reads them), so that a
// drawing file made by a surface's solids, or a drawing with a cropped surface, can be read and opened
// again (see Drawing.cs for the rest).
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Newtonsoft.Json.Linq;
using Surface = Autodesk.Civil.DatabaseServices.Surface;

namespace Host
{
    internal static class DrawingTin
    {
        public static Solid3d LoadSolid(JObject o)
        {
            var solid = new Solid3d();
            solid.Corners.AddRange(o["corners"].Select(p => new Point3d((double)p[0], (double)p[1], (double)p[2])));
            return solid;
        }

        public static JObject Save(Entity entity) =>
            entity is Solid3d solid && solid.Corners.Count > 0 ? new JObject { ["type"] = "Solid3d", ["corners"] = new JArray(solid.Corners.Select(Xyz)) }
            : entity is Surface surface ? new JObject { ["type"] = "Surface", ["name"] = surface.Name, ["triangles"] = new JArray(surface.Triangles.Select(t => new JArray(t.Select(Xyz)))) }
            : null;

        private static JArray Xyz(Point3d p) => new JArray(p.X, p.Y, p.Z);
    }
}
