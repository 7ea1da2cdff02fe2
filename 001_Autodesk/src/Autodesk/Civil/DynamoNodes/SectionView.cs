/*
 * Wraps a Civil 3D section view as a Dynamo node object. It collects the section views in a block,
 * builds their XY extents, maps drawing XY to offset and elevation, and finds the view's station
 * and alignment through its sample line. Two static methods build coordinate systems: ToModel from
 * the view's own offset and elevation at the drawing origin, and ToProject from the alignment
 * frame at the sample line's station. Database access runs inside a DocumentContext on the current
 * document. Several of the methods log failures and return null instead of throwing.
 */
using System.Collections.Generic;

using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp;
using Autodesk.AutoCAD.DynamoApp.Services;

using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Autodesk.DesignScript.Runtime;
using DynamoServices;

using AcDynDocument = Autodesk.AutoCAD.DynamoNodes.Document;

namespace Autodesk.Civil.DynamoNodes
{
    [RegisterForTrace]
    public class SectionView : CivilObject
    {
        internal DatabaseServices.SectionView AcSectionView => AcObject as DatabaseServices.SectionView;
        public string Name => AcSectionView.Name;
        internal SectionView(DatabaseServices.SectionView sectionview, bool isDynamoOwned) : base(sectionview, isDynamoOwned)
        {
        }

        /// <summary>
        /// Finds the offset and elevation at drawing point (0,0) and places the origin at their
        /// negation, keeping the world X and Y axes. If (0,0) reads as offset -50 and elevation
        /// 100, the origin is (50,-100).
        /// </summary>
        public static CoordinateSystem ToModel(SectionView sectionView)
        {
            try
            {
                var Origin = sectionView.FindOffsetAndElevationAtXY(0, 0);
                var CS = CoordinateSystem.ByOriginVectors(Point.ByCoordinates(-Origin["Offset"], -Origin["Elevation"]), Vector.XAxis(), Vector.YAxis());
                return CS;
            }
            catch (System.Exception e) { Log.Instance.Exception(e); return null; }
        }

        /// <summary>
        /// Takes the alignment's frame at the sample line station with zero offset. The origin and
        /// X axis are kept, and the frame's Z axis becomes the new Y axis. The temporary frame is
        /// disposed once the copy has been built.
        /// </summary>
        public static CoordinateSystem ToProject(SectionView sectionView)
        {
            try
            {
                using (var CS = sectionView.Alignment().CoordinateSystemByStationOffset(sectionView.Station(), 0))
                { return CoordinateSystem.ByOriginVectors(CS.Origin, CS.XAxis, CS.ZAxis); }
            }
            catch (System.Exception e) { Log.Instance.Exception(e); }
            return null;
        }

        public static List<SectionView> GetSectionViews(Block block)
        {
            // A null block yields null. If an error occurs during the scan, it is logged and the
            // views collected so far are returned.
            if (block == null) return null;
            List<SectionView> NodeSectionViews = new List<SectionView>();
            try
            {
                using (new DocumentContext(AcDynDocument.Current.AcDocument))
                {                    
                    if (block != null)
                    {
                        foreach (Object obj in block.Objects)
                        {
                            if (obj.InternalDBObject is DatabaseServices.SectionView)
                            {
                                NodeSectionViews.Add(new SectionView((DatabaseServices.SectionView)obj.InternalDBObject, false));
                            }
                        }
                    }
                }
            }
            catch (System.Exception e)
            { Log.Instance.Exception(e); }
            return NodeSectionViews;
        }

        //Get Bounding Box for Section View by 4 Corners
        public Rectangle Extents()
        {
            // The corner order matches the profile view extents; any failure is logged and null is
            // returned.
            try
            {
                Extents3d bounds = AcSectionView.GeometricExtents;
                Point CornerMin = Point.ByCoordinates(System.Convert.ToDouble(bounds.MinPoint.X), System.Convert.ToDouble(bounds.MinPoint.Y), 0);
                Point CornerTL = Point.ByCoordinates(System.Convert.ToDouble(bounds.MinPoint.X), System.Convert.ToDouble(bounds.MaxPoint.Y), 0);
                Point CornerMax = Point.ByCoordinates(System.Convert.ToDouble(bounds.MaxPoint.X), System.Convert.ToDouble(bounds.MaxPoint.Y), 0);
                Point CornerBR = Point.ByCoordinates(System.Convert.ToDouble(bounds.MaxPoint.X), System.Convert.ToDouble(bounds.MinPoint.Y), 0);
                Rectangle SectionExtents = Rectangle.ByCornerPoints(CornerMin, CornerTL, CornerMax, CornerBR);
                CornerMin.Dispose();
                CornerTL.Dispose();
                CornerMax.Dispose();
                CornerBR.Dispose();
                return SectionExtents;
            }
            catch (System.Exception e)
            { Log.Instance.Exception(e); }
            return null;
        }

        public double Station()
        {
            using (DocumentContext dc = new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                // The station is taken from the sample line the view belongs to. If that id does
                // not open as a sample line, the next line throws.
                Autodesk.Civil.DatabaseServices.SampleLine sampleLine = dc.Transaction.GetObject(AcSectionView.SampleLineId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.SampleLine;
                return sampleLine.Station;
            }
        }

        public Alignment Alignment()
        {
            string alignmentName = null;
            using (DocumentContext dc = new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                CivilDocument civilDoc = CivilDocument.GetCivilDocument(dc.Database);
                ObjectIdCollection alignmentIds = civilDoc.GetAlignmentIds();
                var sampleLine = dc.Transaction.GetObject(AcSectionView.SampleLineId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.SampleLine;
                // Every alignment and each of its sample line groups are scanned for the group
                // holding this view's sample line. The loops do not stop at a match, so the last
                // matching alignment wins.
                foreach (ObjectId alignmentId in alignmentIds)
                {
                    var align = dc.Transaction.GetObject(alignmentId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                    ObjectIdCollection sampleLineGroupIds = align.GetSampleLineGroupIds();
                    foreach (ObjectId groupId in sampleLineGroupIds)
                    {
                        if (sampleLine.GroupId == groupId)
                        {
                            alignmentName = align.Name;
                        }
                    }
                }
            }
            // The name is read while the alignment is open; the result is re-resolved by it into a
            // node object, and with no match the name stays null.
            return Selection.AlignmentByName(alignmentName, AcDynDocument.Current);
        }

        [MultiReturn("Offset", "Elevation")]
        public Dictionary<string, double> FindOffsetAndElevationAtXY(double X, double Y)
        {
            // Both values start as NaN, so an unset output stays NaN. The dictionary is built
            // after the context closes because it holds only plain doubles.
            double offset = double.NaN;
            double elevation = double.NaN;
            using (new DocumentContext(AcDynDocument.Current.AcDocument))
            {
                AcSectionView.FindOffsetAndElevationAtXY(X, Y, ref offset, ref elevation);
            }
            return new Dictionary<string, double>
                {
                    {"Offset", offset },
                    {"Elevation", elevation }
                };
        }

        /// <summary>
        /// The station is formatted to three decimals, so 1234.5 shows as "1234.500". Each call
        /// opens the sample line again.
        /// </summary>
        public override string ToString()
        {
            return $"SectionView(Name={Name}, Station={this.Station():0.000})";
        }
    }
}
