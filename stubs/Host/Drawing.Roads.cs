// The drawing file's parts that the road checks read (see Drawing.cs for the rest): system
// variables ("systemVariables": name -> value, whole numbers kept as 16-bit integers as the host
// keeps them); profile grade-break label styles ("gradeBreakLabelStyles": names); alignment settings
// ("alignmentSettings": "defaultRadius" of the curves put between tangents); an alignment's
// superelevation curves ("superelevationCurves": station of the point of intersection, critical stations with station, type and region
// Normal/Backward); corridors ("Corridor": name, alignment, the
// assemblies applied from a station on, each with its links: codes, side Left/Right and points
// [offset, elevation]; its sample lines by station, each with the corridor's section); subassemblies with their
// points, links and shapes; assemblies with their offset assemblies.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Newtonsoft.Json.Linq;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace Host
{
    internal static class DrawingRoads
    {
        public static void LoadVariables(JObject file)
        {
            foreach (JProperty v in ((JObject)file["systemVariables"] ?? new JObject()).Properties())
                AcadApp.SetSystemVariable(v.Name, v.Value.Type == JTokenType.Integer ? (object)(short)v.Value : ((JValue)v.Value).Value);
        }

        /// <summary>The profile grade-break label styles the drawing holds ("gradeBreakLabelStyles": names).</summary>
        public static void LoadLabelStyles(JObject file, Database db)
        {
            foreach (string name in file["gradeBreakLabelStyles"]?.Values<string>() ?? Enumerable.Empty<string>())
                Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(db).Styles.LabelStyles.ProfileLabelStyles.GradeBreakLabelStyles.Add(name);
        }

        /// <summary>The alignment settings the drawing sets ("alignmentSettings": "defaultRadius").</summary>
        public static void LoadAlignmentSettings(JObject file, Database db)
        {
            if (file["alignmentSettings"]?["defaultRadius"] != null)
                Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(db).Settings.GetSettings<Autodesk.Civil.Settings.SettingsAlignment>().DefaultRadius = (double)file["alignmentSettings"]["defaultRadius"];
        }

        public static void LoadSuperelevation(Alignment alignment, JObject o)
        {
            foreach (JObject c in o["superelevationCurves"] ?? new JArray())
            {
                var curve = new SuperelevationCurve { Name = (string)c["name"], PvStation = (double?)c["pvStation"] ?? 0 };
                foreach (JObject s in c["criticalStations"] ?? new JArray())
                {
                    // The curve's critical stations are the alignment's, one store.
                    SuperelevationCriticalStation station = alignment.SuperelevationCriticalStations.Add((double)s["station"],
                        (SuperelevationCriticalStationType)Enum.Parse(typeof(SuperelevationCriticalStationType), (string)s["type"]), SuperelevationAttainmentRegionType.None);
                    station.TransitionRegionType = (SuperelevationTransitionRegionType)Enum.Parse(typeof(SuperelevationTransitionRegionType), (string)s["region"] ?? "Normal");
                    curve.CriticalStations.Add(station);
                }
                alignment.SuperelevationCurves.Add(curve);
            }
        }

        /// <summary>A subassembly on its own ("Subassembly": name, side, origin, points with codes, offset and elevation,
        /// links with codes and point indices, shapes with codes and link indices).</summary>
        public static Entity LoadSubassembly(JObject o)
        {
            double[] origin = o["origin"]?.ToObject<double[]>() ?? new double[3];
            var sub = new Autodesk.Civil.DatabaseServices.Subassembly { Name = (string)o["name"], Origin = new Point3d(origin[0], origin[1], 0),
                Side = (SubassemblySideType)Enum.Parse(typeof(SubassemblySideType), (string)o["side"] ?? "Right") };
            foreach (JObject p in o["points"] ?? new JArray())
                sub.Points.Add(new Point { Index = sub.Points.Count, Codes = p["codes"]?.ToObject<string[]>() ?? new string[0], Offset = (double)p["offset"], Elevation = (double)p["elevation"],
                    Location = new Point3d(origin[0] + (double)p["offset"], origin[1] + (double)p["elevation"], 0) });
            foreach (JObject l in o["links"] ?? new JArray())
            {
                var link = new Link { Index = sub.Links.Count, Codes = l["codes"]?.ToObject<string[]>() ?? new string[0] };
                link.Points.AddRange(l["points"].Values<int>().Select(i => sub.Points[i]));
                sub.Links.Add(link);
            }
            foreach (JObject h in o["shapes"] ?? new JArray())
            {
                var shape = new Shape { Index = sub.Shapes.Count, Codes = h["codes"]?.ToObject<string[]>() ?? new string[0] };
                shape.Links.AddRange(h["links"].Values<int>().Select(i => sub.Links[i]));
                sub.Shapes.Add(shape);
            }
            return sub;
        }

        /// <summary>An empty assembly ("Assembly": name, location, offset assemblies with name and offset [x, y, z]).</summary>
        public static Entity LoadAssembly(JObject o)
        {
            double[] at = o["location"]?.ToObject<double[]>() ?? new double[3];
            var assembly = new Assembly { Name = (string)o["name"], Location = new Point3d(at[0], at[1], 0) };
            foreach (JObject a in o["offsetAssemblies"] ?? new JArray())
            {
                double[] offset = a["offset"].ToObject<double[]>();
                assembly.OffsetAssemblies.Add(new OffsetAssembly { Name = (string)a["name"], Offset = new Vector3d(offset[0], offset[1], offset[2]) });
            }
            return assembly;
        }

        /// <summary>A corridor along its alignment, added with its subassemblies, sample lines and sections.</summary>
        public static Entity LoadCorridor(JObject o, Database db)
        {
            Alignment alignment = db.Objects.OfType<Alignment>().First(a => a.Name == (string)o["alignment"]);
            var corridor = new Corridor { Name = (string)o["name"] };
            db.Add(corridor, db.ModelSpace);
            var baseline = new Baseline { AlignmentId = alignment.ObjectId };
            corridor.Baselines.Add(baseline);
            var sides = new Dictionary<string, Autodesk.Civil.DatabaseServices.Subassembly>();
            foreach (JObject a in o["assemblies"] ?? new JArray())
            {
                var applied = new AppliedAssembly { Station = (double)a["station"] };
                foreach (JObject l in a["links"] ?? new JArray())
                {
                    string side = (string)l["side"] ?? "Right";
                    if (!sides.ContainsKey(side))
                        db.Add(sides[side] = new Autodesk.Civil.DatabaseServices.Subassembly { Name = corridor.Name + " " + side, Side = (SubassemblySideType)Enum.Parse(typeof(SubassemblySideType), side) }, db.ModelSpace);
                    var link = new CalculatedLink { SubassemblyBelongedTo = new AppliedSubassembly { SubassemblyId = sides[side].ObjectId } };
                    link.CorridorCodes.AddRange(l["codes"].Values<string>());
                    foreach (JArray p in l["points"])
                        link.CalculatedPoints.Add(new CalculatedPoint { StationOffsetElevationToBaseline = new Point3d(applied.Station, (double)p[0], (double)p[1]) });
                    applied.Links.Add(link);
                }
                baseline.AppliedAssemblies.Add(applied);
            }
            var group = new SampleLineGroup { Name = corridor.Name, ParentAlignmentId = alignment.ObjectId };
            db.Add(group, null);
            foreach (double station in o["sampleLines"]?.Values<double>() ?? Enumerable.Empty<double>())
            {
                var line = new SampleLine { Name = "SL " + station, Station = station, GroupId = group.ObjectId };
                db.Add(line, db.ModelSpace);
                db.Add(new CorridorSection { Name = corridor.Name + " " + station, CorridorId = corridor.ObjectId, Station = station, SourceType = SectionSourceType.Corridor }, line);
            }
            return corridor;
        }
    }
}
