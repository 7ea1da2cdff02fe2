using System;
using System.Collections.Generic;
using DesignPoint = Autodesk.DesignScript.Geometry.Point;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using AcPoint = Autodesk.AutoCAD.Geometry.Point3d;
using System.Linq;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using DynamoServices;
using Arc = Autodesk.DesignScript.Geometry.Arc;
using Autodesk.AutoCAD.Geometry;
using Solid = Autodesk.DesignScript.Geometry.Solid;
using Circle = Autodesk.AutoCAD.DatabaseServices.Circle;
using Ellipse = Autodesk.AutoCAD.DatabaseServices.Ellipse;
using Spline = Autodesk.AutoCAD.DatabaseServices.Spline;
using Autodesk.DesignScript.Runtime;
using Autodesk.Consulting;
using CivilPressurePipe = Autodesk.Civil.DatabaseServices.PressurePipe;
using CivilPressurePart = Autodesk.Civil.DatabaseServices.PressurePart;
using Curve = Autodesk.DesignScript.Geometry.Curve;
using Line = Autodesk.DesignScript.Geometry.Line;
using Plane = Autodesk.DesignScript.Geometry.Plane;
using Helix = Autodesk.DesignScript.Geometry.Helix;
using AcPlane = Autodesk.AutoCAD.Geometry.Plane;
using AcArc = Autodesk.AutoCAD.DatabaseServices.Arc;
using AcEntity = Autodesk.AutoCAD.DatabaseServices.Entity;
using AcSurface = Autodesk.AutoCAD.DatabaseServices.Surface;

namespace Autodesk.Civil.DynamoNodes.PressurePipeNetworks
{

    /// <summary>
    /// Represents a PressurePipe object with methods and properties for interacting with a pressure pipe.
    /// </summary>
    [RegisterForTrace]
    [IsVisibleInDynamoLibrary(true)]
    public class PressurePipe : CivilObject
    {
        #region Private properties

        
        private string _networkName;
        private string _name;
        private string _partDescription;
        private DesignPoint _startPoint;
        private DesignPoint _endPoint;
        private DesignPoint _midPoint;
        private double _length2DCenterToCenter;
        private double _length3DCenterToCenter;
        private double _startElevation;
        private double _endElevation;
        private double _slope;
        private double _innerDiameter;
        private double _outerDiameter;
        private double _wallThickness;
        private double _radius;
        private string _startFitting;
        private string _endFitting;
        private bool _isLinear;
        private string _material;
        private Solid _solid;
        private Autodesk.AutoCAD.DatabaseServices.Solid3d _acsolid;
        private Curve _curve;
        private Curve _curve2d;

        #endregion

        #region Public properties

        /// <summary>
        /// Gets the pressure network name associated with this pipe.
        /// </summary>
        public string PipeNetworkName => _networkName;

        /// <summary>
        /// Gets the name of this pressure pipe.
        /// </summary>
        public string Name => _name;

        /// <summary>
        /// Gets the start point of this pipe.
        /// </summary>
        public DesignPoint StartPoint => _startPoint;

        /// <summary>
        /// Gets the end point of this pipe.
        /// </summary>
        public DesignPoint EndPoint => _endPoint;
        
        /// <summary>
        /// Gets the midpoint of this pipe.
        /// </summary>
        public DesignPoint MidPoint => _midPoint;

        /// <summary>
        /// Returns true if the pipe is linear. 
        /// This property will return false if the middle of the pipe
        /// does not lay on the line directly between the start and end.
        /// </summary>
        public bool IsLinear => _isLinear;

        /// <summary>
        /// Gets the name of the end fitting for this p2ipe.
        /// </summary>
        public string EndFitting => _endFitting;
        
        /// <summary>
        /// Gets the name of the start fitting for this pipe.
        /// </summary>
        public string StartFitting => _startFitting;

        /// <summary>
        /// Gets the inner diameter of this pipe.
        /// </summary>
        public double InnerDiameter => _innerDiameter;

        /// <summary>
        /// Gets the outside diameter of this pipe.
        /// </summary>
        public double OuterDiameter => _outerDiameter;

        /// <summary>
        /// Gets the flat length of this pipe.
        /// </summary>
        public double Length2DCenterToCenter => _length2DCenterToCenter;
        
        /// <summary>
        /// Gets the true length of this pipe.
        /// </summary>
        public double Length3DCenterToCenter => _length3DCenterToCenter;

        /// <summary>
        /// Gets the material of this pipe.
        /// </summary>
        public string Material => _material;

        /// <summary>
        /// Gets the pipe part description.
        /// </summary>
        public string PartDescription => _partDescription;

        /// <summary>
        /// Gets the radius of this pipe.
        /// </summary>
        public double Radius => _radius;

        /// <summary>
        /// Gets the slope of this pipe in rise over run.
        /// </summary>
        public double Slope => _slope;

        /// <summary>
        /// Gets the distance from the inner diameter line and the other diamter line of this circular pipe.
        /// </summary>
        public double WallThickness => _wallThickness;

        /// <summary>
        /// Gets the starting elevation of this pipe.
        /// </summary>
        public double StartElevation => _startElevation;

        /// <summary>
        /// Gets the ending elevation of this pipe.
        /// </summary>
        public double EndElevation => _endElevation;

        /// <summary>
        /// Gets the starting elevation of the inside of this pipe, as set by the inner diameter.
        /// </summary>
        public double StartInvert => StartPoint.Z - (InnerDiameter / 2);

        /// <summary>
        /// Gets the ending elevation of the inside of this pipe, as set by the inner diameter.
        /// </summary>
        public double EndInvert => EndPoint.Z - (InnerDiameter / 2);

        /// <summary>
        /// Gets the starting elevation of the outside of this pipe, as set by the inner diameter.
        /// </summary>
        public double StartObvert => StartPoint.Z + (InnerDiameter / 2);

        /// <summary>
        /// Gets the ending elevation of the outside of this pipe, as set by the inner diameter.
        /// </summary>
        public double EndObvert => EndPoint.Z + (InnerDiameter / 2);

        /// <summary>
        /// Gets the vertical starting elevation of the inside of this pipe, as set by the inner diameter and angle.
        /// </summary>
        public double ActualStartInvert => StartPoint.Z - (InnerDiameter / 2 / Math.Cos(Math.Atan(Slope)));

        /// <summary>
        /// Gets the vertical ending elevation of the inside of this pipe, as set by the inner diameter and angle.
        /// </summary>
        public double ActualEndInvert => EndPoint.Z - (InnerDiameter / 2 / Math.Cos(Math.Atan(Slope)));

        /// <summary>
        /// Gets the vertical starting elevation of the outside of this pipe, as set by the inner diameter and angle.
        /// </summary>
        public double ActualStartObvert => StartPoint.Z + (InnerDiameter / 2 / Math.Cos(Math.Atan(Slope)));

        /// <summary>
        /// Gets the vertical ending elevation of the outside of this pipe, as set by the inner diameter and angle.
        /// </summary>
        public double ActualEndObvert => EndPoint.Z + (InnerDiameter / 2 / Math.Cos(Math.Atan(Slope)));
        
        /// <summary>
        /// Gets the curve of this pipe along it's center.
        /// </summary>
        public Curve Curve => _curve;

        /// <summary>
        /// Gets the flat curve of this pipe along it's center.
        /// </summary>
        public Curve Curve2D => _curve2d;
        
        /// <summary>
        /// Gets the 3d shape of this pipe.
        /// </summary>
        public Solid Solid
        {
            get
            {
                // The body is read again on every get, so the solid reflects the pipe's current
                // shape rather than the one at construction.
                var pipe = Internal;
                var database = pipe.Database;
                using (var tr = database.TransactionManager.StartTransaction())
                {
                    // The pipe is opened for write only while the body is read and is set back to
                    // read afterwards.
                    pipe.UpgradeOpen();
                    _solid = pipe.Get3dBody().ToSolid();
                    pipe.DowngradeOpen();
                }
                return _solid;
            }
        }
        
        #endregion
        
        #region Internal properties and constructors
        
        /// <summary>
        /// Internal only. Gets the internal AutoCAD object.
        /// </summary>
        internal CivilPressurePipe Internal => AcObject as CivilPressurePipe;

        /// <summary>
        /// Internal constructor for a PressurePipe object.
        /// </summary>
        /// <param name="pipe">PressurePipe object</param>
        /// <param name="isDynamoOwned"></param>
        internal PressurePipe(CivilPressurePipe pipe, bool isDynamoOwned) : base(pipe, isDynamoOwned)
        {
            // get details
            try
            {
                // Each value is read in its own try block, so one failing read is logged and
                // leaves that field at its default while the rest are still filled.
                _startPoint = pipe.StartPoint.ToPoint();
                _startElevation = pipe.StartPoint.Z;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }

            try
            {
                _endPoint = pipe.EndPoint.ToPoint();
                _endElevation = pipe.EndPoint.Z;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }

            // set basic attributes
            try
            {
                _networkName = pipe.NetworkName;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            try
            {
                _name = pipe.Name;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }

            // set fittings
            if (pipe.EndPartId != ObjectId.Null)
            {
                CivilPressurePart endFitting = null;
                using (var docContext = new DocumentContext(AcDatabase))
                {
                    endFitting = docContext.Transaction.GetObject(pipe.EndPartId, OpenMode.ForRead) as CivilPressurePart;
                    if (endFitting != null)
                    {
                        _endFitting = endFitting.Name;
                    }
                }
            }
            else
            {
                _endFitting = null;
            }
            if (pipe.StartPartId != ObjectId.Null)
            {
                CivilPressurePart startFitting = null;
                using (var docContext = new DocumentContext(AcDatabase))
                {
                    startFitting = docContext.Transaction.GetObject(pipe.StartPartId, OpenMode.ForRead) as CivilPressurePart;
                    if (startFitting != null)
                    {
                        _startFitting = startFitting.Name;
                    }
                }
            }
            else
            {
                _startFitting = null;
            }

            // set diameters
            try
            {
                _innerDiameter = pipe.InnerDiameter;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            try
            {
                _outerDiameter = pipe.OuterDiameter;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }

            // more details
            try
            {
                _material = pipe.Material;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
             try
             {
                 _partDescription = pipe.PartDescription;
             }
             catch (Exception ex)
             {
                 Log.Instance.Exception(ex, null);
             }
            try
            {
                // The radius follows the inner diameter, not the outer.
                _radius = (pipe.InnerDiameter / 2);
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            try
            {
                _slope = pipe.Slope;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }
            try
            {
                _wallThickness = pipe.WallThickness;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
            }

            // set points
            SetCurves(pipe);

            // If SetCurves failed, Curve is null and the length read throws and is logged, leaving
            // zero.
            try
            {
                _length3DCenterToCenter = Curve.Length;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex,null);
            }
            
            try
            {
                // The plan length projects the 3D curve onto the XY plane; for a helix that is the
                // plan arc length, not the chord.
                _length2DCenterToCenter = Curve.PullOntoPlane(Plane.XY()).Length;
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex,null);
            }
        }

        private bool SetCurves(CivilPressurePipe pipe)
        {
            // start end
            var halfPoint = new AcPoint(0.5 * (pipe.EndPoint.X + pipe.StartPoint.X), 0.5 * (pipe.EndPoint.Y + pipe.StartPoint.Y), 0.5 * (pipe.EndPoint.Z + pipe.StartPoint.Z));
           
            // mid point
            var solid = pipe.Get3dBody();
            var section = solid.GetSection(new AcPlane(halfPoint, new Line3d(pipe.StartPoint, pipe.EndPoint).Direction));
            DBObjectCollection dbobjects = new DBObjectCollection();
            section.Explode(dbobjects);
            var midPoint = AcPoint.Origin;
            foreach (DBObject dBObject in dbobjects)
            {
                try
                {
                    var entity = dBObject as AcEntity;

                    if (entity is Spline)
                    {
                        var spline = entity as Spline;
                        midPoint = new AcPoint(0.5 * (spline.EndPoint.X + spline.StartPoint.X), 0.5 * (spline.EndPoint.Y + spline.StartPoint.Y), 0.5 * (spline.EndPoint.Z + spline.StartPoint.Z));
                        break;
                    }

                    if (entity is AcArc)
                    {
                        var arc = entity as AcArc;
                        midPoint = arc.Center;
                        break;
                    }

                    if (entity is Circle)
                    {
                        var circ = entity as Circle;
                        midPoint = circ.Center;
                        break;
                    }

                    if (entity is Ellipse)
                    {
                        var circ = entity as Ellipse;
                        midPoint = circ.Center;
                        break;
                    }
                    {
                        // Any other section entity falls back to the centre of its bounding box;
                        // only the first entity in the section is used, because every branch
                        // breaks out of the loop.
                        midPoint = new AcPoint(0.5 * (entity.GeometricExtents.MaxPoint.X + entity.GeometricExtents.MinPoint.X), 0.5 * (entity.GeometricExtents.MaxPoint.Y + entity.GeometricExtents.MinPoint.Y), 0.5 * (entity.GeometricExtents.MaxPoint.Z + entity.GeometricExtents.MinPoint.Z));
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Log.Instance.Exception(ex, null);
                }
            }

            // The section centre replaces the chord midpoint only when it differs by more than
            // 0.00001; if no entity was read, the origin is compared instead, so an unreadable
            // section on a pipe whose chord midpoint is not at the origin sets the mid point to
            // the origin.
            if (midPoint.DistanceTo(halfPoint) > Utilities.TOLERANCE)
            {
                halfPoint = midPoint;
            }
            _midPoint = halfPoint.ToPoint();

            // geometry
            dbobjects = new DBObjectCollection();
            // The centre line is rebuilt from the centres of ellipses found by exploding the
            // solid's surface faces; the end caps and any joints between segments give those
            // centres.
            solid.Explode(dbobjects);

            // get all center points
            var points = new List<AcPoint>();
            var pipeline = new Line3d(pipe.StartPoint, pipe.EndPoint);
            foreach (AcEntity dBObject in dbobjects)
            {
                if (dBObject is AcSurface)
                {
                    try
                    {
                        var children = new DBObjectCollection();
                        dBObject.Explode(children);
                        foreach (var child in children)
                        {
                            try
                            {
                                if (child is Ellipse)
                                {
                                    var circ = child as Ellipse;
                                    if (circ != null)
                                    {
                                        var point = circ.Center;
                                        // Point3d equality is exact, so centres shared by two
                                        // faces are kept once, but centres that differ by rounding
                                        // both stay.
                                        if (!points.Contains(point))
                                            points.Add(point);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                Log.Instance.Exception(ex, null);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex, null);
                    }
                }
            }

            
            // Ordering by parameter on the infinite start-to-end line puts the centres in order
            // along the pipe even when some lie off the chord.
            points = points.OrderBy(x => pipeline.GetParameterOf(x)).ToList();
            Log.Instance.Info($"{Name} points: {points.Count}");
            // With no centres found, the mid point stands in so that the list still holds start,
            // one inner point and end.
            if (points.Count == 0)
            {
                points.Add(halfPoint);
            }
            var pointList = points.Select(x => x.ToPoint()).ToList();
            pointList.Insert(0,StartPoint);
            pointList.Add(EndPoint);
            // The start and end points are added from the Civil object, so a cap centre at either
            // end is removed here as a duplicate.
            pointList = DesignPoint.PruneDuplicates(pointList).ToList();
            
            // Fewer than two points means start and end coincide; the curves stay unset, and the
            // length reads in the constructor then throw and are logged.
            if (pointList.Count < 2)
            {
                Log.Instance.Error($"{Name} not enough points after pruning");
                return false;
            }

            // check if line
            _isLinear = true;
            // Linearity is judged on the 3D centres only, with a 0.00001 tolerance to the
            // start-to-end line; a pipe that only bends vertically is also non-linear.
            foreach (var point in points)
            {
                if (pipeline.GetDistanceTo(point) > Utilities.TOLERANCE)
                {
                    _isLinear = false;
                    break;
                }
            }
            // The 2D points drop Z, which is what separates a plan curve from a pipe that only
            // changes grade.
            var cleanList = pointList.Select(x => DesignPoint.ByCoordinates(x.X, x.Y)).ToList();
            var start = cleanList.First();
            var end = cleanList.Last();
            var direction = Vector.ByTwoPoints(start, end).Normalized();
            if (!_isLinear)
            {
                Log.Instance.Info($"{Name} is not linear");

                // Zero-length vectors, from a plan point at the start, are dropped; an inner point
                // whose unit vector from the start differs from the chord direction means the pipe
                // turns in plan.
                var up = cleanList.Select(x => Vector.ByTwoPoints(start, x).Normalized()).Where(x => x.Length>0).ToList();
                // For example, with start (0,0), end (10,0) and an inner point (5,2), the inner
                // point's unit vector dots to about 0.93, so the pipe is treated as an arc; if
                // every point lies on the chord in plan, the bend is vertical only and a polycurve
                // is used.
                var isArc = up.Any(v => Math.Abs(v.Dot(direction) - 1) > Utilities.TOLERANCE);
                if (isArc)
                {
                    Log.Instance.Info($"{Name} is an Arc");
                    try
                    {
                        // The plan arc passes through the start, the section mid point and the
                        // end, so the mid point must lie off the chord in plan here.
                        _curve2d = Arc.ByThreePoints(
                            DesignPoint.ByCoordinates(StartPoint.X,StartPoint.Y),
                            DesignPoint.ByCoordinates(MidPoint.X,MidPoint.Y),
                            DesignPoint.ByCoordinates(EndPoint.X,EndPoint.Y));
                        // The arc centre is lifted to the start elevation so the helix frame
                        // begins level with the pipe start.
                        var centerPoint = (_curve2d as Arc).CenterPoint.Translate(0, 0, StartPoint.Z) as DesignPoint;
                        var sweep = (_curve2d as Arc).SweepAngle;
                        var radVector = Vector.ByTwoPoints(centerPoint, StartPoint);
                        var zVector = Vector.ZAxis();
                        var yVector = zVector.Cross(radVector);
                        // The local frame has X along the radius toward the start and Z up, so a
                        // helix drawn from (radius, 0) starts at the pipe start.
                        var csys = CoordinateSystem.ByOriginVectors(centerPoint, radVector, yVector);
                        var overall = (EndPoint.Z - StartPoint.Z);
                        // The pitch is the rise per full turn: a 2 unit rise over a 90 degree
                        // sweep gives 2 * 360 / 90 = 8.
                        var twist = overall * 360 / sweep;
                        // Only a positive pitch builds a helix; a level or falling pipe takes the
                        // 3D arc through the three points instead.
                        if (twist > Utilities.TOLERANCE)
                        {
                            var helix = Helix.ByAxis(Point.Origin(), zVector, Point.ByCoordinates(radVector.Length, 0), twist, sweep);
                            helix = helix.Transform(csys) as Helix;
                            // If the helix mid point misses the section mid point, the helix winds
                            // the other way, so it is rebuilt about the reversed axis with the
                            // pitch negated.
                            if (helix.PointAtParameter(0.5).DistanceTo(MidPoint) > Utilities.TOLERANCE)
                            {
                                helix = Helix.ByAxis(Point.Origin(), zVector.Reverse(), Point.ByCoordinates(radVector.Length, 0), -twist, sweep);
                                helix = helix.Transform(csys) as Helix;
                            }
                            _curve = helix;
                        }
                        else
                        {
                            _curve = Arc.ByThreePoints(StartPoint, MidPoint, EndPoint);
                        }
                        radVector.Dispose();
                        yVector.Dispose();
                        zVector.Dispose();
                        centerPoint.Dispose();
                        csys.Dispose();
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex, null);
                        // Any failure building the arc or helix leaves straight lines, so both
                        // curves always hold a value on this path.
                        _curve = Line.ByStartPointEndPoint(StartPoint, EndPoint);
                        _curve2d = Line.ByStartPointEndPoint(start, end);
                    }
                }
                else
                {
                    Log.Instance.Info($"{Name} is a PolyCurve");
                    _curve = PolyCurve.ByPoints(pointList, false);
                    _curve2d = Line.ByStartPointEndPoint(start, end);
                }
            }
            else
            {
                Log.Instance.Info($"{Name} is a Line");
                _curve = Line.ByStartPointEndPoint(StartPoint, EndPoint);
                _curve2d = Line.ByStartPointEndPoint(start, end);
            }
            start.Dispose();
            end.Dispose();
            direction.Dispose();
            // The 2D points were made here, and the 3D curves keep their own geometry, so all are
            // disposed.
            foreach (var point in cleanList)
                if (point != null)
                {
                    point.Dispose();
                }

            // The first and last points are the StartPoint and EndPoint properties, which the
            // object still returns, so only the inner points are disposed.
            pointList.RemoveAt(pointList.Count - 1);
            pointList.RemoveAt(0);
            foreach (var point in pointList)
                if (point != null)
                {
                    point.Dispose();
                }
            cleanList.Clear();
            pointList.Clear();
            return true;
        }

        #endregion
        
        #region Public methods

        /// <summary>
        /// Moves the start point of the pipe while keeping the pipe and rest of the network intact.
        /// </summary>
        /// <param name="point">The new start point of the pipe.</param>
        public PressurePipe SetStartPoint(DesignPoint point)
        {
            try
            {
                // The point is changed under a document context and the object is set back to read
                // afterwards.
                using(new DocumentContext(InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.StartPoint = point.ToPoint3d();
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
                // The failure is logged and thrown again with the message, so the graph shows the
                // node as failed.
                throw new Exception($"SetStartPoint Failied: {ex.Message}");
            }

            // A new wrapper is returned, not owned by Dynamo, so every derived value is read again
            // from the moved pipe; this object keeps its old values.
            return new PressurePipe(Internal, false);
        }

        /// <summary>
        /// Moves the end point of the pipe while keeping the pipe and rest of the network intact.
        /// </summary>
        /// <param name="point">The new end point of the pipe.</param>
        public PressurePipe SetEndPoint(DesignPoint point)
        {
            try
            {
                using (new DocumentContext(InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();
                    Internal.EndPoint = point.ToPoint3d();
                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex, null);
                throw new Exception($"SetEndPoint Failied: {ex.Message}");
            }

            return new PressurePipe(Internal, false);
        }
        
        /// <inheritdoc/>
        public override string ToString()
        {
            return $"PressurePipe(Name={Name})";
        }

        #endregion
    }
}
