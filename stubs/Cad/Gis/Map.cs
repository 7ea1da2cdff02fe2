// Stand-in for Map 3D's current map (Autodesk.Gis.Map.Platform and the names beside it) and for
// MapGuide's feature service (OSGeo.MapGuide): the drawing's map ("map": name, coordinate system
// code, layers each over a feature source and class whose GeoJSON features the drawing gives).
// Selections evaluate FDO filter text (comparisons, LIKE, IS NULL joined by AND/OR/NOT, and a
// spatial test, or the test of envelopes, against a GeomFromText polygon) over those features; the GeoJSON writer hands the
// feature on to Newtonsoft.Json, reprojected by the transform it is given.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using OSGeo.MapGuide;

namespace Autodesk.Gis.Map.Platform
{
    public class AcMapMap
    {
        private static AcMapMap current;
        private readonly List<MgLayerBase> layers = new List<MgLayerBase>();
        private string srs;

        public string Name { get; private set; }

        /// <summary>The map of the open drawing; a drawing without one has none.</summary>
        public static AcMapMap GetCurrentMap() => current ?? throw new MgInvalidOperationException("No map is open");

        /// <summary>The map's coordinate system as WKT.</summary>
        public string GetMapSRS() => srs;

        public IList<MgLayerBase> GetLayers() => layers;

        /// <summary>The drawing's "map" part: name, coordinateSystem, layers (name, featureSource, featureClass, geometry, coordinateSystem, features).</summary>
        internal static void Load(JObject map)
        {
            var dictionary = new MgCoordinateSystemFactory().GetCatalog().GetCoordinateSystemDictionary();
            string Wkt(JToken code) => code == null ? "" : dictionary.GetCoordinateSystem((string)code).ToWkt();
            current = new AcMapMap { Name = (string)map["name"], srs = Wkt(map["coordinateSystem"]) };
            MgFeatureService.Sources.Clear();
            foreach (JObject l in map["layers"] ?? new JArray())
            {
                var layer = new MgLayerBase((string)l["name"], (string)l["featureSource"], (string)l["featureClass"], (string)l["geometry"] ?? "Geometry");
                MgFeatureService.Sources[(string)l["featureSource"]] = (Wkt(l["coordinateSystem"] ?? map["coordinateSystem"]), layer);
                layer.Features.AddRange((l["features"] ?? new JArray()).Cast<JObject>());
                current.layers.Add(layer);
            }
        }
    }

    public static class AcMapServiceFactory
    {
        /// <summary>
        /// Only the feature service is built in this stub; every other service type gives null,
        /// whereas Map 3D's factory also hands out its other MapGuide services, such as the
        /// resource service.
        /// </summary>
        public static MgService GetService(int serviceType) => serviceType == MgServiceType.FeatureService ? new MgFeatureService() : null;
    }

    public static class AcMapFeatureEntityService
    {
        /// <summary>The map features among the selected entities: the stand-in's features are not drawing entities, so none.</summary>
        public static MgSelectionBase GetSelection(AutoCAD.EditorInput.SelectionSet selection) => new MgSelectionBase();
    }
}

namespace Autodesk.Gis.Map.Platform.Interop { internal static class NamespaceMarker { } }

namespace Autodesk.Gis.Map.Project
{
    /// <summary>
    /// Empty in this stub, whereas Map 3D's project model carries the active project's drawings,
    /// settings and projection; here it only lets the code reach an active project.
    /// </summary>
    public class ProjectModel { }
}

namespace Autodesk.Gis.Map
{
    public class HostMapApplicationServices
    {
        public static HostMapApplicationServices Application { get; } = new HostMapApplicationServices();
        public Project.ProjectModel ActiveProject { get; } = new Project.ProjectModel();
    }
}

namespace OSGeo.MapGuide
{
    public class MgInvalidOperationException : SystemException { public MgInvalidOperationException(string message) : base(message) { } }
    public class MgInvalidArgumentException : SystemException { public MgInvalidArgumentException(string message) : base(message) { } }

    public static class MgServiceType { public const int FeatureService = 2; }

    /// <summary>Property type codes, as the feature reader reports them.</summary>
    public static class MgPropertyType
    {
        public const int Null = 0, Boolean = 1, Byte = 2, DateTime = 3, Single = 4, Double = 5, Int16 = 6, Int32 = 7, Int64 = 8,
            String = 9, Blob = 10, Clob = 11, Feature = 12, Geometry = 13, Raster = 14, Decimal = 15;
    }

    public class MgService { }

    public class MgResourceIdentifier
    {
        /// <summary>
        /// This stub keeps any text as the identifier unchecked, unlike MapGuide, which throws when
        /// the text is not a well-formed resource identifier.
        /// </summary>
        public MgResourceIdentifier(string resource) { Resource = resource; }
        internal string Resource { get; }
        /// <summary>The resource's name: its last path part without the type.</summary>
        public string Name => Regex.Replace(Resource.Substring(Resource.LastIndexOf('/') + 1), @"\.[^.]*$", "");
    }

    public class MgFeatureQueryOptions
    {
        internal string Filter { get; private set; } = "";
        public void SetFilter(string filter) => Filter = filter ?? "";
    }

    public class MgClassDefinition
    {
        internal MgClassDefinition(string name) { Name = name; }
        public string Name { get; }
    }

    public class MgLayerBase
    {
        internal MgLayerBase(string name, string source, string className, string geometry)
        {
            Name = name; source_ = source; FeatureClassName = className; geometry_ = geometry;
        }
        private readonly string source_, geometry_;
        internal List<JObject> Features { get; } = new List<JObject>();

        public string Name { get; }
        public string FeatureClassName { get; }
        public string GetFeatureSourceId() => source_;
        public string GetFeatureClassName() => FeatureClassName;
        public string GetFeatureGeometryName() => geometry_;

        /// <summary>The layer's features that pass the filter, in the feature source's coordinates.</summary>
        public MgFeatureReader SelectFeatures(MgFeatureQueryOptions options) => new MgFeatureReader(this, Features, options.Filter);
    }

    public class MgFeatureService : MgService
    {
        /// <summary>The feature sources of the open map by id: their coordinate system (WKT) and the layer over them.</summary>
        internal static readonly Dictionary<string, (string Wkt, MgLayerBase Layer)> Sources = new Dictionary<string, (string, MgLayerBase)>();

        /// <summary>
        /// The activeOnly argument is ignored here, and a source gives at most its one coordinate
        /// system, whereas MapGuide can report several spatial contexts and filters by the flag.
        /// </summary>
        public MgSpatialContextReader GetSpatialContexts(MgResourceIdentifier resource, bool activeOnly) =>
            new MgSpatialContextReader(Sources.TryGetValue(resource.Resource, out var s) ? new[] { s.Wkt } : new string[0]);

        /// <summary>The class's features whose geometry, reprojected into the coordinate system (WKT) when one is given, passes the filter; read as stored.</summary>
        public MgFeatureReader SelectFeatures(MgResourceIdentifier resource, string className, MgFeatureQueryOptions options, string coordinateSystem)
        {
            if (!Sources.TryGetValue(resource.Resource, out var s) || s.Layer.FeatureClassName != className)
                throw new MgInvalidArgumentException("No feature class " + className + " in " + resource.Resource);
            Func<JObject, JObject> view = f => f;
            if (!string.IsNullOrEmpty(coordinateSystem) && !string.IsNullOrEmpty(s.Wkt))
            {
                var factory = new MgCoordinateSystemFactory();
                var transform = factory.GetTransform(factory.Create(s.Wkt), factory.Create(coordinateSystem));
                view = f => MgGeoJsonWriter.Reproject(f, transform);
            }
            // The reprojected view serves only to test the filter, so the rows come back in the
            // source's own coordinates; MapGuide instead returns the geometries transformed into
            // the requested coordinate system.
            return new MgFeatureReader(s.Layer, s.Layer.Features, options.Filter, view);
        }
    }

    public class MgSpatialContextReader
    {
        private readonly string[] wkts;
        private int at = -1;
        internal MgSpatialContextReader(string[] wkts) { this.wkts = wkts; }
        public bool ReadNext() => ++at < wkts.Length;
        public string GetCoordinateSystemWkt() => wkts[at];
    }

    public class MgFeatureReader
    {
        private readonly List<JObject> rows;
        private readonly MgLayerBase layer;
        private int at = -1;

        internal MgFeatureReader(MgLayerBase layer, IEnumerable<JObject> features, string filter, Func<JObject, JObject> view = null)
        {
            this.layer = layer;
            var test = FdoFilter.Parse(filter, layer.GetFeatureGeometryName());
            rows = features.Where(f => test(view == null ? f : view(f))).ToList();
        }

        internal JObject Current => rows[at];
        public bool ReadNext() => ++at < rows.Count;
        /// <summary>
        /// Does nothing in this stub, unlike MapGuide, where closing releases the reader and its
        /// connection.
        /// </summary>
        public void Close() { }
        public MgClassDefinition GetClassDefinition() => new MgClassDefinition(layer.FeatureClassName);

        /// <summary>The type of a property of the current feature, from its value.</summary>
        public int GetPropertyType(string name)
        {
            if (name == layer.GetFeatureGeometryName())
                return MgPropertyType.Geometry;
            JToken value = Current["properties"]?[name] ?? throw new MgInvalidArgumentException("No property " + name);
            // The type is guessed from the current feature's JSON value, so one property can
            // report Int32 on one feature and Int64, Null or String on another; MapGuide reports
            // the type declared in the class definition.
            switch (value.Type)
            {
                case JTokenType.Integer: return (long)value >= int.MinValue && (long)value <= int.MaxValue ? MgPropertyType.Int32 : MgPropertyType.Int64;
                case JTokenType.Float: return MgPropertyType.Double;
                case JTokenType.Boolean: return MgPropertyType.Boolean;
                case JTokenType.Date: return MgPropertyType.DateTime;
                case JTokenType.Null: return MgPropertyType.Null;
                default: return MgPropertyType.String;
            }
        }
    }

    public class MgTransform { }

    public class MgGeoJsonWriter
    {
        /// <summary>The reader's current feature as GeoJSON, its coordinates through the transform when there is one.</summary>
        public string FeatureToGeoJson(MgFeatureReader reader, MgTransform transform) =>
            (transform is MgCoordinateSystemTransform t ? Reproject(reader.Current, t) : reader.Current).ToString(Newtonsoft.Json.Formatting.None);

        internal static JObject Reproject(JObject feature, MgCoordinateSystemTransform transform)
        {
            var copy = (JObject)feature.DeepClone();
            foreach (JArray position in Positions(copy["geometry"]?["coordinates"]))
            {
                MgCoordinate c = transform.Transform((double)position[0], (double)position[1]);
                position[0] = c.X;
                position[1] = c.Y;
            }
            return copy;
        }

        /// <summary>The [x, y, (z)] arrays nested in GeoJSON coordinates.</summary>
        internal static IEnumerable<JArray> Positions(JToken coordinates)
        {
            if (!(coordinates is JArray array) || array.Count == 0)
                return Enumerable.Empty<JArray>();
            return array[0].Type == JTokenType.Array ? array.SelectMany(Positions).ToList() : new[] { array };
        }
    }

    public class MgGeometry { }

    public class MgLineString : MgGeometry
    {
        internal MgLineString(IEnumerable<MgCoordinate> coordinates) { Coordinates = coordinates.ToList(); }
        internal List<MgCoordinate> Coordinates { get; }
    }

    public class MgCoordinateCollection : IEnumerable<MgCoordinate>
    {
        private readonly List<MgCoordinate> items = new List<MgCoordinate>();
        public void Add(MgCoordinate coordinate) => items.Add(coordinate);
        public int Count => items.Count;
        public IEnumerator<MgCoordinate> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    public class MgGeometryFactory
    {
        public MgCoordinate CreateCoordinateXY(double x, double y) => new MgCoordinate(x, y);
        public MgLineString CreateLineString(MgCoordinateCollection coordinates) => new MgLineString(coordinates);
    }

    /// <summary>The map features of a selection, by layer.</summary>
    public class MgSelectionBase
    {
        private readonly Dictionary<MgLayerBase, List<JObject>> features = new Dictionary<MgLayerBase, List<JObject>>();
        public IList<MgLayerBase> GetLayers() => features.Keys.ToList();
        /// <summary>
        /// The class name and mappedOnly arguments are ignored, and the layer's stored features are
        /// read with an empty filter, unlike MapGuide, which honours them.
        /// </summary>
        public MgFeatureReader GetSelectedFeatures(MgLayerBase layer, string className, bool mappedOnly) => new MgFeatureReader(layer, features[layer], "");
    }

    /// <summary>FDO filter text evaluated over GeoJSON features.</summary>
    internal static class FdoFilter
    {
        private static readonly Regex Token = new Regex(@"\s*(GeomFromText\s*\(\s*'[^']*'\s*\)|'(?:[^']|'')*'|-?\d+(?:\.\d+)?(?:[eE][-+]?\d+)?|<>|!=|<=|>=|[=<>()]|""[^""]+""|[A-Za-z_][\w.]*)", RegexOptions.Compiled);

        public static Func<JObject, bool> Parse(string filter, string geometryName)
        {
            var tokens = new List<string>();
            int at = 0;
            filter = filter ?? "";
            while (at < filter.Length)
            {
                Match m = Token.Match(filter, at);
                if (!m.Success || m.Index != at)
                {
                    if (filter.Substring(at).Trim().Length == 0) break;
                    throw new MgInvalidArgumentException("Invalid filter: " + filter);
                }
                tokens.Add(m.Groups[1].Value);
                at += m.Length;
            }
            if (tokens.Count == 0)
                return f => true;
            int i = 0;
            Func<JObject, bool> result = Or(tokens, ref i, geometryName);
            if (i != tokens.Count)
                throw new MgInvalidArgumentException("Invalid filter: " + filter);
            return result;
        }

        private static bool Is(List<string> t, int i, string word) => i < t.Count && string.Equals(t[i], word, StringComparison.OrdinalIgnoreCase);

        private static Func<JObject, bool> Or(List<string> t, ref int i, string g)
        {
            var left = And(t, ref i, g);
            while (Is(t, i, "OR")) { i++; var l = left; var r = And(t, ref i, g); left = f => l(f) || r(f); }
            return left;
        }

        private static Func<JObject, bool> And(List<string> t, ref int i, string g)
        {
            var left = Not(t, ref i, g);
            while (Is(t, i, "AND")) { i++; var l = left; var r = Not(t, ref i, g); left = f => l(f) && r(f); }
            return left;
        }

        private static Func<JObject, bool> Not(List<string> t, ref int i, string g)
        {
            if (Is(t, i, "NOT")) { i++; var inner = Not(t, ref i, g); return f => !inner(f); }
            if (Is(t, i, "("))
            {
                i++;
                var inner = Or(t, ref i, g);
                if (!Is(t, i, ")")) throw new MgInvalidArgumentException("Missing )");
                i++;
                return inner;
            }
            return Comparison(t, ref i, g);
        }

        private static Func<JObject, bool> Comparison(List<string> t, ref int i, string g)
        {
            if (i + 1 >= t.Count) throw new MgInvalidArgumentException("Incomplete filter");
            string name = t[i++].Trim('"');
            string op = t[i++].ToUpperInvariant();
            if (op == "IS")
            {
                bool not = Is(t, i, "NOT");
                if (not) i++;
                if (!Is(t, i++, "NULL")) throw new MgInvalidArgumentException("Expected NULL");
                return f => (Value(f, name) == null) != not;
            }
            if (i >= t.Count) throw new MgInvalidArgumentException("Incomplete filter");
            string operand = t[i++];
            if (operand.StartsWith("GeomFromText", StringComparison.OrdinalIgnoreCase))
            {
                if (name != g) throw new MgInvalidArgumentException("No geometry property " + name);
                return Spatial(op, Polygon(operand));
            }
            if (op == "LIKE")
            {
                var like = new Regex("^" + Regex.Escape(Literal(operand) as string ?? "").Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase);
                return f => Value(f, name) is JValue v && v.Value != null && like.IsMatch(Convert.ToString(v.Value, CultureInfo.InvariantCulture));
            }
            object literal = Literal(operand);
            return f =>
            {
                JValue v = Value(f, name) as JValue;
                if (v?.Value == null) return false;
                int c = literal is double d ? Convert.ToDouble(v.Value, CultureInfo.InvariantCulture).CompareTo(d) : string.CompareOrdinal(Convert.ToString(v.Value, CultureInfo.InvariantCulture), (string)literal);
                switch (op)
                {
                    case "=": return c == 0;
                    case "<>": case "!=": return c != 0;
                    case "<": return c < 0;
                    case ">": return c > 0;
                    case "<=": return c <= 0;
                    case ">=": return c >= 0;
                    default: throw new MgInvalidArgumentException("Unknown operator " + op);
                }
            };
        }

        private static JToken Value(JObject feature, string name)
        {
            JToken v = feature["properties"]?[name];
            return v == null || v.Type == JTokenType.Null ? null : v;
        }

        private static object Literal(string token) =>
            token.StartsWith("'") ? (object)token.Substring(1, token.Length - 2).Replace("''", "'")
            : double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, out double d) ? d
            : throw new MgInvalidArgumentException("Invalid value " + token);

        /// <summary>The outer ring of a POLYGON [XY|XYZ] ((x y [z], ...)) text.</summary>
        private static List<(double X, double Y)> Polygon(string text)
        {
            Match m = Regex.Match(text, @"POLYGON\s*(?:XYZ|XY)?\s*\(\s*\(([^)]*)\)", RegexOptions.IgnoreCase);
            if (!m.Success) throw new MgInvalidArgumentException("Unsupported geometry " + text);
            return m.Groups[1].Value.Split(',').Select(p => p.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Select(p => (double.Parse(p[0], CultureInfo.InvariantCulture), double.Parse(p[1], CultureInfo.InvariantCulture))).ToList();
        }

        /// <summary>Tests the feature's vertices and edges against the polygon.</summary>
        private static Func<JObject, bool> Spatial(string op, List<(double X, double Y)> ring)
        {
            return f =>
            {
                // The positions of every part and ring are flattened into one list and used as a
                // single ring or run, so holes and separate parts are not told apart, whereas FDO
                // evaluates the feature's actual geometry.
                var pts = MgGeoJsonWriter.Positions(f["geometry"]?["coordinates"]).Select(p => ((double)p[0], (double)p[1])).ToList();
                bool allIn = pts.Count > 0 && pts.All(p => Inside(ring, p));
                bool intersects = pts.Any(p => Inside(ring, p)) || ring.Any(p => Inside(pts, p)) || Crosses(ring, pts);
                switch (op)
                {
                    case "INSIDE": case "WITHIN": case "COVEREDBY": return allIn;
                    case "INTERSECTS": return intersects;
                    case "ENVELOPEINTERSECTS": return pts.Count > 0 && pts.Max(p => p.Item1) >= ring.Min(p => p.X) && pts.Min(p => p.Item1) <= ring.Max(p => p.X) && pts.Max(p => p.Item2) >= ring.Min(p => p.Y) && pts.Min(p => p.Item2) <= ring.Max(p => p.Y);
                    case "DISJOINT": return !intersects;
                    case "CONTAINS": return ring.All(p => Inside(pts, p));
                    case "CROSSES": case "OVERLAPS": return intersects && !allIn && !ring.All(p => Inside(pts, p));
                    default: throw new MgInvalidArgumentException("Unsupported spatial operation " + op);
                }
            };
        }

        private static bool Inside(List<(double X, double Y)> ring, (double X, double Y) p)
        {
            bool inside = false;
            for (int i = 0, j = ring.Count - 1; i < ring.Count; j = i++)
                if ((ring[i].Y > p.Y) != (ring[j].Y > p.Y) && p.X < (ring[j].X - ring[i].X) * (p.Y - ring[i].Y) / (ring[j].Y - ring[i].Y) + ring[i].X)
                    inside = !inside;
            return inside;
        }

        private static bool Crosses(List<(double X, double Y)> a, List<(double X, double Y)> b)
        {
            double Side((double X, double Y) p, (double X, double Y) q, (double X, double Y) r) => (q.X - p.X) * (r.Y - p.Y) - (q.Y - p.Y) * (r.X - p.X);
            for (int i = 0; i + 1 < a.Count; i++)
                for (int j = 0; j + 1 < b.Count; j++)
                    if (Side(a[i], a[i + 1], b[j]) * Side(a[i], a[i + 1], b[j + 1]) < 0 && Side(b[j], b[j + 1], a[i]) * Side(b[j], b[j + 1], a[i + 1]) < 0)
                        return true;
            return false;
        }
    }
}
