// The drawing file's parts that the road checks read (see Drawing.cs for the rest): system
// variables ("systemVariables": name -> value, whole numbers kept as 16-bit integers as the host
// keeps them); profile grade-break label styles ("gradeBreakLabelStyles": names); an alignment's
// superelevation curves ("superelevationCurves": critical stations with station, type and region
// Normal/Backward); corridors ("Corridor": name, alignment, the
// assemblies applied from a station on, each with its links: codes, side Left/Right and points
// [offset, elevation]; its sample lines by station, each with the corridor's section).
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

        public static void LoadSuperelevation(Alignment alignment, JObject o)
        {
            foreach (JObject c in o["superelevationCurves"] ?? new JArray())
            {
                var curve = new SuperelevationCurve { Name = (string)c["name"] };
                foreach (JObject s in c["criticalStations"] ?? new JArray())
                    curve.CriticalStations.Add(new SuperelevationCriticalStation
                    {
                        Station = (double)s["station"],
                        StationType = (SuperelevationCriticalStationType)Enum.Parse(typeof(SuperelevationCriticalStationType), (string)s["type"]),
                        TransitionRegionType = (SuperelevationTransitionRegionType)Enum.Parse(typeof(SuperelevationTransitionRegionType), (string)s["region"] ?? "Normal")
                    });
                alignment.SuperelevationCurves.Add(curve);
            }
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
