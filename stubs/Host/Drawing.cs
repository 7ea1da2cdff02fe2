// The drawing file of the host program: plain JSON read into the stand-in database, and written
// back from it, so that what a command changed can be read. Objects: alignments (start station,
// point and direction in degrees; entities with their sub-entities: lines by length, arcs by
// radius and length, clothoids by length and radii, "clockwise" for right-hand curves; design
// speeds; cant curves with critical stations (rise of the left and right rail), track width and pivot; cross
// slopes [station, slope]; station equations; an offset
// alignment's parent ("offsetOf") and "nominalOffset"; the design criteria
// file, a path from the host program's folder; XData), profiles (points of vertical intersection
// with optional vertical curves), tables, arcs (centre x, y, z, radius, angles in degrees), lines,
// points, text, multi-line text, attribute definitions, hatches (loops of [x, y, bulge]), surfaces and sites (by name) and
// section views (name, sample line "SL <station>", origin, offset and elevation ranges), each in
// model space or in the block it names; "layers" and "blocks" made before the objects; "plotStyleMode"
// false for plot styles by name (named plot styles and paper-space layouts: Drawing.Plot.cs); "productVersion" is the host version the drawing
// is opened with; "map" is the map of layers and their GIS features (stubs/Cad/Gis/Map.cs). The host command LIST prints every object with
// what the stand-in computes for it. Civil 3D styles: see Drawing.Styles.cs; surface triangles, parcels,
// networks and profile views: Drawing.Land.cs; solids and surfaces written back: Drawing.Tin.cs; property sets: Drawing.PropertySets.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace Host
{
    /// <summary>
    /// Reads the host's JSON drawing file into a Database and writes parts of it back. Load applies
    /// the product version, system variables, styles, plot settings, registered applications, table
    /// styles, layers and blocks before any object, so that objects can name them. It then builds
    /// each object by its "type" and sets its layer, handle, owner block, style, linetype and
    /// XData, and afterwards runs the network, take-off and property-set loaders. Save writes back
    /// only alignments, profiles, tables, solids and surfaces. List prints each entity, layer and
    /// layout by reflection through Dump and Format, filtered by name or type.
    /// </summary>
    internal static class Drawing
    {
        public static Database Load(string path)
        {
            var db = new Database();
            JObject file = JObject.Parse(File.ReadAllText(path));
            if (file["productVersion"] != null)
                Autodesk.Aec.ProductInformation.VersionIdAsDouble = (double)file["productVersion"];
            DrawingRoads.LoadVariables(file);
            DrawingRoads.LoadLabelStyles(file, db);
            DrawingRoads.LoadAlignmentSettings(file, db);
            DrawingStyles.Load(file, db);
            DrawingLand.LoadClassifications(file, db);
            DrawingLand.LoadPartsLists(file, db);
            db.PlotStyleMode = (bool?)file["plotStyleMode"] ?? true;
            DrawingPlot.Load(file, db);
            foreach (string app in file["regApps"]?.Values<string>() ?? Enumerable.Empty<string>())
                db.RegAppTable.Add(new RegAppTableRecord { Name = app });
            foreach (string style in file["tableStyles"]?.Values<string>() ?? Enumerable.Empty<string>())
            {
                var styles = (DBDictionary)db.TableStyleDictionaryId.Object;
                if (!styles.Contains(style))
                    db.Add(new TableStyle { Name = style }, styles);
            }
            foreach (JObject l in file["layers"] ?? new JArray())
                db.Add(new LayerTableRecord { Name = (string)l["name"], Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, (short)Num(l, "color", 7)) }, db.LayerTableId.Object);
            foreach (string block in file["blocks"]?.Values<string>() ?? Enumerable.Empty<string>())
                db.Add(new BlockTableRecord { Name = block }, db.BlockTableId.Object);
            if (file["map"] is JObject map)
                Autodesk.Gis.Map.Platform.AcMapMap.Load(map);
            foreach (JObject o in file["objects"] ?? new JArray())
            {
                Entity entity;
                switch ((string)o["type"])
                {
                    case "Alignment": entity = LoadAlignment(o); break;
                    case "Profile": entity = LoadProfile(o, db); break;
                    case "Table": entity = LoadTable(o, db); break;
                    case "Corridor": DrawingRoads.LoadCorridor(o, db); continue;
                    case "Subassembly": entity = DrawingRoads.LoadSubassembly(o); break;
                    case "Assembly": entity = DrawingRoads.LoadAssembly(o); break;
                    case "Arc": entity = new Arc(new Point3d(Num(o["center"], "x"), Num(o["center"], "y"), Num(o["center"], "z")), Num(o, "radius"), Num(o, "startAngle") * Math.PI / 180, Num(o, "endAngle") * Math.PI / 180); break;
                    case "Line": entity = new Line(P(o["start"]), P(o["end"])); break;
                    case "Point": entity = new DBPoint(P(o["position"])); break;
                    case "Text": entity = new DBText { Position = P(o["position"]), TextString = (string)o["text"], Height = Num(o, "height", 2.5), Rotation = Num(o, "rotation") * Math.PI / 180 }; break;
                    case "MText": entity = new MText { Location = P(o["location"]), Contents = (string)o["text"], TextHeight = Num(o, "height", 2.5), Rotation = Num(o, "rotation") * Math.PI / 180 }; break;
                    case "AttributeDefinition": entity = new AttributeDefinition { Position = P(o["position"]), Tag = (string)o["tag"], TextString = (string)o["text"] ?? "", Constant = (bool?)o["constant"] ?? false }; break;
                    case "Hatch": entity = LoadHatch(o); break;
                    case "Surface": var tin = new TinSurface { Name = (string)o["name"] }; tin.Triangles.AddRange((o["triangles"] ?? new JArray()).Select(t => t.Select(P).ToArray())); entity = tin; break;
                    case "Parcel": entity = DrawingLand.LoadParcel(o, db); break;
                    case "Solid3d": entity = DrawingTin.LoadSolid(o); break;
                    case "ProfileView": entity = DrawingLand.LoadProfileView(o, db); break;
                    case "Pipe": entity = DrawingLand.LoadPipe(o, db); break;
                    case "PressurePipe": entity = DrawingLand.LoadPressurePipe(o, db); break;
                    case "PressureFitting": entity = DrawingLand.LoadFitting(o, db); break;
                    case "Structure": entity = DrawingLand.LoadStructure(o, db); break;
                    case "Network": db.Add(new Network { Name = (string)o["name"] }, null, o["handle"] == null ? 0 : long.Parse((string)o["handle"], NumberStyles.HexNumber)); continue;
                    case "Site": db.Add(new Site { Name = (string)o["name"] }, null, o["handle"] == null ? 0 : long.Parse((string)o["handle"], NumberStyles.HexNumber)); continue;
                    case "SectionView": entity = new SectionView { Name = (string)o["name"], SampleLineId = db.Objects.OfType<SampleLine>().First(l => l.Name == (string)o["sampleLine"]).ObjectId, Origin = P(o["origin"]),
                        OffsetLeft = Num(o, "offsetLeft", -10), OffsetRight = Num(o, "offsetRight", 10), ElevationMin = Num(o, "elevationMin"), ElevationMax = Num(o, "elevationMax", 10) }; break;
                    default: throw new InvalidDataException("Unknown object type " + o["type"]);
                }
                entity.Layer = (string)o["layer"] ?? "0";
                long handle = o["handle"] == null ? 0 : long.Parse((string)o["handle"], NumberStyles.HexNumber);
                db.Add(entity, o["block"] == null ? db.ModelSpace : ((BlockTable)db.BlockTableId.Object)[(string)o["block"]].Object, handle);
                if (entity is Autodesk.Civil.DatabaseServices.Assembly assembly)
                    assembly.OffsetAssemblies.ForEach(a => a.AssemblyId = assembly.ObjectId);
                if (o["offsetOf"] != null)
                    ((Alignment)entity).OffsetAlignmentInfo = new OffsetAlignmentInfo { ParentAlignmentId = db.Objects.OfType<Alignment>().First(a => a.Name == (string)o["offsetOf"]).ObjectId, NominalOffset = Num(o, "nominalOffset") };
                if (o["style"] != null)
                    DrawingStyles.SetStyle((Autodesk.Civil.DatabaseServices.Entity)entity, (string)o["style"]);
                if (o["linetype"] != null)
                    entity.Linetype = (string)o["linetype"];
                entity.LinetypeScale = Num(o, "linetypeScale", 1);
                foreach (JProperty group in ((JObject)o["xdata"] ?? new JObject()).Properties())
                {
                    if (!db.RegAppTable.Has(group.Name))
                        db.RegAppTable.Add(new RegAppTableRecord { Name = group.Name });
                    var values = new List<TypedValue> { new TypedValue((int)DxfCode.ExtendedDataRegAppName, group.Name) };
                    values.AddRange(group.Value.Select(v => new TypedValue((int)v[0], ((JValue)v[1]).Value)));
                    entity.XData = new ResultBuffer(values.ToArray());
                }
            }
            DrawingLand.Connect(db);
            DrawingQto.Load(file, db);
            DrawingPropertySets.Load(file, db);
            return db;
        }

        private static double Num(JToken o, string name, double otherwise = 0) => o[name] == null ? otherwise : (double)o[name];
        internal static Point3d P(JToken xyz) => new Point3d((double)xyz[0], (double)xyz[1], xyz.Count() > 2 ? (double)xyz[2] : 0);

        /// <summary>A hatch: pattern, scale, angle in degrees and loops, each a list of [x, y] or [x, y, bulge].</summary>
        private static Hatch LoadHatch(JObject o)
        {
            var hatch = new Hatch { PatternScale = Num(o, "scale", 1), PatternAngle = Num(o, "angle") * Math.PI / 180 };
            hatch.SetHatchPattern(HatchPatternType.PreDefined, (string)o["pattern"] ?? "SOLID");
            foreach (JArray loop in o["loops"] ?? new JArray())
            {
                var points = new Point2dCollection();
                var bulges = new DoubleCollection();
                foreach (JArray v in loop)
                {
                    points.Add(new Point2d((double)v[0], (double)v[1]));
                    bulges.Add(v.Count > 2 ? (double)v[2] : 0);
                }
                hatch.AppendLoop(HatchLoopTypes.External, points, bulges);
            }
            return hatch;
        }

        private static Alignment LoadAlignment(JObject o)
        {
            var alignment = new Alignment { Name = (string)o["name"], Description = (string)o["description"] };
            double[] start = o["start"]?.ToObject<double[]>() ?? new double[2];
            foreach (JObject e in o["entities"] ?? new JArray())
            {
                bool clockwise = (bool?)e["clockwise"] ?? false;
                List<AlignmentSubEntity> subs = (e["subEntities"] ?? new JArray { e }).Select(s => LoadSubEntity((JObject)s, (bool?)s["clockwise"] ?? clockwise)).ToList();
                switch ((string)e["type"])
                {
                    case "Line": alignment.AddEntity(new AlignmentLine((AlignmentSubEntityLine)subs[0])); break;
                    case "Arc": alignment.AddEntity(new AlignmentArc((AlignmentSubEntityArc)subs[0])); break;
                    case "Spiral": alignment.AddEntity(new AlignmentSpiral((AlignmentSubEntitySpiral)subs[0])); break;
                    case "SpiralCurveSpiral": case "SpiralCurve": case "CurveSpiral": alignment.AddEntity(new AlignmentSCS(subs)); break;
                    case "SpiralLineSpiral": case "SpiralLine": case "LineSpiral": alignment.AddEntity(new AlignmentSTS(subs)); break;
                    case "SpiralCurveSpiralCurveSpiral": alignment.AddEntity(new AlignmentSCSCS(subs)); break;
                    case "SpiralCurveSpiralSpiralCurveSpiral": alignment.AddEntity(new AlignmentSCSSCS(subs)); break;
                    default: throw new InvalidDataException("Unknown alignment entity " + e["type"]);
                }
            }
            alignment.SetStart(Num(o, "startStation"), new Point2d(start[0], start[1]), Num(o, "direction") * Math.PI / 180);
            foreach (JObject s in o["designSpeeds"] ?? new JArray())
                alignment.DesignSpeeds.Add(Num(s, "station"), Num(s, "value")).Comment = (string)s["comment"];
            if (o["criteriaFileName"] != null)
                alignment.CriteriaFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, (string)o["criteriaFileName"]);
            DrawingRoads.LoadSuperelevation(alignment, o);
            foreach (JArray c in o["crossSlopes"] ?? new JArray())
                alignment.CrossSlopes[(double)c[0]] = (double)c[1];
            alignment.TrackWidth = Num(o, "trackWidth");
            alignment.Pivot = (RailAlignmentPivotType)Enum.Parse(typeof(RailAlignmentPivotType), (string)o["pivot"] ?? "Center");
            foreach (JObject q in o["stationEquations"] ?? new JArray())
                alignment.StationEquations.Add(new StationEquation { RawStationBack = Num(q, "rawStationBack"), StationBack = Num(q, "stationBack"), StationAhead = Num(q, "stationAhead"),
                    EquationType = (string)q["type"] == "Decreasing" ? StationEquationType.Decreasing : StationEquationType.Increasing });
            foreach (JObject c in o["cantCurves"] ?? new JArray())
            {
                var curve = new CANTCurve { StartStation = Num(c, "startStation"), EndStation = Num(c, "endStation") };
                foreach (JObject s in c["criticalStations"] ?? new JArray())
                    curve.Stations.Add(new CANTCriticalStation { Station = Num(s, "station"), StationType = (CANTCriticalStationType)Enum.Parse(typeof(CANTCriticalStationType), (string)s["type"]), AppliedCANT = Num(s, "appliedCANT"),
                        LeftRailElevationDifference = Num(s, "leftRail"), RightRailElevationDifference = Num(s, "rightRail") });
                alignment.CantCurveList.Add(curve);
            }
            return alignment;
        }

        private static AlignmentSubEntity LoadSubEntity(JObject s, bool clockwise)
        {
            switch ((string)s["type"])
            {
                case "Line": return new AlignmentSubEntityLine { Length = Num(s, "length") };
                case "Arc": var arc = new AlignmentSubEntityArc { Clockwise = clockwise, Radius = Num(s, "radius") }; arc.Length = Num(s, "length"); return arc;
                case "Spiral":
                    return new AlignmentSubEntitySpiral
                    {
                        Clockwise = clockwise, Length = Num(s, "length"),
                        RadiusIn = Num(s, "radiusIn", double.PositiveInfinity), RadiusOut = Num(s, "radiusOut", double.PositiveInfinity)
                    };
                default: throw new InvalidDataException("Unknown sub-entity " + s["type"]);
            }
        }

        private static Profile LoadProfile(JObject o, Database db)
        {
            var profile = new Profile { Name = (string)o["name"] };
            string alignment = (string)o["alignment"];
            profile.AlignmentId = db.Objects.OfType<Alignment>().FirstOrDefault(a => a.Name == alignment)?.ObjectId ?? ObjectId.Null;
            foreach (JObject p in o["pvis"] ?? new JArray())
            {
                profile.Pvis.Add(new ProfilePVI
                {
                    Station = Num(p, "station"), Elevation = Num(p, "elevation"),
                    CurveType = p["curve"] == null ? (ProfileEntityType?)null : (ProfileEntityType)Enum.Parse(typeof(ProfileEntityType), (string)p["curve"]),
                    Radius = Num(p, "radius"), Length1 = Num(p, "length", Num(p, "length1")), Length2 = Num(p, "length2")
                });
            }
            profile.Layout();
            return profile;
        }

        private static Table LoadTable(JObject o, Database db)
        {
            var table = new Table();
            string[][] cells = o["cells"]?.ToObject<string[][]>() ?? new string[0][];
            table.SetSize(cells.Length, cells.Length == 0 ? 0 : cells.Max(r => r.Length));
            for (int r = 0; r < cells.Length; r++)
                for (int c = 0; c < cells[r].Length; c++)
                    table[r, c].TextString = cells[r][c];
            double[] position = o["position"]?.ToObject<double[]>() ?? new double[3];
            table.Position = new Point3d(position[0], position[1], position.Length > 2 ? position[2] : 0);
            var styles = (DBDictionary)db.TableStyleDictionaryId.Object;
            string style = (string)o["style"];
            if (style != null && styles.Contains(style))
                table.TableStyle = styles.GetAt(style);
            return table;
        }

        public static void Save(Database db, string path)
        {
            var objects = new JArray();
            foreach (Entity entity in db.Objects.OfType<Entity>())
            {
                JObject o = entity is Alignment a ? SaveAlignment(a) : entity is Profile p ? SaveProfile(p) : entity is Table t ? SaveTable(t) : DrawingTin.Save(entity);
                if (o == null)
                    continue;
                o.AddFirst(new JProperty("handle", entity.Handle.ToString()));
                o["layer"] = entity.Layer;
                if (entity is Autodesk.Civil.DatabaseServices.Entity civil && civil.StyleId.IsValid)
                    o["style"] = civil.StyleName;
                if (entity.XDataGroups.Count > 0)
                    o["xdata"] = new JObject(entity.XDataGroups.Select(g => new JProperty(g.Key, new JArray(g.Value.Select(v => new JArray(v.TypeCode, v.Value))))));
                objects.Add(o);
            }
            var file = new JObject
            {
                ["regApps"] = new JArray(db.RegAppTable.Select(id => ((RegAppTableRecord)id.Object).Name)),
                ["tableStyles"] = new JArray(((DBDictionary)db.TableStyleDictionaryId.Object).Select(s => s.Key)),
                ["civilStyles"] = DrawingStyles.Save(db),
                ["objects"] = objects
            };
            File.WriteAllText(path, file.ToString(Formatting.Indented));
        }

        private static JObject SaveAlignment(Alignment a)
        {
            var o = new JObject
            {
                ["type"] = "Alignment", ["name"] = a.Name, ["startStation"] = a.StartingStation,
                ["start"] = new JArray(a.StartPointOfChain.X, a.StartPointOfChain.Y), ["direction"] = a.StartDirectionOfChain * 180 / Math.PI,
                ["entities"] = new JArray(a.EntityList.Select(e => new JObject
                {
                    ["type"] = e.EntityType.ToString(),
                    ["subEntities"] = new JArray(e.Subs.Select(SaveSubEntity))
                })),
                ["designSpeeds"] = new JArray(a.DesignSpeeds.Select(s => new JObject { ["station"] = s.Station, ["value"] = s.Value, ["comment"] = s.Comment })),
                ["cantCurves"] = new JArray(a.CantCurveList.Select(c => new JObject
                {
                    ["startStation"] = c.StartStation, ["endStation"] = c.EndStation,
                    ["criticalStations"] = new JArray(c.CANTCriticalStations.Select(s => new JObject { ["station"] = s.Station, ["type"] = s.StationType.ToString(), ["appliedCANT"] = s.AppliedCANT }))
                }))
            };
            if (a.Description != null)
                o["description"] = a.Description;
            if (a.CriteriaFileName != null)
                o["criteriaFileName"] = a.CriteriaFileName;
            if (a.CrossSlopes.Count > 0)
                o["crossSlopes"] = new JArray(a.CrossSlopes.Select(c => new JArray(c.Key, c.Value)));
            return o;
        }

        private static JObject SaveSubEntity(AlignmentSubEntity s)
        {
            var o = new JObject { ["type"] = s.SubEntityType.ToString(), ["length"] = s.Length };
            if (s is AlignmentSubEntityArc arc)
            {
                o["radius"] = arc.Radius;
                o["clockwise"] = arc.Clockwise;
            }
            if (s is AlignmentSubEntitySpiral spiral)
            {
                if (!double.IsInfinity(spiral.RadiusIn)) o["radiusIn"] = spiral.RadiusIn;
                if (!double.IsInfinity(spiral.RadiusOut)) o["radiusOut"] = spiral.RadiusOut;
                o["clockwise"] = spiral.Clockwise;
            }
            return o;
        }

        private static JObject SaveProfile(Profile p) => new JObject
        {
            ["type"] = "Profile", ["name"] = p.Name, ["alignment"] = (p.AlignmentId.IsNull ? null : (p.AlignmentId.Object as Alignment)?.Name),
            ["pvis"] = new JArray(p.Pvis.Select(v =>
            {
                var o = new JObject { ["station"] = v.Station, ["elevation"] = v.Elevation };
                if (v.CurveType == ProfileEntityType.Circular) { o["curve"] = "Circular"; o["radius"] = v.Radius; }
                if (v.CurveType == ProfileEntityType.ParabolaSymmetric) { o["curve"] = "ParabolaSymmetric"; o["length"] = v.Length1; }
                if (v.CurveType == ProfileEntityType.ParabolaAsymmetric) { o["curve"] = "ParabolaAsymmetric"; o["length1"] = v.Length1; o["length2"] = v.Length2; }
                return o;
            }))
        };

        private static JObject SaveTable(Table t) => new JObject
        {
            ["type"] = "Table", ["style"] = (t.TableStyle.Object as TableStyle)?.Name,
            ["position"] = new JArray(t.Position.X, t.Position.Y, t.Position.Z),
            ["cells"] = new JArray(Enumerable.Range(0, t.Rows.Count).Select(r => new JArray(Enumerable.Range(0, t.Columns.Count).Select(c => t[r, c].TextString)))),
            ["merged"] = new JArray(t.Merged.Select(m => new JArray(m.TopRow, m.LeftColumn, m.BottomRow, m.RightColumn)))
        };

        /// <summary>Prints every object of the drawing with its properties, what they hold and its XData.</summary>
        public static void List(Database db, string filter)
        {
            foreach (DBObject entity in db.Objects.Where(o => o is Entity || o is LayerTableRecord || o is Layout))
            {
                string name = entity.GetType().GetProperty("Name")?.GetValue(entity) as string;
                if (filter.Length > 0 && !string.Equals(filter, name, StringComparison.OrdinalIgnoreCase) && !string.Equals(filter, entity.GetType().Name, StringComparison.OrdinalIgnoreCase))
                    continue;
                Console.WriteLine(entity.GetType().Name + " handle " + entity.Handle + (entity.OwnerId.Object is BlockTableRecord block && block.Name != BlockTableRecord.ModelSpace ? " in block " + block.Name : ""));
                Dump(entity, "  ");
                foreach (var group in entity.XDataGroups)
                    Console.WriteLine("  XData " + group.Key + ": " + string.Join(" | ", group.Value.Select(v => v.TypeCode + "=" + v.Value)));
            }
        }

        private static readonly string[] Skipped = { "Database", "ObjectId", "Id", "OwnerId", "Handle", "IsErased", "XData", "Cells", "CANTCriticalStaitons", "Columns", "Rows", "GeometricExtents", "BaseCurve", "IsPlanar", "AcadObject" };

        private static void Dump(object o, string indent)
        {
            foreach (PropertyInfo p in o.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.GetIndexParameters().Length == 0 && !Skipped.Contains(p.Name)))
            {
                object value = p.GetValue(o);
                if (value is IEnumerable items && !(value is string))
                {
                    Console.WriteLine(indent + p.Name + ":");
                    foreach (object item in items)
                    {
                        Console.WriteLine(indent + "  - " + item.GetType().Name);
                        Dump(item, indent + "    ");
                    }
                }
                else if (value is MText part)
                {
                    Console.WriteLine(indent + p.Name + ": " + part.GetType().Name);
                    Dump(part, indent + "  ");
                }
                else if (value != null && !(value is AlignmentSubEntity))
                    Console.WriteLine(indent + p.Name + " = " + Format(value));
            }
            if (o is AlignmentEntity entity && entity.SubEntityCount > 1)
            {
                Console.WriteLine(indent + "SubEntities:");
                foreach (AlignmentSubEntity sub in entity.Subs)
                {
                    Console.WriteLine(indent + "  - " + sub.GetType().Name);
                    Dump(sub, indent + "    ");
                }
            }
            if (o is Polyline polyline)
                Console.WriteLine(indent + "Vertices: " + string.Join(" ", Enumerable.Range(0, polyline.NumberOfVertices).Select(i => polyline.GetPoint3dAt(i) + (polyline.GetBulgeAt(i) == 0 ? "" : Format(polyline.GetBulgeAt(i))))));
            if (o is FeatureLine featureLine)
                Console.WriteLine(indent + "Points: " + string.Join(" ", featureLine.GetPoints(FeatureLinePointType.AllPoints)));
            if (o is Parcel parcel)
                Console.WriteLine(indent + "User-defined: " + string.Join(", ", parcel.UserDefinedValues.Select(v => v.Key + " = " + Format(v.Value))));
            if (o is Polyline3d polyline3d)
                Console.WriteLine(indent + "Vertices: " + string.Join(" ", polyline3d.Vertices.Select(v => v.Position)));
            if (o is Hatch hatch)
                for (int i = 0; i < hatch.NumberOfLoops; i++)
                    Console.WriteLine(indent + "Loop " + i + ": " + string.Join(" ", hatch.GetLoopAt(i).Polyline.Select(v => v.Vertex + (v.Bulge == 0 ? "" : Format(v.Bulge)))));
            if (o is MLeader leader)
            {
                foreach (List<Point3d> line in leader.LeaderLines)
                    Console.WriteLine(indent + "Leader line: " + string.Join(" ", line));
                foreach (AttributeReference attribute in leader.Attributes)
                    Console.WriteLine(indent + "Attribute " + attribute.Tag + " = " + attribute.TextString + " at " + attribute.Position);
            }
            if (o is Table table)
            {
                Console.WriteLine(indent + "Column widths: " + string.Join(" | ", table.Columns.Select(c => Format(c.Width))) + "; row heights: " + string.Join(" | ", table.Rows.Select(r => Format(r.Height))));
                for (int r = 0; r < table.Rows.Count; r++)
                {
                    Console.WriteLine(indent + "Row " + r + ": " + string.Join(" | ", Enumerable.Range(0, table.Columns.Count).Select(c => table[r, c].TextString)));
                    for (int c = 0; c < table.Columns.Count; c++)
                    {
                        Cell cell = table[r, c];
                        if (cell.Alignment != CellAlignment.TopLeft || cell.ContentColor != null || cell.BackgroundColor != null || cell.Borders.Top.Color != null)
                            Console.WriteLine(indent + "  Cell " + c + ": " + cell.Alignment + ", content " + cell.ContentColor + ", background " + cell.BackgroundColor
                                + string.Concat(new[] { ("top", cell.Borders.Top), ("bottom", cell.Borders.Bottom), ("left", cell.Borders.Left), ("right", cell.Borders.Right) }
                                    .Select(b => ", " + b.Item1 + " " + b.Item2.Color + " " + b.Item2.LineWeight + " " + b.Item2.LineStyle + (b.Item2.IsVisible ? "" : " hidden"))));
                    }
                }
            }
        }

        private static string Format(object value) =>
            value is double d ? d.ToString("0.######", CultureInfo.InvariantCulture)
            : value is ObjectId id ? (id.IsNull ? "null" : id.Handle.ToString())
            : value is Enum e ? e + " (" + Convert.ToInt32(e) + ")"
            : Convert.ToString(value, CultureInfo.InvariantCulture);
    }
}
