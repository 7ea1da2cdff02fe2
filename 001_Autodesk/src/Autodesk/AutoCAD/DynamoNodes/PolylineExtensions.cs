/*
 * Dynamo nodes that move polyline geometry between Dynamo PolyCurves and AutoCAD polyline entities
 * in the current document. The two creation nodes test whether a PolyCurve is flat. A flat curve
 * becomes a lightweight Polyline through a converter; any other curve becomes a Polyline3d built
 * from vertex points, and the tessellated variant adds extra chord points along curved segments.
 * GetGeometry and GetVertices read an existing entity back as Dynamo geometry or as points with
 * latitude, longitude and elevation, and Offset appends offset copies of a polyline. Every
 * database read and write runs inside a DocumentContext opened on the current document, and a null
 * block falls back to model space.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Consulting;
using DynamoServices;
using Autodesk.AutoCAD.DynamoApp.Services;

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// Static holder for the node methods; each public method carries its own
    /// IsVisibleInDynamoLibrary flag, which is what sets its library visibility.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public static class PolylineExtensions
    {
        /// <summary>
        /// By Polycurve
        /// <para />
        /// Creates 2d or 3d polyline.
        /// </summary>
        /// <param name="curve">Autodesk.DesignScript.Geometry.PolyCurve</param>
        /// <param name="layer">default = "0"</param>
        /// <param name="block">default = Document.Current.ModelSpace </param>
        /// <returns>AutoCAD.DatabaseServices</returns>  
        [IsVisibleInDynamoLibrary(true), RegisterForTrace]
        public static Object ObjectByGeometry(Autodesk.DesignScript.Geometry.PolyCurve curve, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")] Block block)
        {
            Log.Instance.Add($"PolylineExtensions.ByPolyCurve() Started...");
            Object oPolyline = null;
            // The DefaultArgument of "null" makes an omitted block arrive as null, so the entity
            // then goes into the current document's model space.
            if (block == null) { block = Document.Current.ModelSpace; }

            ObjectId newPolylineId = ObjectId.Null;
            List<Autodesk.DesignScript.Geometry.Curve> lstCurves = new List<Autodesk.DesignScript.Geometry.Curve>(); // Try catch because Curves() fails if the geometry is kinked?
            // If Curves() throws, the exception is logged and the list stays empty, so the method
            // still runs; in the non-flat branch only the curve's end point would then be
            // collected.
            try { lstCurves = curve.Curves().ToList(); }
            catch (Exception ex)
            { Log.Instance.Exception(ex); }
            Log.Instance.Add($"Lines and Arcs: {lstCurves.Count}");

            CoordinateSystem pl = null;
            CoordinateSystem v = null;
            CoordinateSystem csTransform = null;
            List<CoordinateSystem> lstToDispose = new List<CoordinateSystem>() { pl, v, csTransform };

            List<Entity> dispose = new List<Entity>();

            // All reads and writes below happen inside this context's transaction, which ends when
            // the using block exits.
            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument.Database))
            {
                // The layer is ensured before any entity is created, so the later assignment to
                // Layer names a layer that exists in the drawing.
                AutoCADUtility.EnsureLayer(docContext, Autodesk.Consulting.Utilities.GetLayer(layer));

                BlockTable blockTable = docContext.Transaction.GetObject(Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                // The target block record is opened for write because AppendEntity needs a
                // writable owner.
                BlockTableRecord model = docContext.Transaction.GetObject(block.GetObjectId(), OpenMode.ForWrite) as BlockTableRecord;

                int colorIndex = 0;

                // Flatness is judged from three samples only: the start point, the end point and
                // the point at parameter 0.5 must share a Z within Utilities.TOLERANCE. For
                // example, a curve at Z 5 at both ends but Z 6 at mid-parameter takes the
                // Polyline3d branch.
                if (Math.Abs(curve.EndPoint.Z - curve.StartPoint.Z) < Utilities.TOLERANCE && Math.Abs(curve.PointAtParameter(0.5).Z - curve.StartPoint.Z) < Utilities.TOLERANCE)
                {
                    Log.Instance.Add($"Curve is Horizontal");
                    var reversed = false;
                    // The curve is reversed so its normal points along +Z, matching the plane
                    // built below, and the polyline is turned back to the input's direction. The
                    // segment list is rebuilt so that the disposal at the end covers the reversed pieces.
                    if (curve.Normal.Z < 0)
                    {
                        curve = curve.Reverse() as PolyCurve;
                        lstCurves = curve.Curves().ToList();
                        reversed = true;
                    }
                    Autodesk.AutoCAD.Geometry.Plane pn = new Autodesk.AutoCAD.Geometry.Plane(curve.StartPoint.ToPoint3d(), Autodesk.AutoCAD.Geometry.Vector3d.ZAxis);

                    Autodesk.AutoCAD.DatabaseServices.Polyline polyline = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                    polyline = DynamoToAutoCAD.ToPolyline(curve);
                    // Undoes the earlier reversal so the stored polyline runs in the same
                    // direction as the curve that was passed in.
                    if (reversed) { polyline.ReverseCurve(); }

                    bool z = false;
                    bool isLarge = false;
                    polyline.Layer = layer;
                    // The entity is appended to its owner first and then registered with the
                    // transaction, which is the order AutoCAD needs for a new database object.
                    newPolylineId = model.AppendEntity(polyline);
                    docContext.Transaction.AddNewlyCreatedDBObject(polyline, true);
                    // Wraps the new database entity as the Object that this node returns to
                    // Dynamo.
                    oPolyline = Object.InternalMakeObject(polyline, true);
                    Log.Instance.Add($"Polyline Added");
                }
                else
                {
                    Log.Instance.Add($"Curve is NOT Horizontal");
                    var points = new Autodesk.AutoCAD.Geometry.Point3dCollection();

                    // Only each segment's start point is taken, so an arc turns into one straight
                    // chord between its ends in the 3D polyline.
                    foreach (var c in lstCurves)
                    {
                        points.Add(c.StartPoint.ToPoint3d());
                    }
                    // The overall end point closes the list, giving one more point than there are
                    // segments; for three segments that is four vertices.
                    points.Add(curve.EndPoint.ToPoint3d());
                    // SimplePoly makes straight 3D segments between the vertices, and the closed
                    // flag is copied from the input curve.
                    var polyline3d = new Polyline3d(Poly3dType.SimplePoly, points, curve.IsClosed);
                    polyline3d.Layer = layer;
                    newPolylineId = model.AppendEntity(polyline3d);
                    docContext.Transaction.AddNewlyCreatedDBObject(polyline3d, true);
                    oPolyline = Object.InternalMakeObject(polyline3d, true);
                    Log.Instance.Add($"Polyline3d Added");
                }
            }

            // Releases the Dynamo segment curves from the list as it now stands, which after a
            // reversal holds the reversed curve's pieces.
            foreach (var l in lstCurves) { l?.Dispose(); }
            foreach (var l in lstToDispose) { l?.Dispose(); }
            
            Log.Instance.Add($"PolylineExtensions.ByPolyCurve() Completed");
            
            return oPolyline;
        }

        /// <summary>
        /// By Polycurve with an Arc Tessellated by a midordinate distance
        /// <para />
        /// Creates 2d or 3d polyline.
        /// </summary>
        /// <param name="curve">Autodesk.DesignScript.Geometry.PolyCurve</param>
        /// <param name="midordinate">The midordinate distance used to tessellate arcs.</param>
        /// <param name="layer">default = "0"</param>
        /// <param name="block">default = Document.Current.ModelSpace </param>
        /// <returns>AutoCAD.DatabaseServices</returns>  
        [IsVisibleInDynamoLibrary(true), RegisterForTrace]
        public static Object ObjectByTessellatedGeometry(Autodesk.DesignScript.Geometry.PolyCurve curve, [DefaultArgument("0.1")] double midordinate, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")] Block block)
        {
            Log.Instance.Add($"PolylineExtensions.ObjectByTessellatedGeometry() Started...");
            Object oPolyline = null;
            if (block == null) { block = Document.Current.ModelSpace; }

            ObjectId newPolylineId = ObjectId.Null;
            List<Autodesk.DesignScript.Geometry.Curve> lstCurves = new List<Autodesk.DesignScript.Geometry.Curve>(); // Try catch because Curves() fails if the geometry is kinked?
            try { lstCurves = curve.Curves().ToList(); }
            catch (Exception ex)
            { Log.Instance.Exception(ex); }
            Log.Instance.Add($"Lines and Arcs: {lstCurves.Count}");

            CoordinateSystem pl = null;
            CoordinateSystem v = null;
            CoordinateSystem csTransform = null;
            List<CoordinateSystem> lstToDispose = new List<CoordinateSystem>() { pl, v, csTransform };

            List<Entity> dispose = new List<Entity>();

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument.Database))
            {
                AutoCADUtility.EnsureLayer(docContext, Autodesk.Consulting.Utilities.GetLayer(layer));

                BlockTable blockTable = docContext.Transaction.GetObject(Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord model = docContext.Transaction.GetObject(block.GetObjectId(), OpenMode.ForWrite) as BlockTableRecord;

                int colorIndex = 0;

                if (Math.Abs(curve.EndPoint.Z - curve.StartPoint.Z) < Utilities.TOLERANCE && Math.Abs(curve.PointAtParameter(0.5).Z - curve.StartPoint.Z) < Utilities.TOLERANCE)
                {
                    Log.Instance.Add($"Curve is Horizontal");
                    var reversed = false;
                    // The curve is reversed so its normal points along +Z, and the polyline is
                    // turned back to the input's direction. The segment list is rebuilt from the
                    // reversed curve so the later disposal covers those pieces.
                    if (curve.Normal.Z < 0)
                    {
                        curve = curve.Reverse() as PolyCurve;
                        lstCurves = curve.Curves().ToList();
                        reversed = true;
                    }
                    Autodesk.AutoCAD.Geometry.Plane pn = new Autodesk.AutoCAD.Geometry.Plane(curve.StartPoint.ToPoint3d(), Autodesk.AutoCAD.Geometry.Vector3d.ZAxis);

                    // This fresh Polyline is replaced on the next line by the converter's result,
                    // and that result is what gets appended.
                    Autodesk.AutoCAD.DatabaseServices.Polyline polyline = new Autodesk.AutoCAD.DatabaseServices.Polyline();
                    polyline = DynamoToAutoCAD.ToPolyline(curve);
                    if (reversed) { polyline.ReverseCurve(); }

                    bool z = false;
                    bool isLarge = false;
                    polyline.Layer = layer;
                    newPolylineId = model.AppendEntity(polyline);
                    docContext.Transaction.AddNewlyCreatedDBObject(polyline, true);
                    oPolyline = Object.InternalMakeObject(polyline, true);

                    foreach (Autodesk.AutoCAD.DatabaseServices.Entity e in dispose) { if (!(e is null)) { e.Erase(); } }

                    Log.Instance.Add($"Polyline Added");
                }
                else
                {
                    Log.Instance.Add($"Curve is NOT Horizontal");
                    var points = new Autodesk.AutoCAD.Geometry.Point3dCollection();

                    // Each segment adds its start point, optional interior points, then its end
                    // point. A vertex shared by adjacent segments is therefore added once as one
                    // segment's end and again as the next segment's start.
                    foreach (var c in lstCurves)
                    {
                        points.Add(c.PointAtParameter(0).ToPoint3d());
                        

                        // Compares the unit tangents at the segment's two ends. A straight line
                        // has a dot product of 1 and adds only its endpoints. A segment whose
                        // direction turns by more than the tolerance is treated as an arc and gets
                        // interior points.
                        if (Math.Abs(c.TangentAtParameter(0).Normalized().Dot(c.TangentAtParameter(1).Normalized()) - 1) > Utilities.TOLERANCE)
                        {
                            // Arc radius is estimated from the segment's chord c and its own
                            // sagitta s as r = c² / (8s) + s/2. For example, a chord of 10 with a
                            // sagitta of 0.1 gives r = 100 / 0.8 + 0.05 = 125.05.
                            var sagitta = c.PointAtParameter(0.5).DistanceTo(Point.ByCoordinates((c.StartPoint.X + c.EndPoint.X) / 2, (c.StartPoint.Y + c.EndPoint.Y) / 2, (c.StartPoint.Z + c.EndPoint.Z) / 2));
                            var radius = Math.Pow(c.StartPoint.DistanceTo(c.EndPoint), 2) / (8.0 * sagitta) + sagitta / 2;
                            Log.Instance.Debug($"Radius: {radius}");
                            // Gives the angle each chord spans, growing with the square root of
                            // midordinate over radius. With midordinate 0.1 and radius 125.05,
                            // sqrt(0.0016) is 0.04, and twice its arcsine is about 0.08 radians.
                            // If midordinate is more than half the radius, the square root exceeds
                            // 1 and Math.Asin returns NaN.
                            var angle = 2.0 * Math.Asin(Math.Sqrt(2 * midordinate / radius));
                            Log.Instance.Debug($"Angle: {angle}");
                            // This is the parameter step per chord: the chord's arc length,
                            // angle·radius, as a fraction of the segment's length. With the numbers
                            // above and a segment 31.4 long it is 0.08·125 / 31.4 = 0.32.
                            double L = angle * radius / c.Length;
                            Log.Instance.Debug($"Parameter: {L}"); 
                            // Centres the steps on the segment by splitting the leftover fraction
                            // between the two ends. With L = 0.32, floor(1/L) is 3 and 3·0.32 =
                            // 0.96, so start = 0.5·0.04 = 0.02, and points land at 0.02, 0.34,
                            // 0.66 and 0.98.
                            var start = 0.5 * (1 - Math.Floor(1 / L) * L);
                            Log.Instance.Debug($"Start: {start}"); 
                            // Parameters 0 and 1 are added outside this loop, so it contributes
                            // only interior points. When L is NaN, the comparison with 1 is false
                            // and no interior point is added.
                            for (var i = start; i < 1; i += L)
                            {
                                points.Add(c.PointAtParameter(i).ToPoint3d());
                            }
                        }
                        
                        points.Add(c.PointAtParameter(1).ToPoint3d());
                    }
                    // The collected points, with arcs now approximated by chords, become a simple
                    // 3D polyline that takes its closed flag from the input curve.
                    var polyline3d = new Polyline3d(Poly3dType.SimplePoly, points, curve.IsClosed);
                    polyline3d.Layer = layer;
                    newPolylineId = model.AppendEntity(polyline3d);
                    docContext.Transaction.AddNewlyCreatedDBObject(polyline3d, true);
                    oPolyline = Object.InternalMakeObject(polyline3d, true);

                    Log.Instance.Add($"Polyline3d Added");
                }
            }

            // Releases the Dynamo segment curves once the database work is finished.
            foreach (var l in lstCurves) { l?.Dispose(); }
            foreach (var l in lstToDispose) { l?.Dispose(); }

            Log.Instance.Add($"PolylineExtensions.ObjectByTessellatedGeometry() Completed");

            return oPolyline;
        }

        /// <summary>Get a Dynamo Geometry object from an AutoCAD Polyline</summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.DesignScript.Geometry.Curve GetGeometry(Object polyline)
        {
            Autodesk.DesignScript.Geometry.Curve geometry = null;
            // The context is opened so that reading the wrapped entity happens inside a
            // transaction on the current document.
            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument.Database))
            {
                var dbObject = polyline.InternalDBObject;
                // Lightweight, 2D and 3D polylines each go to their own ToPolyCurve overload.
                // These checks are ordered from the most specific type to the general case.
                if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline)
                {
                    var pLine = dbObject as Autodesk.AutoCAD.DatabaseServices.Polyline;
                    geometry = AutoCADToDynamo.ToPolyCurve(pLine);
                }
                else if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline2d)
                {
                    var pLine = dbObject as Autodesk.AutoCAD.DatabaseServices.Polyline2d;
                    geometry = AutoCADToDynamo.ToPolyCurve(pLine);
                }
                else if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline3d)
                {
                    var pLine = dbObject as Autodesk.AutoCAD.DatabaseServices.Polyline3d;
                    geometry = AutoCADToDynamo.ToPolyCurve(pLine);
                }
                else
                {
                    try
                    {
                        // Any other entity is cast to an AutoCAD Curve. A non-curve entity makes
                        // the cast throw; that exception is logged and the method returns null.
                        geometry = AutoCADToDynamo.ToCurve((Autodesk.AutoCAD.DatabaseServices.Curve)dbObject);
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
            }
            return geometry;
        }

        /// <summary>Get Vertex Points and Coordinates (Latitude, Longitude, Elevation) from an AutoCAD Polyline</summary>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn(new[] { "Points", "Latitude", "Longitude", "Elevation" })]
        public static Dictionary<string, object> GetVertices(Object obj)
        {
            // Any other kind of object is logged and then rejected with an exception before any
            // conversion starts.
            if (!(obj is Polyline) && !(obj is Polyline3D))
            {
                var msg0 = @"Object must be a Polyline or a Polyline3D";
                Autodesk.Consulting.Log.Instance.Error(msg0);
                throw new System.Exception(msg0);
            }
            List<Point> points = new List<Point>();
            List<double> Latitudes = new List<double>();
            List<double> Longitudes = new List<double>();
            List<double> Elevations = new List<double>();

            // The entity is converted to one Dynamo curve and then split into pieces, and their
            // start points are used as the vertices.
            var curve = AutoCADToDynamo.ToCurve((Autodesk.AutoCAD.DatabaseServices.Curve)obj.InternalDBObject); // Assumes that every curve is composed of lines arcs and ellipse arcs.Is there a faster more exact way to get this info.
            // Start points of the exploded pieces, in order, plus the curve's end point on the
            // next line, give one more point than there are pieces.
            points.AddRange(curve.Explode().Cast<Autodesk.DesignScript.Geometry.Curve>().Select(c => c.StartPoint));
            points.Add(curve.EndPoint);

            curve.Dispose();

            var doc = Document.Current;
            foreach (var point in points)
            {
                // Each vertex's X and Y are turned into latitude and longitude for the current
                // document, while elevation is taken straight from the point's Z. The three lists
                // therefore stay index-aligned with the points.
                var latLong = Autodesk.Civil.DynamoNodes.GIS.Map.XYToLatLong(doc, point.X, point.Y);
                Latitudes.Add(latLong["Latitude"]);
                Longitudes.Add(latLong["Longitude"]);
                Elevations.Add(point.Z);
            }

            curve.Dispose(); // Dispose Curves
            
            // The keys match the names in the MultiReturn attribute, which is how Dynamo maps the
            // dictionary entries to the node's separate outputs.
            var result = new Dictionary<string, object>()
            {
                {"Points", points },
                {"Latitude", Latitudes },
                {"Longitude", Longitudes },
                {"Elevation", Elevations }
            };

            return result;
        }

        [IsVisibleInDynamoLibrary(true)]
        public static List<Object> Offset(this Polyline polyline, [DefaultArgument("1.0")] double offset, [DefaultArgument("null")] Block block)
        {
            List<Object> lstOffsetObjects = new List<Object>();
            // As in the creation nodes, an omitted block means the offset copies go into model
            // space.
            if (block == null) { block = Document.Current.ModelSpace; }

            // Starts empty, so an object that is not one of the three polyline types, or whose
            // offset throws, produces an empty result list.
            DBObjectCollection offsetCurves = new DBObjectCollection();

            using (DocumentContext docContext = new DocumentContext(Document.Current.AcDocument.Database))
            {
                BlockTable blockTable = docContext.Transaction.GetObject(Document.Current.AcDocument.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord model = docContext.Transaction.GetObject(block.GetObjectId(), OpenMode.ForWrite) as BlockTableRecord;
                var dbObject = polyline.InternalDBObject;
                if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline)
                {
                    try
                    {
                        var pLine = (polyline.InternalDBObject) as Autodesk.AutoCAD.DatabaseServices.Polyline;

                        // GetOffsetCurves returns new entities that are not yet in the database;
                        // the loop below adds them to the block.
                        offsetCurves = pLine.GetOffsetCurves(offset);
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
                else if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline2d)
                {
                    try
                    {
                        var pLine = (polyline.InternalDBObject) as Autodesk.AutoCAD.DatabaseServices.Polyline2d;
                        offsetCurves = pLine.GetOffsetCurves(offset);
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
                else if (dbObject is Autodesk.AutoCAD.DatabaseServices.Polyline3d)
                {
                    try
                    {
                        var pLine = (polyline.InternalDBObject) as Autodesk.AutoCAD.DatabaseServices.Polyline3d;
                        offsetCurves = pLine.GetOffsetCurves(offset);
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
                // Each offset entity is appended to the block and registered with the transaction.
                // If a step fails for one entity, it is logged and skipped, so the returned list
                // can be shorter than the collection.
                foreach (Autodesk.AutoCAD.DatabaseServices.Entity offsetCurve in offsetCurves)
                {
                    try
                    {
                        ObjectId newPolylineId = model.AppendEntity(offsetCurve);
                        docContext.Transaction.AddNewlyCreatedDBObject(offsetCurve, true);
                        // The new entity is fetched back as a node Object by its handle string, so
                        // each list entry refers to the appended database entity.
                        lstOffsetObjects.Add(SelectionByQuery.GetObjectByObjectHandle(newPolylineId.Handle.ToString()));
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
            }
            return lstOffsetObjects;
        }

    }
}
