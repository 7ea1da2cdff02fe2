/*
 * Wraps a corridor subassembly point for Dynamo, exposing its codes, station, offset, elevation
 * and flags by reading through to the wrapped point, and its location as a Dynamo point.
 */
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using System.Collections.Generic;
using System.Linq;
using AcGeo = Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [RegisterForTrace]
    public class SubassemblyPoint
    {
        internal Point AcPoint;

        public List<string> Codes => AcPoint.Codes.ToList();

        public int Index => AcPoint.Index;

        /// <summary>
        /// Goes through Location, so it also enters the document context and first builds a Dynamo
        /// point before converting it.
        /// </summary>
        internal AcGeo.Point3d P3d => DynamoToAutoCAD.ToPoint3d(this.Location);

        internal Autodesk.DesignScript.Geometry.Point Location
        {
            get
            {
                double x = 0;
                double y = 0;
                double z = 0;
                // The coordinate read runs inside a context for the current document, which is
                // entered before GetXYZ and left when the using block ends, even if the read
                // throws.
                using (new DocumentContext(Document.Current.AcDocument))
                {
                    AcPoint.GetXYZ(ref x, ref y, ref z);
                }
                return Autodesk.DesignScript.Geometry.Point.ByCoordinates(x, y, z);
            }
        }

        public double Elevation => AcPoint.Elevation;

        public double Offset => AcPoint.Offset;

        public bool IsHidden => AcPoint.IsHidden;

        public double Station => AcPoint.Station;

        public bool IsLoopPoint => AcPoint.IsLoopPoint;

        internal SubassemblyPoint(Point point)
        {
            this.AcPoint = point;
        }

        public override string ToString()
        {
            return string.Format("SubassemblyPoint(Codes={0})", string.Join(", ", Codes));
        }
    }
}
