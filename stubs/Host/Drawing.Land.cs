// The drawing file's parts that the Civil nodes of profile views, surfaces, parcels and networks read (see Drawing.cs for the rest):
// profile views ("ProfileView": name, alignment by name, location [x, y], "elevations" [lowest,
// highest] when set by the user); a surface's "triangles" (three [x, y, z] each); parcels
// ("Parcel": name, number, site by name, "loops" of [x, y, bulge], "userDefined" values by property
// name) and the drawing's parcel user-defined property classifications ("parcelClassifications":
// name -> property names);
// the parts lists ("partsLists": name, "families" with name, domain Pipe/Structure and "sizes", each
// a name and its "data" by part context); pipe networks ("Network": name), their structures
// ("Structure": name, network, family and size by name, location [x, y, z], rim and sump elevations,
// inner diameter, wall thickness) and pipes ("Pipe": name, network, family and size, start and end
// [x, y, z] of the centre line, inner diameter and height, wall thickness, start and end structure);
// pressure fittings ("PressureFitting": name, network, location) and pressure pipes ("PressurePipe":
// name, network, start, optional "mid" and end of the centre line, inner diameter, wall thickness,
// start and end fitting by name).
using System;
using System.Linq;
using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using PartsList = Autodesk.Civil.DatabaseServices.Styles.PartsList;
using PartFamily = Autodesk.Civil.DatabaseServices.Styles.PartFamily;
using PartSize = Autodesk.Civil.DatabaseServices.Styles.PartSize;
using Newtonsoft.Json.Linq;

namespace Host
{
    internal static class DrawingLand
    {
        public static ProfileView LoadProfileView(JObject o, Database db)
        {
            var view = new ProfileView { Name = (string)o["name"], Location = Drawing.P(o["location"]) };
            view.AlignmentId = db.Objects.OfType<Alignment>().First(a => a.Name == (string)o["alignment"]).ObjectId;
            if (o["elevations"] is JArray range)
            {
                view.ElevationRangeMode = ElevationRangeType.UserSpecified;
                view.ElevationMin = (double)range[0];
                view.ElevationMax = (double)range[1];
            }
            return view;
        }

        public static void LoadClassifications(JObject file, Database db)
        {
            foreach (JProperty c in ((JObject)file["parcelClassifications"] ?? new JObject()).Properties())
            {
                AeccUserDefinedPropertyClassification classification = AeccDatabase.Of(db).ParcelUserDefinedPropertyClassifications.Add(c.Name);
                foreach (string property in c.Value.Values<string>())
                    classification.UserDefinedProperties.Add(property);
            }
        }

        public static Parcel LoadParcel(JObject o, Database db)
        {
            var parcel = new Parcel { Name = (string)o["name"], Number = (int?)o["number"] ?? 0 };
            parcel.SiteId = db.Objects.OfType<Site>().First(s => s.Name == (string)o["site"]).ObjectId;
            foreach (JArray loop in o["loops"] ?? new JArray())
                parcel.Loops.Add(loop.Select(v => (new Point2d((double)v[0], (double)v[1]), v.Count() > 2 ? (double)v[2] : 0)).ToList());
            foreach (JProperty p in ((JObject)o["userDefined"] ?? new JObject()).Properties())
                parcel.UserDefinedValues[p.Name] = ((JValue)p.Value).Value;
            return parcel;
        }
        public static void LoadPartsLists(JObject file, Database db)
        {
            foreach (JObject l in file["partsLists"] ?? new JArray())
            {
                var set = CivilDocument.GetCivilDocument(db).Styles.PartsListSet;
                set.Make = () => new PartsList();
                var list = (PartsList)set.Add((string)l["name"]).GetObject(OpenMode.ForRead);
                foreach (JObject f in l["families"] ?? new JArray())
                {
                    var family = new PartFamily { Name = (string)f["name"], Domain = (DomainType)Enum.Parse(typeof(DomainType), (string)f["domain"]) };
                    list.Families.Add(db.Add(family, list).ObjectId);
                    foreach (JObject z in f["sizes"] ?? new JArray())
                    {
                        var size = new PartSize { Name = (string)z["name"] };
                        foreach (JProperty d in ((JObject)z["data"] ?? new JObject()).Properties())
                            size.SizeDataRecord.Fields.Add(new PartDataField { Context = (PartContextType)Enum.Parse(typeof(PartContextType), d.Name), Value = ((JValue)d.Value).Value });
                        family.Sizes.Add(db.Add(size, family).ObjectId);
                    }
                }
            }
        }

        /// <summary>A part's name, network, family and size, wall thickness.</summary>
        private static T LoadPart<T>(T part, JObject o, Database db) where T : Part
        {
            part.Name = (string)o["name"];
            part.NetworkId = db.Objects.OfType<Network>().First(n => n.Name == (string)o["network"]).ObjectId;
            part.WallThickness = (double?)o["wallThickness"] ?? 0;
            PartFamily family = db.Objects.OfType<PartFamily>().FirstOrDefault(f => f.Name == (string)o["family"]);
            if (family != null)
                part.SwapPartFamilyAndSize(family.ObjectId, family.Sizes.First(z => ((PartSize)z.GetObject(OpenMode.ForRead)).Name == (string)o["size"]));
            return part;
        }

        public static Structure LoadStructure(JObject o, Database db) => LoadPart(new Structure
        {
            Location = Drawing.P(o["location"]), RimElevation = (double?)o["rim"] ?? 0, SumpElevation = (double?)o["sump"] ?? 0,
            InnerDiameterOrWidth = (double?)o["innerDiameter"] ?? 0,
        }, o, db);

        public static Pipe LoadPipe(JObject o, Database db)
        {
            ObjectId Structure(string name) => name == null ? ObjectId.Null : db.Objects.OfType<Structure>().First(s => s.Name == name).ObjectId;
            double inner = (double?)o["innerDiameter"] ?? 0;
            return LoadPart(new Pipe
            {
                StartPoint = Drawing.P(o["start"]), EndPoint = Drawing.P(o["end"]), InnerDiameterOrWidth = inner, InnerHeight = (double?)o["innerHeight"] ?? inner,
                StartStructureId = Structure((string)o["startStructure"]), EndStructureId = Structure((string)o["endStructure"]),
            }, o, db);
        }

        public static PressureFitting LoadFitting(JObject o, Database db) => LoadPart(new PressureFitting { Location = Drawing.P(o["location"]) }, o, db);

        public static PressurePipe LoadPressurePipe(JObject o, Database db)
        {
            ObjectId Fitting(string name) => name == null ? ObjectId.Null : db.Objects.OfType<PressureFitting>().First(f => f.Name == name).ObjectId;
            var pipe = LoadPart(new PressurePipe
            {
                StartPoint = Drawing.P(o["start"]), EndPoint = Drawing.P(o["end"]), InnerDiameter = (double?)o["innerDiameter"] ?? 0, Material = (string)o["material"],
                StartPartId = Fitting((string)o["startFitting"]), EndPartId = Fitting((string)o["endFitting"]),
            }, o, db);
            if (o["mid"] != null)
                pipe.Bends.Add(Drawing.P(o["mid"]));
            return pipe;
        }

        /// <summary>Each structure holds the pipes that end at it.</summary>
        public static void Connect(Database db)
        {
            foreach (Pipe pipe in db.Objects.OfType<Pipe>())
                foreach (ObjectId id in new[] { pipe.StartStructureId, pipe.EndStructureId }.Where(id => !id.IsNull))
                    ((Structure)id.GetObject(OpenMode.ForRead)).Connect(pipe.ObjectId);
        }
    }
}
