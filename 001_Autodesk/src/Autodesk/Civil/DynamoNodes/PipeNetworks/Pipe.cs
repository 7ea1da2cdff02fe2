/*
 * Wraps a Civil 3D pipe database object for Dynamo and exposes a snapshot of its properties,
 * derived elevations and geometry. The constructor and Update copy the pipe's values into private
 * fields, isolating most individual reads in their own try/catch so that one failing getter leaves
 * only that field at its default. Most getters return these cached fields, so they are only as
 * current as the last constructor or Update call. Curve2D, AlignmentReference and SurfaceReference
 * read the live object instead. Mutating methods open the object for write inside a
 * DocumentContext, make one change, downgrade it again, then refresh the cache or return a freshly
 * built wrapper.
 */
using System;
using System.Collections.Generic;
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Line = Autodesk.DesignScript.Geometry.Line;
using Autodesk.Consulting;
using DynamoServices;
using AcGeometry = Autodesk.AutoCAD.Geometry;
using AcDb = Autodesk.AutoCAD.DatabaseServices;
using AcGeo = Autodesk.AutoCAD.DynamoNodes.GeometryConversion;

namespace Autodesk.Civil.DynamoNodes.PipeNetworks
{
    /// <summary>
    /// Dynamo-facing pipe node. Connected structures are wrapped as separate Structure objects
    /// built when this wrapper is filled, and the curve data depends on the pipe's sub-entity type
    /// at that moment.
    /// </summary>
    [RegisterForTrace]
    public class Pipe : CivilObject
    {
        /// <summary>
        /// Copied from the pipe's NetworkName. It stays null if that read throws.
        /// </summary>
        private string networkName;
        public string PipeNetworkName { get { return networkName; } }

        private string name;
        public string Name { get { return name; } }

        /// <summary>
        /// Endpoints are converted from AutoCAD points. Center, mid-point and the two angles are
        /// filled only for a Curved pipe whose 2D curve is non-null and whose radius is non-zero,
        /// and they are reset to null or 0 for every other sub-entity type.
        /// </summary>
        private Point _startPoint;
        private Point _endPoint;
        private Point _center;
        private Point _midPoint;
        private double _startAngle;
        private double _endAngle;
        /// <summary>
        /// Set true for each non-Curved pipe and false for a curved pipe whose arc was read. In the
        /// constructor, a curved pipe without a usable arc keeps the default false.
        /// </summary>
        private bool _isLinear;

        public Point StartPoint { get { return _startPoint; } }
        public Point EndPoint { get { return _endPoint; } }
        public Point MidPoint { get { return _midPoint; } }
        /// <summary>
        /// Angles as reported by the CircularArc2d of a curved pipe, and 0 otherwise.
        /// </summary>
        public double StartAngle { get { return _startAngle; } }
        public double EndAngle { get { return _endAngle; } }
        public Point Center { get { return _center; } }
        public bool IsLinear { get { return _isLinear; } }

        /// <summary>
        /// Snapshot of the pipe's properties. _shape and _partType hold the ToString text of enum
        /// values, and numbers are 0 wherever the read failed.
        /// </summary>
        private string _shape;
        private double _coverOfEndpoint;
        private double _coverOfStartPoint;
        private double _endOffset;
        private double _endStation;
        /// <summary>
        /// Null when the pipe has no end connection or the connected object is not a Structure.
        /// </summary>
        private Structure _endStructure;
        private double _hydraulicGradeLineDown;
        private double _hydraulicGradeLineUp;
        private double _innerDiameterOrWidth;
        private double _innerHeight;
        private double _length2DCenterToCenter;
        private double _length2DToInsideEdge;
        private double _length3DCenterToCenter;
        private double _length3DToInsideEdge;
        private string _material;
        private double _maximumCover;
        private double _minimumCover;
        private double _outerDiameterOrWidth;
        private double _outerHeight;
        private string _partDescription;
        private string _partSizeName;
        private string _partSubType;
        private string _partType;
        private double _radius;
        private double _slope;
        private double _startOffset;
        private double _startStation;
        private Structure _startStructure;
        private double _wallThickness;

        public string Shape { get { return _shape; } }
        public double CoverOfEndpoint { get { return _coverOfEndpoint; } }
        public double CoverOfStartPoint { get { return _coverOfStartPoint; } }
        public double EndOffset { get { return _endOffset; } }
        public double EndStation { get { return _endStation; } }
        public Structure EndStructure { get { return _endStructure; } }
        /// <summary>
        /// HGL is short for the hydraulic grade line values held in the two fields above.
        /// </summary>
        public double HGLDown { get { return _hydraulicGradeLineDown; } }
        public double HGLUp { get { return _hydraulicGradeLineUp; } }
        public double InnerDiameterOrWidth { get { return _innerDiameterOrWidth; } }
        public double InnerHeight { get { return _innerHeight; } }
        public double Length2DCenterToCenter { get { return _length2DCenterToCenter; } }
        public double Length2DToInsideEdge { get { return _length2DToInsideEdge; } }
        public double Length3DCenterToCenter { get { return _length3DCenterToCenter; } }
        public double Length3DToInsideEdge { get { return _length3DToInsideEdge; } }
        public string Material { get { return _material; } }
        public double MaximumCover { get { return _maximumCover; } }
        public double MinimumCover { get { return _minimumCover; } }
        public double OuterDiameterOrWidth { get { return _outerDiameterOrWidth; } }
        public double OuterHeight { get { return _outerHeight; } }
        public string PartDescription { get { return _partDescription; } }
        public string PartSizeName { get { return _partSizeName; } }

        /// <summary>
        /// Looks the cached size name up again on every read. For each parts list of the current
        /// Dynamo document and each pipe family in it, the first family whose PartSizeByName
        /// returns non-null wins. It returns null if no family has a size with that name.
        /// </summary>
        public PartSize PartSize
        {
            get
            {
                PartSize output = null;
                // The search runs over the current document, not over this pipe's own database.
                IList<PartsList> partsLists = Selection.PartsLists(Autodesk.AutoCAD.DynamoNodes.Document.Current);
                foreach (PartsList partsList in partsLists)
                {
                    IList<PartFamily> families = Selection.PartPipeFamilies(partsList);
                    // Lists with no pipe families are skipped without a lookup.
                    if (families.Count > 0)
                    {
                        foreach (PartFamily family in families)
                        {
                            IList<PartSize> sizes = Selection.PartSizes(family);
                            if (sizes.Count > 0)
                            {
                                // A null result moves the search on to the next family.
                                output = Selection.PartSizeByName(family, _partSizeName);
                                if (output != null)
                                    break;
                            }
                        }
                    }
                    // Leaves the outer loop too, so the first match across all parts lists is
                    // kept.
                    if (output != null)
                        break;
                }
                return output;
            }
        }

        public string PartSubType { get { return _partSubType; } }
        public string PartType { get { return _partType; } }
        public double Radius { get { return _radius; } }
        public double Slope { get { return _slope; } }
        public double StartOffset { get { return _startOffset; } }
        public double StartStation { get { return _startStation; } }
        public Structure StartStructure { get { return _startStructure; } }
        public double WallThickness { get { return _wallThickness; } }

        /// <summary>
        /// Treats StartPoint.Z as the pipe axis, so the inside bottom lies half the inner height
        /// below it. Example: Z 10.0 with InnerHeight 0.6 gives 9.7.
        /// </summary>
        public double StartInvert { get { return StartPoint.Z - (InnerHeight/2); } }
        /// <summary>
        /// The Actual variants divide the half-height by cos(atan(Slope)), the vertical distance
        /// from the axis to the wall of a sloped pipe. Example: Slope 0.75 gives cos(atan(0.75)) =
        /// 0.8, so with InnerHeight 0.6 the offset is 0.375 instead of 0.3.
        /// </summary>
        public double ActualStartInvert { get { return StartPoint.Z - (InnerHeight / 2 / Math.Cos(Math.Atan(Slope))); } }
        /// <summary>
        /// Same rule at the end point. A failed InnerHeight read leaves it 0, which makes inverts
        /// and obverts equal the axis elevation.
        /// </summary>
        public double EndInvert { get { return EndPoint.Z - (InnerHeight / 2); } }
        public double ActualEndInvert { get { return EndPoint.Z - (InnerHeight / 2 / Math.Cos(Math.Atan(Slope))); } }
        /// <summary>
        /// Inside top of the pipe, half the inner height above the axis. Example: Z 10.0 with
        /// InnerHeight 0.6 gives 10.3.
        /// </summary>
        public double StartObvert { get { return StartPoint.Z + (InnerHeight / 2); } }
        public double EndObvert { get { return EndPoint.Z + (InnerHeight / 2); } }
        /// <summary>
        /// Uses the same slope factor as the Actual inverts. cos(atan(s)) is the same for s and -s,
        /// so the direction of fall does not matter, and Slope 0 gives factor 1, matching the plain
        /// values.
        /// </summary>
        public double ActualStartObvert { get { return StartPoint.Z + (InnerHeight / 2 / Math.Cos(Math.Atan(Slope))); } }
        public double ActualEndObvert { get { return EndPoint.Z + (InnerHeight / 2 / Math.Cos(Math.Atan(Slope))); } }

        /// <summary>
        /// Builds new 3D geometry on every read from the cached points. A curved pipe is rebuilt as
        /// the arc that best fits start, mid and end, where the mid-point Z is the average of the
        /// endpoint elevations.
        /// </summary>
        public Curve Curve
        {
            get
            {
                if (IsLinear)
                    return Line.ByStartPointEndPoint(StartPoint, EndPoint);
                else
                {
                    return Arc.ByBestFitThroughPoints(new Point[] { StartPoint, MidPoint, EndPoint });
                }
            }
        }

        /// <summary>
        /// Reads the live sub-entity type and 2D curve, not the cache, and logs the type on each
        /// call. Curved pipes convert as an arc, while Flex and Segmented pipes go through the
        /// general curve conversion.
        /// </summary>
        public Curve Curve2D
        {
            get
            {
                if (this.Internal.SubEntityType == PipeSubEntityType.Curved)
                {
                    Log.Instance.Info(this.Name + " is Curved");
                    return Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToArc(this.Internal.Curve2d);
                }
                else if (this.Internal.SubEntityType == PipeSubEntityType.Flex)
                {
                    Log.Instance.Info(this.Name + " is Flex");
                    return Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToCurve(this.Internal.Curve2d);
                }
                else if (this.Internal.SubEntityType == PipeSubEntityType.Segmented)
                {
                    Log.Instance.Info(this.Name + " is Segmented");
                    return Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToCurve(this.Internal.Curve2d);
                }
                else
                {
                    Log.Instance.Info(this.Name + " is Straight");
                    // Any other type becomes a line through the XY of the cached endpoints, built
                    // with two-coordinate points that lie at Z 0.
                    return Line.ByStartPointEndPoint(Point.ByCoordinates(StartPoint.X, StartPoint.Y), Point.ByCoordinates(EndPoint.X, EndPoint.Y));
                }
            }
        }

        /// <summary>
        /// Converted from the pipe's 3D body. It stays null if that conversion throws.
        /// </summary>
        private Solid _solid;
        public Solid Solid { get { return _solid; } }

        /// <summary>
        /// Pairs the cached solid with a newly built Curve. The solid entry may be null.
        /// </summary>
        public Autodesk.DesignScript.Geometry.Geometry[] Geometry { get { return new Autodesk.DesignScript.Geometry.Geometry[] { Solid, Curve }; } }

        /// <summary>
        /// Both references are read from the live object, so they reflect changes made through
        /// SetRefAlignment or SetRefSurface without an Update.
        /// </summary>
        public string AlignmentReference { get { return Internal.RefAlignmentName; } }
        public string SurfaceReference { get { return Internal.RefSurfaceName; } }

        /// <summary>
        /// Casts the base object on every access. It is null if AcObject is not a Civil pipe.
        /// </summary>
        internal Autodesk.Civil.DatabaseServices.Pipe Internal
        {
            get { return AcObject as Autodesk.Civil.DatabaseServices.Pipe; }
        }

        /// <summary>
        /// Fills every cached field from the given pipe. Structure lookups and the curve block sit
        /// outside any try/catch, so their exceptions escape the constructor while plain property
        /// reads fail silently.
        /// </summary>
        internal Pipe(Autodesk.Civil.DatabaseServices.Pipe pipe, bool isDynamoOwned) 
            : base(pipe, isDynamoOwned)
        {
            // Each getter has its own try/catch so that one property throwing does not stop the
            // rest. The field then keeps its default.
            try
            {
                this._startPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(pipe.StartPoint);
            }
            catch
            { }
            try
            {
                this._endPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(pipe.EndPoint);
            }
            catch
            { }
            try
            {
                this.networkName = pipe.NetworkName;
            }
            catch
            { }
            try
            {
                this.name = pipe.Name;
            }
            catch
            { }
            try
            {
                this._shape = pipe.CrossSectionalShape.ToString();
            }
            catch
            { }
            try
            {
                this._coverOfEndpoint = pipe.CoverOfEndpoint;
            }
            catch
            { }
            try
            {
                this._coverOfStartPoint = pipe.CoverOfStartPoint;
            }
            catch
            { }
            try
            {
                this._endOffset = pipe.EndOffset;
            }
            catch
            { }
            try
            {
                this._endStation = pipe.EndStation;
            }
            catch
            { }
            // A Null id means no structure is connected at the end. Otherwise the structure is
            // opened read-only in its own DocumentContext, which is disposed before the next
            // property is read.
            if (pipe.EndStructureId != AcDb.ObjectId.Null)
            {
                Autodesk.Civil.DatabaseServices.Structure str = null;
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.AcDatabase))
                {
                    // The as-cast yields null for an object that is not a Structure, leaving
                    // _endStructure null.
                    str = mgr.Transaction.GetObject(pipe.EndStructureId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Structure;
                    if (str != null)
                    {
                        // Passes false for isDynamoOwned, unlike ConnectToPipe, which passes true
                        // for the structure it creates.
                        this._endStructure = new Structure(str, false);
                    }
                }
            }
            else
            {
                this._endStructure = null;
            }
            try
            {
                this._hydraulicGradeLineDown = pipe.HydraulicGradeLineDown;
            }
            catch
            { }
            try
            {
                this._hydraulicGradeLineUp = pipe.HydraulicGradeLineUp;
            }
            catch
            { }
            try
            {
                this._innerDiameterOrWidth = pipe.InnerDiameterOrWidth;
            }
            catch
            { }
            try
            {
                this._innerHeight = pipe.InnerHeight;
            }
            catch
            { }
            try
            {
                this._length2DCenterToCenter = pipe.Length2DCenterToCenter;
            }
            catch
            { }
            try
            {
                this._length2DToInsideEdge = pipe.Length2DToInsideEdge;
            }
            catch
            { }
            try
            {
                this._length3DCenterToCenter = pipe.Length3DCenterToCenter;
            }
            catch
            { }
            try
            {
                this._length3DToInsideEdge = pipe.Length3DToInsideEdge;
            }
            catch
            { }
            try
            {
                this._material = pipe.Material;
            }
            catch
            { }
            try
            {
                this._maximumCover = pipe.MaximumCover;
            }
            catch
            { }
            try
            {
                this._minimumCover = pipe.MinimumCover;
            }
            catch
            { }
            try
            {
                this._outerDiameterOrWidth = pipe.OuterDiameterOrWidth;
            }
            catch
            { }
            try
            {
                this._outerHeight = pipe.OuterHeight;
            }
            catch
            { }
            try
            {
                this._partDescription = pipe.PartDescription;
            }
            catch
            { }
            try
            {
                this._partSizeName = pipe.PartSizeName;
            }
            catch
            { }
            try
            {
                this._partSubType = pipe.PartSubType;
            }
            catch
            { }
            try
            {
                this._partType = pipe.PartType.ToString();
            }
            catch
            { }
            try
            {
                this._radius = pipe.Radius;
            }
            catch
            { }
            try
            {
                this._slope = pipe.Slope;
            }
            catch
            { }
            try
            {
                this._startOffset = pipe.StartOffset;
            }
            catch
            { }
            try
            {
                this._startStation = pipe.StartStation;
            }
            catch
            { }
            // Start counterpart of the end-structure lookup, with the same Null check and
            // read-only open.
            if (pipe.StartStructureId != AcDb.ObjectId.Null)
            {
                Autodesk.Civil.DatabaseServices.Structure str = null;
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.AcDatabase))
                {
                    str = mgr.Transaction.GetObject(pipe.StartStructureId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Structure;
                    if (str != null)
                    {
                        this._startStructure = new Structure(str, false);
                    }
                }
            }
            else
            {
                this._startStructure = null;
            }
            try
            {
                this._wallThickness = pipe.WallThickness;
            }
            catch
            { }
            // Reads Radius from the pipe directly rather than from _radius. The direct cast to
            // CircularArc2d throws if the 2D curve is another curve type.
            if (pipe.SubEntityType == PipeSubEntityType.Curved)
            {
                if (pipe.Curve2d != null && pipe.Radius != 0.0)
                {
                    AcGeometry.CircularArc2d curve = (AcGeometry.CircularArc2d)pipe.Curve2d;
                    this._center = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(curve.Center);
                    this._startAngle = curve.StartAngle;
                    this._endAngle = curve.EndAngle;
                    // Find the mid-point along the arc, and use its Z value to acquire a 3D point.
                    // We do this to steer clear of problems with poorly defined arcs.
                    var midpoint = curve.EvaluatePoint((curve.GetParameterOf(curve.StartPoint) + curve.GetParameterOf(curve.EndPoint)) * 0.5);
                    // The elevation is the mean of the endpoint Z values. Example: start Z 10 and
                    // end Z 12 give a mid-point Z of 11.
                    var midpoint3d = new AcGeometry.Point3d(midpoint.X, midpoint.Y, 0.5 * (pipe.EndPoint.Z + pipe.StartPoint.Z));
                    this._midPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(midpoint3d);
                    this._isLinear = false;
                }
            }
            else
            {
                // Non-curved pipes drop any arc data so that IsLinear selects the straight-line
                // Curve.
                this._midPoint = null;
                this._center = null;
                this._startAngle = 0;
                this._endAngle = 0;
                this._isLinear = true;
            }
            // Converting the body is attempted last. On failure _solid keeps its previous value,
            // which is null in a new wrapper.
            try
            {
                _solid = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToSolid(pipe.Solid3dBody);
            }
            catch
            { }
        }

        /// <summary>
        /// Re-reads the same properties in the same order as the constructor, from the live
        /// Internal object, and returns this so calls can be chained. A curved pipe without a
        /// usable arc keeps the arc fields and IsLinear from the previous fill.
        /// </summary>
        internal Pipe Update()
        {
            try
            {
                this._startPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(Internal.StartPoint);
            }
            catch
            { }
            try
            {
                this._endPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(Internal.EndPoint);
            }
            catch
            { }
            try
            {
                this.networkName = Internal.NetworkName;
            }
            catch
            { }
            try
            {
                this.name = Internal.Name;
            }
            catch
            { }
            try
            {
                this._shape = Internal.CrossSectionalShape.ToString();
            }
            catch
            { }
            try
            {
                this._coverOfEndpoint = Internal.CoverOfEndpoint;
            }
            catch
            { }
            try
            {
                this._coverOfStartPoint = Internal.CoverOfStartPoint;
            }
            catch
            { }
            try
            {
                this._endOffset = Internal.EndOffset;
            }
            catch
            { }
            try
            {
                this._endStation = Internal.EndStation;
            }
            catch
            { }
            // Each refresh builds new Structure wrappers, so Structure objects obtained earlier
            // are not the ones now held.
            if (Internal.EndStructureId != AcDb.ObjectId.Null)
            {
                Autodesk.Civil.DatabaseServices.Structure str = null;
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.AcDatabase))
                {
                    str = mgr.Transaction.GetObject(Internal.EndStructureId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Structure;
                    if (str != null)
                    {
                        this._endStructure = new Structure(str, false);
                    }
                }
            }
            else
            {
                this._endStructure = null;
            }
            try
            {
                this._hydraulicGradeLineDown = Internal.HydraulicGradeLineDown;
            }
            catch
            { }
            try
            {
                this._hydraulicGradeLineUp = Internal.HydraulicGradeLineUp;
            }
            catch
            { }
            try
            {
                this._innerDiameterOrWidth = Internal.InnerDiameterOrWidth;
            }
            catch
            { }
            try
            {
                this._innerHeight = Internal.InnerHeight;
            }
            catch
            { }
            try
            {
                this._length2DCenterToCenter = Internal.Length2DCenterToCenter;
            }
            catch
            { }
            try
            {
                this._length2DToInsideEdge = Internal.Length2DToInsideEdge;
            }
            catch
            { }
            try
            {
                this._length3DCenterToCenter = Internal.Length3DCenterToCenter;
            }
            catch
            { }
            try
            {
                this._length3DToInsideEdge = Internal.Length3DToInsideEdge;
            }
            catch
            { }
            try
            {
                this._material = Internal.Material;
            }
            catch
            { }
            try
            {
                this._maximumCover = Internal.MaximumCover;
            }
            catch
            { }
            try
            {
                this._minimumCover = Internal.MinimumCover;
            }
            catch
            { }
            try
            {
                this._outerDiameterOrWidth = Internal.OuterDiameterOrWidth;
            }
            catch
            { }
            try
            {
                this._outerHeight = Internal.OuterHeight;
            }
            catch
            { }
            try
            {
                this._partDescription = Internal.PartDescription;
            }
            catch
            { }
            try
            {
                this._partSizeName = Internal.PartSizeName;
            }
            catch
            { }
            try
            {
                this._partSubType = Internal.PartSubType;
            }
            catch
            { }
            try
            {
                this._partType = Internal.PartType.ToString();
            }
            catch
            { }
            try
            {
                this._radius = Internal.Radius;
            }
            catch
            { }
            try
            {
                this._slope = Internal.Slope;
            }
            catch
            { }
            try
            {
                this._startOffset = Internal.StartOffset;
            }
            catch
            { }
            try
            {
                this._startStation = Internal.StartStation;
            }
            catch
            { }
            if (Internal.StartStructureId != AcDb.ObjectId.Null)
            {
                Autodesk.Civil.DatabaseServices.Structure str = null;
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.AcDatabase))
                {
                    str = mgr.Transaction.GetObject(Internal.StartStructureId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Structure;
                    if (str != null)
                    {
                        this._startStructure = new Structure(str, false);
                    }
                }
            }
            else
            {
                this._startStructure = null;
            }
            try
            {
                this._wallThickness = Internal.WallThickness;
            }
            catch
            { }
            // Same curve handling as the constructor, here using Internal's radius and endpoint
            // elevations.
            if (Internal.SubEntityType == PipeSubEntityType.Curved)
            {
                if (Internal.Curve2d != null && Internal.Radius != 0.0)
                {
                    AcGeometry.CircularArc2d curve = (AcGeometry.CircularArc2d)Internal.Curve2d;
                    this._center = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(curve.Center);
                    this._startAngle = curve.StartAngle;
                    this._endAngle = curve.EndAngle;
                    // Find the mid-point along the arc, and use its Z value to acquire a 3D point.
                    // We do this to steer clear of problems with poorly defined arcs.
                    var midpoint = curve.EvaluatePoint((curve.GetParameterOf(curve.StartPoint) + curve.GetParameterOf(curve.EndPoint)) * 0.5);
                    var midpoint3d = new AcGeometry.Point3d(midpoint.X, midpoint.Y, 0.5 * (Internal.EndPoint.Z + Internal.StartPoint.Z));
                    this._midPoint = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToPoint(midpoint3d);
                    this._isLinear = false;
                }
            }
            else
            {
                this._midPoint = null;
                this._center = null;
                this._startAngle = 0;
                this._endAngle = 0;
                this._isLinear = true;
            }
            try
            {
                _solid = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToSolid(Internal.Solid3dBody);
            }
            catch
            { }
            // The same instance is returned, so references held by callers see the refreshed
            // fields.
            return this;
        }

        /// <summary>
        /// Connects the start connector to the given structure inside an open-for-write window. Any
        /// exception, including a null structure, returns false. It does not call Update, so
        /// StartStructure keeps its cached value until a refresh.
        /// </summary>
        public bool ConnectStartToStructure(Structure structure)
        {
            try
            {
                this.Internal.UpgradeOpen();
                this.Internal.ConnectToStructure(ConnectorPositionType.Start, structure.InternalObjectId, true);
                this.Internal.DowngradeOpen();
            }
            catch
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// End counterpart of ConnectStartToStructure, with the same false-on-exception result and
        /// no cache refresh.
        /// </summary>
        public bool ConnectEndToStructure(Structure structure)
        {
            try
            {
                this.Internal.UpgradeOpen();
                this.Internal.ConnectToStructure(ConnectorPositionType.End, structure.InternalObjectId, true);
                this.Internal.DowngradeOpen();
            }
            catch
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Joins this pipe to another through a new structure of the given size. It picks whichever
        /// endpoint pair of the four is closest, using the cached points. Example: start (0,0,0)
        /// and end (10,0,0) against other start (20,0,0) and end (11,0,0) give d1 20, d2 11, d3 10
        /// and d4 1, so the ends connect. It returns the new structure wrapped with isDynamoOwned
        /// true, or null if connecting throws.
        /// </summary>
        public Structure ConnectToPipe(Pipe other, PartSize structureSize, bool applyRules = true)
        {
            AcDb.ObjectId resultId = AcDb.ObjectId.Null;
            Autodesk.Civil.DatabaseServices.Structure str = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.AcDatabase))
            {
                // The write upgrade happens before the try, and the downgrade comes only after the
                // context is disposed.
                this.Internal.UpgradeOpen();
                try
                {
                    var sp = StartPoint;
                    var ep = EndPoint;
                    var ojp = other.StartPoint;
                    var ojep = other.EndPoint;
                    var d1 = sp.DistanceTo(ojp);
                    var d2 = sp.DistanceTo(ojep);
                    var d3 = ep.DistanceTo(ojp);
                    var d4 = ep.DistanceTo(ojep);
                    // Ties go to the first branch in the order start-start, start-end, end-start,
                    // end-end.
                    if (d1 <= d2 && d1 <= d3 && d1 <= d4)
                    {
                        Internal.ConnectToPipe(ConnectorPositionType.Start, other.InternalObjectId, ConnectorPositionType.Start, structureSize.AeccPartFamily.ObjectId, structureSize.Internal.ObjectId, out resultId, applyRules, true);
                    }
                    else if (d2 <= d1 && d2 <= d3 && d2 <= d4)
                    {
                        Internal.ConnectToPipe(ConnectorPositionType.Start, other.InternalObjectId, ConnectorPositionType.End, structureSize.AeccPartFamily.ObjectId, structureSize.Internal.ObjectId, out resultId, applyRules, true);
                    }
                    else if (d3 <= d1 && d3 <= d2 && d3 <= d4)
                    {
                        Internal.ConnectToPipe(ConnectorPositionType.End, other.InternalObjectId, ConnectorPositionType.Start, structureSize.AeccPartFamily.ObjectId, structureSize.Internal.ObjectId, out resultId, applyRules, true);
                    }
                    else if (d4 <= d1 && d4 <= d2 && d4 <= d3)
                    {
                        Internal.ConnectToPipe(ConnectorPositionType.End, other.InternalObjectId, ConnectorPositionType.End, structureSize.AeccPartFamily.ObjectId, structureSize.Internal.ObjectId, out resultId, applyRules, true);
                    }
                    else
                    {
                        throw new Exception("Condition unresolved");
                    }
                }
                catch
                {
                    return null;
                }
                // resultId comes from ConnectToPipe's out parameter, and the new structure is
                // opened for write in the same transaction.
                str = mgr.Transaction.GetObject(resultId, AcDb.OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Structure;
            }
            this.Internal.DowngradeOpen();
            return new Structure(str, true);
        }

        /// <summary>
        /// Converts the Dynamo point, writes it inside a DocumentContext, then runs Update so the
        /// cached fields match. A failure is logged and rethrown as a plain Exception carrying the
        /// original message, in which case Update is skipped.
        /// </summary>
        public Pipe SetStartPoint(Point point)
        {
            try
            {
                using (new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.StartPoint = AcGeo.DynamoToAutoCAD.ToPoint3d(point);
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
                throw new Exception(string.Format("SetStartPoint Failed: {0}", ex.Message));
            }
            this.Update();
            return this;
        }

        /// <summary>
        /// Inverse of StartInvert and EndInvert: each new Z is the invert plus half the inner
        /// height, and X and Y are kept. Example: invert 9.7 with InnerHeight 0.6 gives Z 10.0.
        /// </summary>
        public Pipe SetInverts(double startInvert, double endInvert)
        {
            // Both new points are computed before either setter runs. Each setter calls Update,
            // which would otherwise change StartPoint or InnerHeight between the two computations.
            Point newStartPoint = Autodesk.DesignScript.Geometry.Point.ByCoordinates(StartPoint.X, StartPoint.Y, startInvert + InnerHeight / 2);
            Point newEndPoint = Autodesk.DesignScript.Geometry.Point.ByCoordinates(EndPoint.X, EndPoint.Y, endInvert + InnerHeight / 2);
            SetStartPoint(newStartPoint);
            SetEndPoint(newEndPoint);
            // The temporary points are disposed once both writes are done, and the final Update
            // refreshes the cache a third time.
            newStartPoint.Dispose();
            newEndPoint.Dispose();
            Update();
            return this;
        }

        /// <summary>
        /// Location 0 replaces the start invert and 1 the end invert, while the other end keeps its
        /// current cached invert. Example: inverts 9.7 and 9.5 with location 1 and 9.0 call
        /// SetInverts(9.7, 9.0).
        /// </summary>
        public Pipe SetInvertAtLocation(int location, double invert)
        {
            double start = StartInvert;
            double end = EndInvert;

            if (location == 0)
                start = invert;
            else if (location == 1)
                end = invert;
            else
                throw new Exception("Use 0 to change the invert at the start or 1 to change the invert at the end");

            SetInverts(start, end);
            return this;
        }

        /// <summary>
        /// Sets one invert through SetInverts, then keeps calling SetInvertAtLocation until the
        /// cached invert at that end lies within the tolerance of the target.
        /// </summary>
        private Pipe SetActualInvertAtLocation(int location, double invert)
        {
            // Absolute gap, in drawing units, that ends the repeat loops below.
            double tolerance = 0.00001;

            double oldActualDifferenceInInvert = EndInvert - StartInvert;

            double oldLength = Internal.Length2DCenterToCenter;

            double actualDifferenceToRemove = 0;

            double newSlope = Slope;

            double newStart = StartInvert;
            double newEnd = EndInvert;

            if (location == 0)
            {
                actualDifferenceToRemove = invert - StartInvert;
                newStart = invert;
            }
            else if (location == 1)
            {
                actualDifferenceToRemove = invert - EndInvert;
                newEnd = invert;
            }
            else
                throw new Exception("Use 0 to change the invert at the start or 1 to change the invert at the end");

            newSlope = (oldActualDifferenceInInvert - actualDifferenceToRemove) / oldLength;

            SetInverts(newStart, newEnd);


            // Each pass rewrites the same target, and the loop ends only once the refreshed cache
            // reports a value within tolerance.
            if (location == 0)
            {
                while (Math.Abs(StartInvert - invert) > tolerance)
                {
                    SetInvertAtLocation(location, invert);
                }
            }
            else if (location == 1)
            {
                while (Math.Abs(EndInvert - invert) > tolerance)
                {
                    SetInvertAtLocation(location, invert);
                }
            }
            return this;
        }


        /// <summary>
        /// Same write-and-refresh steps as SetStartPoint. It returns a new non-owned wrapper around
        /// the same database pipe rather than this.
        /// </summary>
        public Pipe SetEndPoint(Point point)
        {
            try
            {
                using (new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.EndPoint = AcGeo.DynamoToAutoCAD.ToPoint3d(point);
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
                throw new Exception(string.Format("SetEndPoint Failied: {0}", ex.Message));
            }
            this.Update();
            return new Pipe(this.Internal, false);
        }

        /// <summary>
        /// Rejects sizes from a family whose domain is not Pipe before anything is opened. Swap
        /// failures are only logged, and the cache is refreshed and a new wrapper returned either
        /// way.
        /// </summary>
        public Pipe SetSize(PartSize partSize)
        {

            if (partSize.AeccPartFamily.Domain != DomainType.Pipe)
                throw new Exception("The PartSize does not match the object domain");

            try
            {
                using (new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.SwapPartFamilyAndSize(partSize.PartFamily.Internal.ObjectId, partSize.Internal.ObjectId);
                    // The INFO entry is written only when the swap did not throw, recording the
                    // family and size names.
                    Log.Instance.Add(string.Format("INFO: {0}, {1}", partSize.PartFamily.Name, partSize.Name));
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            this.Update();
            return new Pipe(this.Internal, false);
        }

        /// <summary>
        /// Resizes by inner diameter or width, with useClosestSize passed through unchanged. Dynamo
        /// fills it with true when it is left unconnected. Errors are logged, not thrown.
        /// </summary>
        public Pipe SetSizeByInnerDimension(double innerDimension, [Autodesk.DesignScript.Runtime.DefaultArgument("true")] bool useClosestSize)
        {
            try
            {
                using (new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.ResizeByInnerDiameterOrWidth(innerDimension, useClosestSize);
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            this.Update();
            return new Pipe(this.Internal, false);
        }

        /// <summary>
        /// Scans every surface id of the Civil document and sets the reference for each TinSurface
        /// whose name equals the argument exactly. With duplicate names the last match wins, and
        /// with no match the reference is unchanged. The returned wrapper is newly built, while
        /// this keeps its older cache.
        /// </summary>
        public Pipe SetRefSurface(string surface)
        {
            try
            {
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    Autodesk.Civil.ApplicationServices.CivilDocument civDoc = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(mgr.Database);
                    AcDb.ObjectIdCollection surfaceIds = civDoc.GetSurfaceIds();
                    foreach (AcDb.ObjectId surfaceId in surfaceIds)
                    {
                        Autodesk.Civil.DatabaseServices.TinSurface currentSurface = mgr.Transaction.GetObject(surfaceId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.TinSurface;
                        // Surfaces that are not TinSurface give null from the as-cast and are
                        // skipped.
                        if (currentSurface != null && currentSurface.Name == surface)
                        {
                            InternalDBObject.UpgradeOpen();
                            ((Autodesk.Civil.DatabaseServices.Pipe)InternalDBObject).RefSurfaceId = surfaceId;
                            InternalDBObject.DowngradeOpen();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            return new Pipe(this.Internal, false);
        }

        /// <summary>
        /// Alignment counterpart of SetRefSurface. It compares names with exact string equality,
        /// lets the last match win, logs rather than throws, and returns a newly built wrapper.
        /// </summary>
        public Pipe SetRefAlignment(string alignment)
        {
            try
            {
                using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext mgr = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    Autodesk.Civil.ApplicationServices.CivilDocument civDoc = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(mgr.Database);
                    AcDb.ObjectIdCollection alignmentIds = civDoc.GetAlignmentIds();
                    foreach (AcDb.ObjectId alignmentId in alignmentIds)
                    {
                        Autodesk.Civil.DatabaseServices.Alignment currentAlignment = mgr.Transaction.GetObject(alignmentId, AcDb.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                        if (currentAlignment.Name == alignment)
                        {
                            InternalDBObject.UpgradeOpen();
                            ((Autodesk.Civil.DatabaseServices.Pipe)InternalDBObject).RefAlignmentId = alignmentId;
                            InternalDBObject.DowngradeOpen();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            return new Pipe(this.Internal, false);
        }

        /// <summary>
        /// Shows only the cached name, which is null if the name could not be read.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Pipe(Name={0})", Name);
        }
    }
}
