using System.Collections.Generic;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Newtonsoft.Json.Linq;

namespace Autodesk.Civil.DynamoNodes.GIS
{
    /// <summary>
    /// A feature of a map layer, read from its GeoJSON: the parsed object, its attributes as map properties and its
    /// geometry as Dynamo geometry.
    /// </summary>
    public class MapFeature
    {
        private readonly JObject _object;
        private readonly MapLayer _layer;
        private readonly IList<MapProperty> _properties = new List<MapProperty>();

        internal MapFeature(string geoJson, MapLayer layer, bool isDynamoOwned)
        {
            _object = JObject.Parse(geoJson);
            _layer = layer;
        }

        internal JObject Object => _object;

        public MapLayer Layer => _layer;

        public IList<MapProperty> Properties => _properties;

        /// <summary>The feature's geometry: a point, polycurves or lists of them.</summary>
        public object Geometry => _object["geometry"] is JObject geometry ? GeoJSONToDynamo.Convert(geometry) : null;

        public override string ToString() => string.Format("MapFeature(Layer={0}, Properties={1})", _layer.Name, _properties.Count);
    }
}
