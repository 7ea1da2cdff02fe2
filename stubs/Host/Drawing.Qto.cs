// The drawing file's quantity take-off data (see Drawing.cs for the rest): "payItems" (the pay item
// list, [id, description, unit] each); "codeSetStyles" (name -> code -> pay item ids); a corridor's
// "codeSetStyle" and, on each of its applied assemblies, "shapes" (codes, side Left/Right and boundary
// points [offset, elevation]); "volumeSurfaces" (name, handle, "base" and "comparison" surface
// names, "cutFactor", "fillFactor", "payItems"); the property sets that name objects: Drawing.PropertySets.cs.
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Newtonsoft.Json.Linq;
using Surface = Autodesk.Civil.DatabaseServices.Surface;

namespace Host
{
    internal static class DrawingQto
    {
        public static void Load(JObject file, Database db)
        {
            // Only a drawing that has them gets the objects that hold them, so that the others keep their handles.
            PayItemData data = file["payItems"] == null && file["volumeSurfaces"] == null ? null : PayItemData.Of(db);
            data?.Items.AddRange((file["payItems"] ?? new JArray()).Select(i => i.ToObject<string[]>()));
            foreach (JProperty style in ((JObject)file["codeSetStyles"] ?? new JObject()).Properties())
            {
                var styles = CivilDocument.GetCivilDocument(db).Styles.CodeSetStyles;
                styles.Make = () => new CodeSetStyle();
                var codeSet = (CodeSetStyle)styles.Add(style.Name).Object;
                foreach (JProperty code in ((JObject)style.Value).Properties())
                    codeSet.PayItems[code.Name] = code.Value.ToObject<string[]>().ToList();
            }
            foreach (JObject o in (file["objects"] ?? new JArray()).Where(o => (string)o["type"] == "Corridor"))
            {
                Corridor corridor = db.Objects.OfType<Corridor>().First(c => c.Name == (string)o["name"]);
                corridor.CodeSetStyleName = (string)o["codeSetStyle"];
                var assemblies = (JArray)o["assemblies"] ?? new JArray();
                for (int i = 0; i < assemblies.Count; i++)
                    foreach (JObject h in assemblies[i]["shapes"] ?? new JArray())
                    {
                        AppliedAssembly applied = corridor.Baselines[0].AppliedAssemblies[i];
                        var side = (SubassemblySideType)System.Enum.Parse(typeof(SubassemblySideType), (string)h["side"] ?? "Right");
                        var sub = db.Objects.OfType<Autodesk.Civil.DatabaseServices.Subassembly>().FirstOrDefault(s => s.Name == corridor.Name + " " + side)
                            ?? (Autodesk.Civil.DatabaseServices.Subassembly)db.Add(new Autodesk.Civil.DatabaseServices.Subassembly { Name = corridor.Name + " " + side, Side = side }, db.ModelSpace);
                        var shape = new CalculatedShape { SubassemblyBelongedTo = new AppliedSubassembly { SubassemblyId = sub.ObjectId } };
                        shape.CorridorCodes.AddRange(h["codes"].Values<string>());
                        shape.CalculatedPoints.AddRange(h["points"].Select(p => new CalculatedPoint { StationOffsetElevationToBaseline = new Point3d(applied.Station, (double)p[0], (double)p[1]) }));
                        applied.Shapes.Add(shape);
                    }
            }
            foreach (JObject v in file["volumeSurfaces"] ?? new JArray())
            {
                Surface Named(string name) => db.Objects.OfType<Surface>().First(s => s.Name == name);
                var surface = new TinVolumeSurface { Name = (string)v["name"], BaseSurfaceId = Named((string)v["base"]).ObjectId, ComparisonSurfaceId = Named((string)v["comparison"]).ObjectId,
                    CutFactor = (double?)v["cutFactor"] ?? 1, FillFactor = (double?)v["fillFactor"] ?? 1 };
                db.Add(surface, db.ModelSpace, v["handle"] == null ? 0 : long.Parse((string)v["handle"], NumberStyles.HexNumber));
                data.Assigned[surface.ObjectId] = v["payItems"]?.ToObject<string[]>().ToList() ?? new System.Collections.Generic.List<string>();
            }
        }
    }
}
