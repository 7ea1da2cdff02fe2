/*
 * Wraps the current AutoCAD Map 3D map and its layers for Dynamo. Layer features become
 * GeoJSON-backed MapFeature objects with typed MapProperty entries, and static helpers convert
 * coordinates between the document's coordinate system and LL84. Map.Current reads the open map
 * and wraps each of its layers as a MapLayer. A layer is then queried either by a filter string or
 * by a Dynamo curve, which is flattened into an XY ring and written as a POLYGON XYZ spatial
 * filter. Both queries find a transform from the feature source's first readable spatial context
 * to the map's SRS and pass it to the GeoJSON writer for every row. The static coordinate helpers
 * on Map resolve the document's coordinate system code, fall back to LL84 when that fails, and
 * keep no state between calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Autodesk.Consulting;
using Autodesk.Gis.Map.Platform;
using OSGeo.MapGuide;
using Autodesk.Gis.Map;
using Autodesk.Gis.Map.Project;
using Autodesk.Gis.Map.Platform.Interop;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoNodes;

namespace Autodesk.Civil.DynamoNodes.GIS
{
    /// <summary>
    /// Wraps one layer of the current map. Every query reads the layer's feature source through
    /// Internal, and each call builds and returns a new list of features.
    /// </summary>
    public class MapLayer
    {
        /// <summary>
        ///  This is a list of spatial operations supported by Autodesk Map components
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public enum SpatialOperations
        {
            /// <summary>
            /// Members take the implicit values 0 to 10 in declaration order.
            /// GetSpatialOperationById uses the same numbering, and CreateFilterText turns each
            /// member into its upper-case keyword.
            /// </summary>
            Contains,
            Crosses,
            Disjoint,
            Equals,
            Intersects,
            Overlaps,
            Touches,
            Within,
            CoveredBy,
            Inside,
            EnvelopeIntersects,
        }

        #region Class Properties & Internal Constructors

        /// <summary>
        /// Set once by the constructor and never replaced, so Name and every query work on the same
        /// layer object.
        /// </summary>
        private MgLayerBase _internal;

        /// <summary>
        /// The name of the layer.
        /// </summary>
        public string Name
        {
            // Read through Internal on each access, so it reports the wrapped layer's name at that
            // moment.
            get { return Internal.Name; }
        }

        internal MgLayerBase Internal
        {
            get { return _internal; }
        }

        private IList<MapFeature> _features = new List<MapFeature>();

        /// <summary>
        /// Only the layer is kept; the flag is not read here. Map's constructor creates one
        /// instance for each layer of the current map.
        /// </summary>
        internal MapLayer(MgLayerBase mapLayer, bool isDynamoOwned)
        {
            _internal = mapLayer;
        }
        #endregion

        /// <summary>
        /// Applies filter to the layer and returns one MapFeature per matching row, in reader
        /// order. The steps run in this order: select the rows, find a transform from the source's
        /// spatial context to the map SRS, then write each row as GeoJSON through that transform
        /// and copy its properties. Property types are taken from the same reader row. The default
        /// empty string is passed to SetFilter unchanged.
        /// </summary>
        public IList<MapFeature> GetFeaturesByTextFilter(string filter = "")
        {
            IList<MapFeature> ret = new List<MapFeature>();

            MgFeatureQueryOptions oFilterXYFilter = new MgFeatureQueryOptions();

            //  This is the filter SQL string!
            oFilterXYFilter.SetFilter(filter);

            //  This is the reader of teh results of the SQL filter
            MgFeatureReader rResults = Internal.SelectFeatures(oFilterXYFilter);

            //  Almost there!
            MgCoordinateSystemFactory f = new MgCoordinateSystemFactory();
            //we use map CS as the point generate batabase need transform coordinate system.
            MgCoordinateSystem cs = f.Create(AcMapMap.GetCurrentMap().GetMapSRS()); //TD283578-2 
            // In this method the feature service is used only to read the source's spatial
            // contexts; the rows come from Internal.SelectFeatures above.
            MgFeatureService featureService = AcMapServiceFactory.GetService(MgServiceType.FeatureService) as MgFeatureService; //TD283576-6
            string fcId = Internal.GetFeatureSourceId();
            Log.Instance.Add(string.Format("Feature Source Id: {0}", fcId));
            string className = Internal.GetFeatureClassName();
            Log.Instance.Add(string.Format("Class Name: {0}", className));
            //TD283576-4
            MgResourceIdentifier mdfId = new MgResourceIdentifier(fcId);
            MgSpatialContextReader spatialContextReader = featureService.GetSpatialContexts(mdfId, true); //TD283576-1
            string wkt = ""; //TD283576-5
            MgTransform transform = null;
            // Takes the first context whose WKT yields both a coordinate system and a transform. A
            // context that throws is logged and skipped. If no context succeeds, or there are
            // none, transform stays null, and that null is what FeatureToGeoJson receives.
            while (spatialContextReader.ReadNext())
            {
                try
                {
                    wkt = spatialContextReader.GetCoordinateSystemWkt();
                    MgCoordinateSystem Targetcs = f.Create(wkt);
                    // The transform runs from the source's system (Targetcs) to the map's system
                    // (cs).
                    transform = f.GetTransform(Targetcs, cs);
                    Log.Instance.Add(string.Format("WKT: {0}", wkt));
                }
                catch (Exception ex)
                {
                    Log.Instance.Exception(ex);
                    continue;
                }
                //only transform 1 coordinate system is enough.
                break;
            }

            //  If there are any results, proceed to build the results list
            if (rResults != null)
            {
                //FeatureToGeoJson is not suppporrt in Api 2017, support from Api 2018
                MgGeoJsonWriter oGeoJsonWriter = new MgGeoJsonWriter();

                // Each ReadNext moves to the next row. FeatureToGeoJson and GetPropertyType both
                // read the row the reader is on, so both calls must stay inside this loop.
                while (rResults.ReadNext())
                {
                    string geoJson = oGeoJsonWriter.FeatureToGeoJson(rResults, transform);
                    MapFeature mapFeature = new MapFeature(geoJson, this, true);
                    JObject parsed = mapFeature.Object;

                    // Each feature's GeoJSON must carry a properties object, and its keys decide
                    // which properties are created. Example: {"NAME":"A","AREA":12.5} yields two
                    // MapProperty entries, typed through GetPropertyType(rResults, "NAME") and
                    // GetPropertyType(rResults, "AREA"). Values keep the types Json.NET gives them
                    // (long for whole numbers, double, string, bool). They are not converted to
                    // the reader's type.
                    Dictionary<string, object> properties = JsonConvert.DeserializeObject<Dictionary<string, object>>(parsed["properties"].ToString());

                    foreach (var prop in properties.Keys)
                    {
                        mapFeature.Properties.Add(new MapProperty(prop, GetPropertyType(rResults, prop),
                    properties[prop], true));
                    }
                    ret.Add(mapFeature);
                }
            }
            // Closes the reader after the last row. The list is returned even when no row matched.
            rResults.Close();
            return ret;
        }

        #region Private methods

        /// <summary>
        /// Maps the reader's integer type code for property p to the MgDataType member of the same
        /// name by testing each MgPropertyType constant in turn. Any code not listed, String
        /// included, falls through to MgDataType.String. Example: a column reported as
        /// MgPropertyType.Int32 gives MgDataType.Int32.
        /// </summary>
        private MgDataType GetPropertyType(MgFeatureReader reader, string p)
        {
            int iType = reader.GetPropertyType(p);

            if (iType == MgPropertyType.Blob)
                return MgDataType.Blob;
            else if (iType == MgPropertyType.Boolean)
                return MgDataType.Boolean;
            else if (iType == MgPropertyType.Byte)
                return MgDataType.Byte;
            else if (iType == MgPropertyType.Clob)
                return MgDataType.CLOB;
            else if (iType == MgPropertyType.DateTime)
                return MgDataType.DateTime;
            else if (iType == MgPropertyType.Decimal)
                return MgDataType.Decimal;
            else if (iType == MgPropertyType.Double)
                return MgDataType.Double;
            else if (iType == MgPropertyType.Feature)
                return MgDataType.Feature;
            else if (iType == MgPropertyType.Geometry)
                return MgDataType.Geometry;
            else if (iType == MgPropertyType.Int16)
                return MgDataType.Int16;
            else if (iType == MgPropertyType.Int32)
                return MgDataType.Int32;
            else if (iType == MgPropertyType.Int64)
                return MgDataType.Int64;
            else if (iType == MgPropertyType.Null)
                return MgDataType.Null;
            else if (iType == MgPropertyType.Raster)
                return MgDataType.Raster;
            else if (iType == MgPropertyType.Single)
                return MgDataType.Single;
            else
                return MgDataType.String;

        }

        /// <summary>
        /// Converts input to the .NET type that matches the MgPropertyType code t. Blob, Clob,
        /// Feature, Geometry, Null and Raster values come back unchanged. Boolean, numeric and date
        /// codes go through Convert, which throws on values it cannot convert or fit. Any other
        /// code becomes a string. Example: ("42", Int16) gives the short 42.
        /// </summary>
        private object GetPropertyValue(object input, int t)
        {
            if (t == MgPropertyType.Blob)
                return input;
            else if (t == MgPropertyType.Boolean)
                return Convert.ToBoolean(input);
            else if (t == MgPropertyType.Byte)
                return Convert.ToByte(input);
            else if (t == MgPropertyType.Clob)
                return input;
            else if (t == MgPropertyType.DateTime)
                return Convert.ToDateTime(input);
            else if (t == MgPropertyType.Decimal)
                return Convert.ToDecimal(input);
            else if (t == MgPropertyType.Double)
                return Convert.ToDouble(input);
            else if (t == MgPropertyType.Feature)
                return input;
            else if (t == MgPropertyType.Geometry)
                return input;
            else if (t == MgPropertyType.Int16)
                return Convert.ToInt16(input);
            else if (t == MgPropertyType.Int32)
                return Convert.ToInt32(input);
            else if (t == MgPropertyType.Int64)
                return Convert.ToInt64(input);
            else if (t == MgPropertyType.Null)
                return input;
            else if (t == MgPropertyType.Raster)
                return input;
            else if (t == MgPropertyType.Single)
                return Convert.ToSingle(input);
            else
                return Convert.ToString(input);
        }

        #endregion

        /// <summary>
        /// Maps a numeric id to a SpatialOperations member. Ids 0 to 10 follow the enum's
        /// declaration order, and any other id, negative or larger, leaves the preset Inside.
        /// Example: 4 gives Intersects, 11 gives Inside.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static SpatialOperations GetSpatialOperationById(int id)
        {
            SpatialOperations operation = SpatialOperations.Inside;

            switch (id)
            {
                case 0:
                    operation = SpatialOperations.Contains;
                    break;
                case 1:
                    operation = SpatialOperations.Crosses;
                    break;
                case 2:
                    operation = SpatialOperations.Disjoint;
                    break;
                case 3:
                    operation = SpatialOperations.Equals;
                    break;
                case 4:
                    operation = SpatialOperations.Intersects;
                    break;
                case 5:
                    operation = SpatialOperations.Overlaps;
                    break;
                case 6:
                    operation = SpatialOperations.Touches;
                    break;
                case 7:
                    operation = SpatialOperations.Within;
                    break;
                case 8:
                    operation = SpatialOperations.CoveredBy;
                    break;
                case 9:
                    operation = SpatialOperations.Inside;
                    break;
                case 10:
                    operation = SpatialOperations.EnvelopeIntersects;
                    break;
            }

            return operation;
        }

        /// <summary>
        /// Builds an MgLineString from the rows of coords, one vertex per row from index 0 up to
        /// the upper bound of the first dimension. Column 0 is X and column 1 is Y; any further
        /// columns are ignored. A 3×2 array has GetUpperBound(0) = 2 and so gives three vertices.
        /// </summary>
        private MgGeometry CreateFeatureGeom(double[,] coords)
        {
            Log.Instance.Add(string.Format("MapLayer.CreateFeatureGeom started...", ""));

            MgGeometryFactory f = new MgGeometryFactory();
            int r = coords.GetUpperBound(0);
            int c = coords.GetLowerBound(0);
            MgCoordinate ot = null;
            MgCoordinateCollection cc = new MgCoordinateCollection();

            for (int i = 0; i <= r; i++)
            {
                ot = f.CreateCoordinateXY(coords[i, 0], coords[i, 1]);
                cc.Add(ot);
            }

            MgLineString g = f.CreateLineString(cc);

            Log.Instance.Add(string.Format("MapLayer.CreateFeatureGeom completed", ""));

            return g;
        }

        /// <summary>
        /// Writes the spatial filter text: the layer's geometry property name, the operation
        /// keyword, then the rows of coords as one POLYGON XYZ ring in row order. No closing vertex
        /// is added here, so the ring closes only if the last row repeats the first. Example: rows
        /// (0,0), (10,0), (10,10), (0,0) with Intersects on a geometry property named Geom give
        /// "Geom INTERSECTS GeomFromText('POLYGON XYZ ((0 0 0, 10 0 0, 10 10 0, 0 0 0))')". coords
        /// must not be null; zero rows give "(())".
        /// </summary>
        private string CreateFilterText(double[,] coords, SpatialOperations operation)
        {
            Log.Instance.Add(string.Format("MapLayer.CreateFilterText started...", ""));

            int r = coords.GetUpperBound(0);
            IList<string> strs = new List<string>();

            for (int i = 0; i <= r; i++)
            {
                // Every vertex is written with Z = 0 to match the XYZ tag, in the invariant culture
                // that the filter text needs. A row (3.5, 2) gives "3.5 2 0".
                strs.Add(string.Join(" ", coords[i, 0].ToString(System.Globalization.CultureInfo.InvariantCulture), coords[i, 1].ToString(System.Globalization.CultureInfo.InvariantCulture), 0));
            }

            string 
                sOperation = "";

            // Every defined member has its own keyword. The default branch only catches values
            // cast from integers outside the enum, such as (SpatialOperations)42, and sends them
            // to INSIDE.
            switch (operation)
            {
                case SpatialOperations.EnvelopeIntersects:
                    sOperation = "ENVELOPEINTERSECTS";
                    break;
                case SpatialOperations.Contains:
                    sOperation = "CONTAINS";
                    break;
                case SpatialOperations.CoveredBy:
                    sOperation = "COVEREDBY";
                    break;
                case SpatialOperations.Crosses:
                    sOperation = "CROSSES";
                    break;
                case SpatialOperations.Disjoint:
                    sOperation = "DISJOINT";
                    break;
                case SpatialOperations.Equals:
                    sOperation = "EQUALS";
                    break;
                case SpatialOperations.Inside:
                    sOperation = "INSIDE";
                    break;
                case SpatialOperations.Intersects:
                    sOperation = "INTERSECTS";
                    break;
                case SpatialOperations.Overlaps:
                    sOperation = "OVERLAPS";
                    break;
                case SpatialOperations.Touches:
                    sOperation = "TOUCHES";
                    break;
                case SpatialOperations.Within:
                    sOperation = "WITHIN";
                    break;
                default:
                    sOperation = "INSIDE";
                    break;
            }

            string
                filter = string.Format("{0} {1} GeomFromText('POLYGON XYZ (({2}))')",
                    Internal.GetFeatureGeometryName(), sOperation, string.Join(", ", strs));

            Log.Instance.Add(string.Format("Filter: {0}", filter));

            Log.Instance.Add(string.Format("MapLayer.CreateFilterText completed", ""));

            return filter;
        }

        /// <summary>
        /// Flattens a Dynamo boundary curve into an n×2 array of X,Y rows for CreateFilterText.
        /// PolyCurve gives each segment's start point plus the first point again. Circle is sampled
        /// by parameter in steps of tolerance. Rectangle gives its corner start points. Polygon
        /// gives its vertices and repeats the first only when the curve is closed. Any other curve
        /// type leaves the list empty and returns a 0×2 array. A null boundary returns null.
        /// </summary>
        private double[,] GetGeometryCoordinates(Curve boundary, double tolerance = 0.1)
        {
            Log.Instance.Add(string.Format("MapLayer.GetGeometryCoordinates started...", ""));

            if(boundary == null)
            {
                return null;
            }

            // A tolerance outside (0, 1] becomes 1, which samples a circle only at parameter 0 and
            // gives a single point. Only the Circle branch reads tolerance.
            if (tolerance <= 0 || tolerance > 1)
                tolerance = 1;

            List<Point> pts = new List<Point>();

            if (boundary is PolyCurve)
            {
                PolyCurve pline = boundary as PolyCurve;
                for (int s = 0; s < pline.NumberOfCurves; s++)
                {
                    Curve c = pline.CurveAtIndex(s);
                    pts.Add(c.StartPoint);
                }

                // The first start point is appended again so the ring ends where it began. Only X
                // and Y are copied later, so any Z is dropped.
                pts.Add(pts[0]);
            }
            else if (boundary is Circle)
            {
                // The circle is sampled at parameters 0, tol, 2·tol and so on below 1, with Z
                // dropped. With 0.1 ten steps add up to just under 1, so an eleventh point falls
                // on the start and closes the ring.
                for (double s = 0; s < 1; s += tolerance)
                {
                    Point p = boundary.PointAtParameter(s);
                    pts.Add(Point.ByCoordinates(p.X, p.Y));
                    p.Dispose();
                }
            }
            else if (boundary is Rectangle)
            {
                // Corner points are rebuilt without Z. No closing point is appended in this
                // branch, so a rectangle gives exactly as many rows as it has edges.
                pts = ((Rectangle)boundary).Curves().Select(c => c.StartPoint)
                    .Select(p => Point.ByCoordinates(p.X, p.Y)).ToList();
            }
            else if (boundary is Polygon)
            {
                Polygon poly = boundary as Polygon;
                foreach(Point p in poly.Points)
                {
                    pts.Add(p);
                }

                // An open polygon keeps only its vertices, so its ring is not closed in the filter
                // text.
                if(boundary.IsClosed)
                    pts.Add(pts[0]);
            }
           
            // Returned as is only if the allocation below throws; otherwise it is replaced by an
            // array with exactly pts.Count rows.
            double [,] coords = new double[2, 2];

            try
            {
                int row = 0;
                row = pts.Count;
                coords = new double[row, 2];

                for (int i = 0; i < pts.Count; i++)
                {
                    Point p = pts[i];
                    coords[i, 0] = p.X;
                    coords[i, 1] = p.Y;
                }
            }
            catch(Exception err)
            {
                // Errors while copying are logged and not rethrown, and the method still returns
                // whatever coords holds at that point.
                Log.Instance.Exception(err);
            }

            //cleanup
            foreach (Point c in pts)
            {
                // The array holds plain numbers, so the Point objects are no longer needed once
                // their X and Y have been copied.
                c.Dispose();
            }
            Log.Instance.Add(string.Format("MapLayer.GetGeometryCoordinates completed", ""));

            return coords;
        }

        /// <summary>
        /// Selects the layer's features that satisfy operation against boundary and returns them as
        /// MapFeature objects with typed properties. The steps run in this order: the transform
        /// from the source's spatial context to the map SRS, the filter text from the boundary's
        /// coordinates, the SRS check, SelectFeatures on the feature service, and then GeoJSON and
        /// properties for each row. The boundary is flattened with the default tolerance of 0.1.
        /// </summary>
        public IList<MapFeature> GetFeaturesBySpatialFilter(Curve boundary, SpatialOperations operation)
        {
            Log.Instance.Add(string.Format("MapLayer.GetFeaturesBySpatialFilter started...", ""));

            IList<MapFeature> ret = new List<MapFeature>();
            MgCoordinateSystemFactory f = new MgCoordinateSystemFactory();
            //we use map CS as the point generate batabase need transform coordinate system.
            MgCoordinateSystem cs = f.Create(AcMapMap.GetCurrentMap().GetMapSRS()); //TD283578-2 
            Log.Instance.Add(string.Format("CS: {0}", AcMapMap.GetCurrentMap().GetMapSRS()));

            MgFeatureService featureService = AcMapServiceFactory.GetService(MgServiceType.FeatureService) as MgFeatureService; //TD283576-6
            Log.Instance.Add(string.Format("Feature Service Created",""));

            string fcId = Internal.GetFeatureSourceId();
            Log.Instance.Add(string.Format("Feature Source Id: {0}", fcId));
            string className = Internal.GetFeatureClassName();
            Log.Instance.Add(string.Format("Class Name: {0}", className));

            //TD283576-4
            MgResourceIdentifier mdfId = new MgResourceIdentifier(fcId);
            MgSpatialContextReader spatialContextReader = featureService.GetSpatialContexts(mdfId, true); //TD283576-1
            string wkt = ""; //TD283576-5
            MgTransform transform = null;
            // Follows the same first-usable-context rule as GetFeaturesByTextFilter: failures are
            // logged and skipped, and transform stays null if no context works.
            while (spatialContextReader.ReadNext())
            {
                try
                {
                    wkt = spatialContextReader.GetCoordinateSystemWkt();
                    MgCoordinateSystem Targetcs = f.Create(wkt);
                    transform = f.GetTransform(Targetcs, cs);
                }
                catch (Exception ex)
                {
                    Log.Instance.Exception(ex);
                    continue;
                }
                //only transform 1 coordinate system is enough.
                break;
            }
            Log.Instance.Add(string.Format("Resource Id: {0}", mdfId.Name));

            MgFeatureQueryOptions query = new MgFeatureQueryOptions();

            // Rows are filtered by the flattened ring, not by the curve itself, so a polycurve is
            // reduced to its segment start points and a circle to its sampled points.
            query.SetFilter(CreateFilterText(GetGeometryCoordinates(boundary), operation));

            string srs = AcMapMap.GetCurrentMap().GetMapSRS();

            // When the map has no SRS, the method returns null rather than an empty list, so
            // callers must check for null. The spatial contexts and filter text have already been
            // built by this point.
            if (string.IsNullOrEmpty(srs))
            {
                Log.Instance.Add(string.Format("ERROR Coordinate System not assigned!", ""));
                return null;
            }

            // Unlike the text filter, rows come from the feature service by source id and class
            // name, and the map's SRS is passed as the coordinate system argument.
            MgFeatureReader reader = featureService.SelectFeatures(mdfId, className, query, srs);

            Log.Instance.Add(string.Format("Spatial Filter Set", ""));

            if (reader != null)
            {
                MgGeoJsonWriter MyGeoJsonWriter = new MgGeoJsonWriter();
                while (reader.ReadNext())
                {
                    string geoJson = MyGeoJsonWriter.FeatureToGeoJson(reader, transform);
                    MapFeature mapFeature = new MapFeature(geoJson, this, true);
                    JObject parsed = mapFeature.Object;
                    Dictionary<string, object> properties = 
                        JsonConvert.DeserializeObject<Dictionary<string, object>>(parsed["properties"].ToString());
                    foreach (var prop in properties.Keys)
                    {
                        // The type code is converted through its numeric text. Enum.Parse
                        // therefore picks the MgDataType whose underlying number equals the
                        // MgPropertyType code, instead of matching by name as GetPropertyType
                        // does. A number with no named member still parses and is kept as that
                        // number.
                        mapFeature.Properties.Add(
                            new MapProperty(prop, (MgDataType)Enum.Parse(typeof(MgDataType), reader.GetPropertyType(prop).ToString()),
                    properties[prop], true));
                    }
                    ret.Add(mapFeature);
                }
            }
            // Closed after the last row. The list is returned empty when nothing matched.
            reader.Close();
            Log.Instance.Add(string.Format("MapLayer.GetFeaturesBySpatialFilter completed", ""));
            return ret;
        }

        public override string ToString()
        {
            return string.Format("MapLayer(Name={0})", Name);
        }
    }
    /// <summary>
    /// A Map is any view of data that conforms to a coordinate system, and exists within a weird-looking tan rectangle.
    /// Like this one: https://www.safarimanager.com/wp-content/uploads/2014/04/smaller-version-of-original-map.jpg
    /// 
    /// For this exercise use whatever map that is open in AutoCAD as your design environments (assume you're doign 
    /// architecture, probably).
    /// 
    /// This class in serve you with some basic properties like the name of the map (basic), layer in the map, and a 
    /// method to get layers by the name
    /// </summary>
    public class Map
    {
        #region
        /// <summary>
        /// GetCurrentMap is read only in the constructor, so this field keeps the map that was
        /// current when the object was built.
        /// </summary>
        private AcMapMap _internal;

        public string Name
        {
            get { return Internal.Name; }
        }


        /// <summary>
        /// Returns the list filled by the constructor. It is never refreshed, and callers receive
        /// that same mutable list.
        /// </summary>
        public IList<MapLayer> Layers
        {
            get { return _layers; }
        }
        internal AcMapMap Internal
        {
            get { return _internal; }
        }

        private IList<MapLayer> _layers = new List<MapLayer>();
        #endregion

        /// <summary>
        /// Create a new instance of the class that houses data about the current map
        /// </summary>
        /// <param name="isDynamoOwned"></param>
        internal Map(bool isDynamoOwned)
        {
            // Reads the current map once, then wraps its layers in order. A failure while wrapping
            // a layer is logged and rethrown, so the caller never gets a partly filled Map.
            _internal = (AcMapMap) AcMapMap.GetCurrentMap();
            var layers = _internal.GetLayers();
            foreach (MgLayerBase l in layers)
            {
                try
                {
                    _layers.Add(new MapLayer(l, true));

                }
                catch (Exception err)
                {
                    Log.Instance.Exception(err);
                    throw err;
                }
            }
        }


        /// <summary>
        /// Instantiate a version of this class from whatever map is currently open in the development space
        /// </summary>
        /// <returns></returns>
        public static Map Current()
        {
            // Each call builds a new Map and reads the layers again, so two calls can differ if
            // the open map changed in between.
            return new Map(true);
        }


        /// <summary>
        /// Get a matching map layer by its name (if any match)
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public MapLayer GetLayerByName(string name)
        {
            // Matches Name exactly and case-sensitively, and the first of any duplicate names
            // wins. First throws InvalidOperationException when no layer matches, so null is never
            // returned.
            return Layers.First(x => x.Name == name);
        }

        /// <summary>
        /// Transform a LatLong into XY. 
        /// </summary>
        /// <param name="document">The AutoCAD document</param>
        /// <param name="latitude"></param>
        /// <param name="longitude"></param>
        /// <returns></returns>
        [MultiReturn(new[] { "X", "Y" })]
        public static Dictionary<string, double> LatLongToXY(Document document, double latitude, double longitude)
        {
            // Looks up the document's coordinate system by its code. If the lookup throws (logged)
            // or returns null, LL84 is used instead. It then transforms from LL84 into that
            // system, passing longitude as X and latitude as Y. The result keys match the
            // MultiReturn names X and Y, which label the node's outputs.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;
            try
            {
                cs = csDict.GetCoordinateSystem(document.GetCoordinateSystemCode());
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }
            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }
            //加载另一坐标系
            MgCoordinateSystem localCs = csDict.GetCoordinateSystem("LL84");
            //创建坐标系转换
            MgCoordinateSystemTransform csTransfO = csFac.GetTransform(localCs, cs);
            MgCoordinate pnt = null;
            pnt = csTransfO.Transform(longitude, latitude);
            //转换坐标
            return new Dictionary<string, double> { { "X", pnt.X }, {"Y", pnt.Y }};
        }

        [MultiReturn(new[] { "MinX", "MinY", "MaxX", "MaxY", "MinLat", "MinLon", "MaxLat", "MaxLon" })]
        public static Dictionary<string, double> GetRange(Document document)
        {
            // Returns the extents stored in the document's coordinate system definition, or in
            // LL84's when the code cannot be resolved: projected bounds as MinX to MaxY and
            // geographic bounds as MinLat to MaxLon. Nothing is transformed.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;

            try
            {
                cs = csDict.GetCoordinateSystem(document.GetCoordinateSystemCode());
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }
            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }

            // The keys must match the MultiReturn names exactly, since Dynamo splits the
            // dictionary into outputs by key.
            return new Dictionary<string, double>
            {
                {"MinX", cs.GetMinX() },
                {"MinY", cs.GetMinY() },
                {"MaxX", cs.GetMaxX() },
                {"MaxY", cs.GetMaxY() },
                {"MinLat", cs.GetLatMin() },
                {"MinLon", cs.GetLonMin() },
                {"MaxLat", cs.GetLatMax() },
                {"MaxLon", cs.GetLonMax() }
            };
        }


        /// <summary>
        /// Process a LatLong to an XY in the current coordinate system
        /// </summary>
        /// <param name="document">The AutoCAD document</param>
        /// <param name="latitude"></param>
        /// <param name="longitude"></param>
        /// <returns></returns>
        public static Autodesk.DesignScript.Geometry.Point LatLongToPoint(Document document, double latitude, double longitude)
        {
            // Uses the same lookup and LL84-to-document transform as LatLongToXY but returns a
            // Dynamo Point at Z = 0. A blank code is only logged; GetCoordinateSystem is still
            // called with it, and the LL84 fallback applies if that call throws or returns null.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;
            try
            {
                string code = document.GetCoordinateSystemCode();
                if (string.IsNullOrWhiteSpace(code) || string.IsNullOrEmpty(code))
                {
                    Log.Instance.Add(string.Format("LatLongToPoint ERROR: The code is not valid {0}", code));
                }
                cs = csDict.GetCoordinateSystem(code);
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }

            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }

            //加载另一坐标系
            MgCoordinateSystem localCs = csDict.GetCoordinateSystem("LL84");

            //创建坐标系转换
            MgCoordinateSystemTransform csTransfO = csFac.GetTransform(localCs, cs);

            MgCoordinate pnt = null;
            pnt = csTransfO.Transform(longitude, latitude);

            //转换坐标
            return Point.ByCoordinates(pnt.X, pnt.Y); 
        }

        static Point LatLongToPointInverse(Document document, double latitude, double longitude)
        {
            // Private. Runs the transform the other way, from the document's system to LL84. The
            // longitude argument is passed as X and latitude as Y of a point in the document
            // system, and the returned Point holds the transformed X and Y.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;
            try
            {
                string code = document.GetCoordinateSystemCode();
                if (string.IsNullOrWhiteSpace(code) || string.IsNullOrEmpty(code))
                {
                    Log.Instance.Add(string.Format("LatLongToPointInverse ERROR: The code is not valid {0}", code));
                }
                cs = csDict.GetCoordinateSystem(code);
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }

            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }

            //加载另一坐标系
            MgCoordinateSystem localCs = csDict.GetCoordinateSystem("LL84");

            //创建坐标系转换
            MgCoordinateSystemTransform csTransfO = csFac.GetTransform(cs, localCs);

            MgCoordinate pnt = null;
            pnt = csTransfO.Transform(longitude, latitude);

            //转换坐标
            return Point.ByCoordinates(pnt.X, pnt.Y);
        }

        /// <summary>
        /// Process an XY into LatLong in the current coordinate system
        /// </summary>
        /// <param name="document">The AutoCAD document</param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        [MultiReturn(new[] { "Latitude", "Longitude" })]
        public static Dictionary<string, double> XYToLatLong(Document document, double x, double y)
        {
            // Converts a point in the document's coordinate system (LL84 if the code cannot be
            // resolved) with ConvertToLonLat instead of a transform object. A blank code is logged
            // and then looked up anyway, with the same fallback as the other helpers.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;
            MgCoordinate ll84XY;
            try
            {
                string code = document.GetCoordinateSystemCode();
                if (string.IsNullOrWhiteSpace(code) || string.IsNullOrEmpty(code))
                {
                    Log.Instance.Add(string.Format("XYToLatLong ERROR: The code is not valid {0}", code));
                }
                cs = csDict.GetCoordinateSystem(code);
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }

            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }

            // The result holds longitude in X and latitude in Y, so the dictionary below maps Y to
            // Latitude and X to Longitude.
            ll84XY = cs.ConvertToLonLat(x, y);

            return new Dictionary<string, double> { { "Latitude", ll84XY.Y }, {"Longitude", ll84XY.X }};
        }

        [MultiReturn(new[] { "Latitude", "Longitude" })]
        static Dictionary<string, double> XYToLatLongTransform(Document document, double x, double y)
        {
            // Private counterpart of XYToLatLong. It builds an explicit transform from the
            // document's system to LL84, applies it to (x, y), and returns the transformed Y as
            // Latitude and X as Longitude.
            MgCoordinateSystemFactory csFac = new MgCoordinateSystemFactory();
            MgCoordinateSystemCatalog csCatalog = csFac.GetCatalog();
            //加载坐标系字典
            MgCoordinateSystemDictionary csDict = csCatalog.GetCoordinateSystemDictionary();
            MgCoordinateSystem cs = null;
            try
            {
                string code = document.GetCoordinateSystemCode();
                if (string.IsNullOrWhiteSpace(code) || string.IsNullOrEmpty(code))
                {
                    Log.Instance.Add(string.Format("XYToLatLongTransform ERROR: The code is not valid {0}", code));
                }
                cs = csDict.GetCoordinateSystem(code);
            }
            catch (Exception err)
            {
                Log.Instance.Exception(err);
            }
            if (cs == null)
            {
                cs = csDict.GetCoordinateSystem("LL84");
            }

            MgCoordinateSystem localCs = csDict.GetCoordinateSystem("LL84");

            //创建坐标系转换
            MgCoordinateSystemTransform csTransfO = csFac.GetTransform(cs, localCs);

            MgCoordinate pnt = null;
            pnt = csTransfO.Transform(x, y);

            return new Dictionary<string, double> { { "Latitude", pnt.Y }, { "Longitude", pnt.X } };
        }

        void GetSelection()
        {
            // Prompts the AutoCAD editor for a selection. Only when the prompt returns OK does it
            // convert the selection to a map selection and walk each selected layer's features
            // inside a DocumentContext for the current document, reading each feature's class
            // definition. A cancelled or failed prompt returns without touching the map.
            var result = Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument.Editor.GetSelection();

            if (result.Status == Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
            {
                Autodesk.AutoCAD.EditorInput.SelectionSet obSelSet = result.Value;
                MgSelectionBase selection = AcMapFeatureEntityService.GetSelection(obSelSet);
                ProjectModel model = HostMapApplicationServices.Application.ActiveProject;

                using (new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(AutoCAD.DynamoNodes.Document.Current.AcDocument))
                {
                    foreach (MgLayerBase lbase in selection.GetLayers())
                    {
                        var reader = selection.GetSelectedFeatures(lbase, lbase.FeatureClassName, false);

                        while(reader.ReadNext())
                        {
                            MgClassDefinition def = reader.GetClassDefinition();
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Name is read through Internal, so this shows the wrapped map's name.
        /// </summary>
        public override string ToString()
        {
            return String.Format("Map(Name={0})",this.Name);
        }
    }

    /// <summary>
    /// Holds one feature attribute: its name, the MgDataType name as text, and its value. Name and
    /// Type are fixed at construction; Value can be replaced.
    /// </summary>
    public class MapProperty
    {
        private string _name;
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// Holds the enum member's name; for example, MgDataType.Int32 becomes "Int32". A value
        /// with no named member is stored as its number.
        /// </summary>
        private string _type;

        public string Type
        {
            get { return _type; }
        }

        private object _value;

        public object Value
        {
            get { return _value; }
            set { _value = value; }
        }

        /// <summary>
        /// Only name, type and value are stored; isDynamoOwned is not read. Instances are created
        /// by the two feature queries in MapLayer.
        /// </summary>
        internal MapProperty(string name, MgDataType dataType, object value, bool isDynamoOwned)
        {
            _name = name;
            _type = dataType.ToString();
            _value = value;
        }

        public override string ToString()
        {
            // A null Value prints as empty text, since string.Format writes null arguments as
            // empty.
            return string.Format("MapProperty(Name={0}, Value={1})", Name, Value);
        }
    }
}
