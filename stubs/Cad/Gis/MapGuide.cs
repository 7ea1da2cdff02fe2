// Stand-in for the coordinate systems of MapGuide (OSGeo.MapGuide): a catalogue that knows
// longitude/latitude on WGS84 (LL84, EPSG:4326) and the WGS84 UTM zones (UTM84-33N, EPSG:32633,
// ...), systems given as WKT, and transforms between them, computed by ProjNET.
using System;
using System.Linq;
using System.Text.RegularExpressions;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace OSGeo.MapGuide
{
    public class MgCoordinate
    {
        internal MgCoordinate(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
    }

    public class MgCoordinateSystem
    {
        internal MgCoordinateSystem(string code, CoordinateSystem system) { CsCode = code; System = system; }
        internal CoordinateSystem System { get; }
        public string CsCode { get; }
        public string ToWkt() => System.WKT;

        /// <summary>The useful range in longitude and latitude: the world for LL84, the zone for UTM.</summary>
        private (double LonMin, double LatMin, double LonMax, double LatMax) Range =>
            System is ProjectedCoordinateSystem p && p.Projection.ClassName.IndexOf("Transverse_Mercator", StringComparison.OrdinalIgnoreCase) >= 0
                ? (p.Projection.GetParameter("central_meridian").Value - 3, p.Projection.GetParameter("false_northing").Value > 0 ? -80 : 0,
                   p.Projection.GetParameter("central_meridian").Value + 3, p.Projection.GetParameter("false_northing").Value > 0 ? 0 : 84)
                : (-180, -90, 180, 90);
        public double GetLonMin() => Range.LonMin;
        public double GetLatMin() => Range.LatMin;
        public double GetLonMax() => Range.LonMax;
        public double GetLatMax() => Range.LatMax;
        public double GetMinX() => Corners().Min(c => c.X);
        public double GetMinY() => Corners().Min(c => c.Y);
        public double GetMaxX() => Corners().Max(c => c.X);
        public double GetMaxY() => Corners().Max(c => c.Y);

        private MgCoordinate[] Corners()
        {
            var t = new MgCoordinateSystemFactory().GetTransform(new MgCoordinateSystem("LL84", GeographicCoordinateSystem.WGS84), this);
            var r = Range;
            double midLon = (r.LonMin + r.LonMax) / 2;
            return new[] { t.Transform(r.LonMin, r.LatMin), t.Transform(r.LonMax, r.LatMin), t.Transform(r.LonMin, r.LatMax), t.Transform(r.LonMax, r.LatMax), t.Transform(midLon, r.LatMin), t.Transform(midLon, r.LatMax) };
        }

        /// <summary>A point of this system in longitude (X) and latitude (Y) on WGS84.</summary>
        public MgCoordinate ConvertToLonLat(double x, double y) =>
            new MgCoordinateSystemFactory().GetTransform(this, new MgCoordinateSystem("LL84", GeographicCoordinateSystem.WGS84)).Transform(x, y);
    }

    public class MgCoordinateSystemTransform : MgTransform
    {
        private readonly ICoordinateTransformation transformation;
        internal MgCoordinateSystemTransform(ICoordinateTransformation transformation) { this.transformation = transformation; }

        public MgCoordinate Transform(double x, double y)
        {
            (double tx, double ty) = transformation.MathTransform.Transform(x, y);
            return new MgCoordinate(tx, ty);
        }
    }

    public class MgCoordinateSystemFactory
    {
        public MgCoordinateSystemCatalog GetCatalog() => new MgCoordinateSystemCatalog();
        public MgCoordinateSystem Create(string wkt) => new MgCoordinateSystem(null, new CoordinateSystemFactory().CreateFromWkt(wkt));
        public MgCoordinateSystemTransform GetTransform(MgCoordinateSystem source, MgCoordinateSystem target) =>
            new MgCoordinateSystemTransform(new CoordinateTransformationFactory().CreateFromCoordinateSystems(source.System, target.System));
    }

    public class MgCoordinateSystemCatalog
    {
        public MgCoordinateSystemDictionary GetCoordinateSystemDictionary() => new MgCoordinateSystemDictionary();
    }

    public class MgCoordinateSystemDictionary
    {
        /// <summary>The system of a code; an unknown code throws.</summary>
        public MgCoordinateSystem GetCoordinateSystem(string code)
        {
            // This stub knows only LL84, EPSG:4326 and the WGS84 UTM zones, written as UTM84-nnN/S
            // or EPSG:326nn/327nn, and throws for any other code, whereas the dictionary in
            // MapGuide holds many more coordinate systems.
            string c = (code ?? "").Trim().ToUpperInvariant();
            if (c == "LL84" || c == "EPSG:4326")
                return new MgCoordinateSystem(code, GeographicCoordinateSystem.WGS84);
            Match utm = Regex.Match(c, @"^UTM84-(\d{1,2})([NS])$");
            if (utm.Success)
                return new MgCoordinateSystem(code, ProjectedCoordinateSystem.WGS84_UTM(int.Parse(utm.Groups[1].Value), utm.Groups[2].Value == "N"));
            Match epsg = Regex.Match(c, @"^EPSG:32([67])(\d{2})$");
            if (epsg.Success)
                return new MgCoordinateSystem(code, ProjectedCoordinateSystem.WGS84_UTM(int.Parse(epsg.Groups[2].Value), epsg.Groups[1].Value == "6"));
            throw new MgCoordinateSystemLoadFailedException("Unknown coordinate system: " + code);
        }
    }

    public class MgCoordinateSystemLoadFailedException : SystemException
    {
        public MgCoordinateSystemLoadFailedException(string message) : base(message) { }
    }
}
