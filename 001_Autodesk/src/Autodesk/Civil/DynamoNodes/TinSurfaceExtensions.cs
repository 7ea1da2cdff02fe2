using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Runtime;
using Object = Autodesk.AutoCAD.DynamoNodes.Object;
using Autodesk.Civil.ApplicationServices;

using DSPolyCurve = Autodesk.DesignScript.Geometry.PolyCurve;
using DSMesh = Autodesk.DesignScript.Geometry.Mesh;
using DSPoint = Autodesk.DesignScript.Geometry.Point;
using DSCoordinateSystem = Autodesk.DesignScript.Geometry.CoordinateSystem;
using DSVector = Autodesk.DesignScript.Geometry.Vector;
using IndexGroup = Autodesk.DesignScript.Geometry.IndexGroup;
using AcadPoint = Autodesk.AutoCAD.Geometry.Point3d;
using Transform = Autodesk.AutoCAD.Geometry.Matrix3d;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Document = Autodesk.AutoCAD.ApplicationServices.Document;


namespace Autodesk.Civil.DynamoNodes
{
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
    public static class TinSurfaceExtensions
    {
        /// <summary>
        /// Workaround to get around Internal native to AutoCAD DLLs
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="args"></param>
        /// <returns></returns>
        private static T CreateInstance<T>(params object[] args)
      {
        // The constructor being reached is non-public, so normal construction cannot be used.
        // CreateInstance looks it up by full type name, with case-sensitive matching, and passes
        // args as constructor arguments.
        var type = typeof (T);
        var instance = type.Assembly.CreateInstance(
          type.FullName, false,
          BindingFlags.Instance | BindingFlags.NonPublic,
          null, args, null, null);
        // If no type of that name is found in the assembly, CreateInstance yields null and the
        // cast returns null for a reference T.
        return (T) instance;
      }

        /// <summary>
        /// Returns a Mesh object from a surface
        /// </summary>
        /// <param name="surface"></param>
        /// <returns></returns>

        [IsVisibleInDynamoLibrary(true)]
        public static DSMesh GetMesh(this TinSurface surface)
        {
            // faceIndices is never filled or read.
            List<IndexGroup> faceIndices = new List<IndexGroup>();
            DSMesh mesh = null;
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    List<IndexGroup> faces = new List<IndexGroup>();
                    List<DSPoint> vertices = new List<DSPoint>();

                    // Each triangle gets its own three points, so shared vertices are repeated.
                    // For n triangles the mesh has 3n points and triangle k uses indices 3k, 3k+1
                    // and 3k+2.
                    foreach (TinSurfaceTriangle face in civilsurface.Triangles)
                    {
                        // The base index is taken before the three Adds. For the third triangle (k
                        // = 2) vertices.Count is 6, so its group is 6, 7, 8.
                        uint pointCount = Convert.ToUInt32(vertices.Count);
                        vertices.Add(AutoCADToDynamo.ToPoint(face.Vertex1.Location));
                        vertices.Add(AutoCADToDynamo.ToPoint(face.Vertex2.Location));
                        vertices.Add(AutoCADToDynamo.ToPoint(face.Vertex3.Location));
                        IndexGroup indexgroup = IndexGroup.ByIndices(pointCount, pointCount + 1, pointCount + 2);
                        faces.Add(indexgroup);
                    }
                    // The Dynamo points are disposed only after the mesh is built from them,
                    // because the mesh creation reads them.
                    mesh = DSMesh.ByPointsFaceIndices(vertices, faces);
                    foreach (var pointtodis in vertices)
                    {
                        pointtodis.Dispose();
                    }
                    faces.Clear();

                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            // Any failure inside the try is logged and null is returned instead of a partial mesh.
            return mesh;

        }

        /// <summary>
        /// Add  Breaklines enforce the general direction of the generated triangles to follow the specified polylines
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="breaklineEntities"></param>
        /// <param name="midOrdinate">The accepted distance between a point on a curve segment and the derived straight line that joins the start and end points of the midpoints of the chords. A minimum value of 0.1 is recommended. Specify 0 to not create point along lines</param>
        /// <param name="maxDist">Maximum distance between two consecutive points that make up a breakline. If the distance between two points exceeds the specified value, then a new point will be added between the two points.</param>
        /// <param name="weedingDist">The minimum distance between two consecutive vertices in a breakline. If the distance between two points is less than the specified value, then the point will be removed. Specify 0 to not remove points</param>
        /// <param name="weedingAngle">The difference in path direction between three consecutive vertices. If the angle is less than the specified value, then the middle point will be removed. Specify 0 to not remove points based on direction</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.Civil.DynamoNodes.TinSurface AddStandardBreaklines(this Autodesk.Civil.DynamoNodes.TinSurface surface,
            List<Autodesk.AutoCAD.DynamoNodes.Object> breaklineEntities,
            double midOrdinate = 0.1, double maxDist = 10,
            double weedingDist = 0.1, double weedingAngle = 0.5)
        {
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {

                    // If the wrapped object is not a Civil TinSurface, the as-cast gives null. The
                    // call that follows then throws, the exception is logged, and the surface is
                    // returned unchanged.
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    ObjectIdCollection objIds = new ObjectIdCollection();
                    foreach (var breaklineEntity in breaklineEntities)
                    {
                        objIds.Add(breaklineEntity.InternalObjectId);
                    }
                    // All entities go in as one set in a single definition operation, with the
                    // four tolerances passed through unchanged.
                    civilsurface.BreaklinesDefinition.AddStandardBreaklines(objIds, midOrdinate, maxDist, weedingDist, weedingAngle);
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            // The same wrapper is returned whether or not the breaklines were added, so later
            // nodes can be chained. A failure shows only in the log.
            return surface;
        }

        /// <summary>
        /// The reported elevation of a triangle vertex may be altered to match that of a conflicting breakline so no new triangles are created
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="breaklineEntities"></param>
        /// <param name="midOrdinate">The accepted distance between a point on a curve segment and the derived straight line that joins the start and end points of the midpoints of the chords. A minimum value of 0.1 is recommended. Specify 0 to not create point along lines</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.Civil.DynamoNodes.TinSurface AddNonDestructiveBreaklines(this Autodesk.Civil.DynamoNodes.TinSurface surface,
            List<Autodesk.AutoCAD.DynamoNodes.Object> breaklineEntities,
            double midOrdinate = 0.1)
        {
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {

                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    ObjectIdCollection objIds = new ObjectIdCollection();
                    foreach (var breaklineEntity in breaklineEntities)
                    {
                        objIds.Add(breaklineEntity.InternalObjectId);
                    }
                    // Only the mid-ordinate tolerance applies to non-destructive breaklines.
                    civilsurface.BreaklinesDefinition.AddNonDestructiveBreaklines(objIds, midOrdinate);
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return surface;
        }

        /// <summary>
        /// The midpoints of the specified polylines will be added as vertices in the TIN surface.
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="breaklineEntities"></param>
        /// <param name="midOrdinate">The accepted distance between a point on a curve segment and the derived straight line that joins the start and end points of the midpoints of the chords. A minimum value of 0.1 is recommended. Specify 0 to not create point along lines</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.Civil.DynamoNodes.TinSurface AddProximityBreaklines(this Autodesk.Civil.DynamoNodes.TinSurface surface,
            List<Autodesk.AutoCAD.DynamoNodes.Object> breaklineEntities,
            double midOrdinate = 0.1)
        {
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {

                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    ObjectIdCollection objIds = new ObjectIdCollection();
                    foreach (var breaklineEntity in breaklineEntities)
                    {
                        objIds.Add(breaklineEntity.InternalObjectId);
                    }
                    // Only the mid-ordinate tolerance applies to proximity breaklines.
                    civilsurface.BreaklinesDefinition.AddProximityBreaklines(objIds, midOrdinate);
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return surface;
        }

        /// <summary>
        /// The end points of each polyline segment are offset by a user specified amount and then snapped to the nearest (to the offset) point on the surface. The remainder of the polyline will follow the surface and its overall direction is affected by the options
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="breaklineEntities"></param>
        /// <param name="midOrdinate">The accepted distance between a point on a curve segment and the derived straight line that joins the start and end points of the midpoints of the chords. A minimum value of 0.1 is recommended. Specify 0 to not create point along lines</param>
        /// <param name="maxDist">Maximum distance between two consecutive points that make up a breakline. If the distance between two points exceeds the specified value, then a new point will be added between the two points.</param>
        /// <param name="weedingDist">The minimum distance between two consecutive vertices in a breakline. If the distance between two points is less than the specified value, then the point will be removed. Specify 0 to not remove points</param>
        /// <param name="weedingAngle">The difference in path direction between three consecutive vertices. If the angle is less than the specified value, then the middle point will be removed. Specify 0 to not remove points based on direction</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.Civil.DynamoNodes.TinSurface AddWallBreaklines(this Autodesk.Civil.DynamoNodes.TinSurface surface,
                  List<Autodesk.AutoCAD.DynamoNodes.Object> breaklineEntities,
                  double midOrdinate = 0.1, double maxDist = 10,
                  double weedingDist = 0.1, double weedingAngle = 0.5)
        {
            
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {

                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    var wbl=new List<WallBreaklineCreationData>();
                    foreach (Autodesk.AutoCAD.DynamoNodes.Object breaklineEntity in breaklineEntities)
                    {
                        WallBreaklineCreationData temp = new WallBreaklineCreationData();
                        temp.SourceId = breaklineEntity.InternalObjectId;
                        // Each wall takes its elevation from the lowest Z of its entity's extents
                        // and is always offset to the right side. There is no per-entity input for
                        // either value.
                        temp.Elevation = breaklineEntity.Extents.MinPoint.Z;
                        temp.IsRightSideOffset = true;
                        wbl.Add(temp);
                    }
                    // The creation data is passed as an array, one element per input entity, in
                    // input order.
                    civilsurface.BreaklinesDefinition.AddWallBreaklines(wbl.ToArray(), midOrdinate, maxDist, weedingDist, weedingAngle);
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return surface;
        }

        /// <summary>
        /// Build a closed polyline, based on the triangle edges closest to the user defined boundary.
        /// </summary>
        /// <param name="surface"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> ExtractBorder(this Autodesk.Civil.DynamoNodes.TinSurface surface)
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> boundary = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // The border is drawn as new entities using the model extraction settings.
                    // Each new id is then wrapped as a Dynamo object through its handle.
                    ObjectIdCollection objIds = civilsurface.ExtractBorder(SurfaceExtractionSettingsType.Model);
                    foreach (ObjectId objId in objIds)
                    {
                        boundary.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));
                    }

                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return boundary;
        }

        /// <summary>
        /// Create contours at a user specified elevation interval.
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="interval">The new contours are created at the specified regular interval.</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> ExtractContoursByInterval(this Autodesk.Civil.DynamoNodes.TinSurface surface, double interval = 1.0)
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> contours = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // With only an interval, the surface's own elevation range sets where contours
                    // start and stop.
                    ObjectIdCollection objIds = civilsurface.ExtractContours(interval);
                    foreach (ObjectId objId in objIds)
                    {
                        contours.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));
                    }

                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return contours;
        }

        /// <summary>
        /// Create contours at a user specified elevation interval.
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="lowElevation">The contours are created at the specified elevation as a minimum</param>
        /// <param name="highElevation">The contours are created at the specified elevation as a maximum</param>
        /// <param name="interval">The new contours are created at the specified regular interval.</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> ExtractContoursByElevationsInterval(this Autodesk.Civil.DynamoNodes.TinSurface surface, double lowElevation, double highElevation, double interval = 1.0)
        {
            
            List<Autodesk.AutoCAD.DynamoNodes.Object> contours = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // The contours are limited to the range from lowElevation to highElevation,
                    // spaced by interval. For example, 100 to 105 with interval 1 asks for levels
                    // 100 through 105.
                    ObjectIdCollection objIds = civilsurface.ExtractContours(lowElevation, highElevation, interval);
                    foreach (ObjectId objId in objIds)
                    {
                        contours.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));
                    }

                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return contours;
        }

    

        /// <summary>
        /// Build a closed line work based on the watershed of the surface
        /// </summary>
        /// <param name="surface"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> ExtractWatershed(this Autodesk.Civil.DynamoNodes.TinSurface surface)
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> wsLines = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                try
                {

                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // The watershed lines are created as entities with the model extraction
                    // settings and returned as wrapped objects.
                    ObjectIdCollection objIds = civilsurface.ExtractWatershed(SurfaceExtractionSettingsType.Model);
                    foreach (ObjectId objId in objIds)
                    {
                        wsLines.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));
                    }

                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return wsLines;
        }


        /// <summary>
        /// Create a volume by extruding the surface down by a user defined depth
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="depth"></param>
        /// <param name="layer">Layer for the Solid to be put on</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> CreateSolids(
            this Autodesk.Civil.DynamoNodes.TinSurface surface, double depth, string layer = "0",
            string path = "")//Solid Color could not be added
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> returnobject = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            // The surface is checked for null before the triangle count, because the count
            // dereferences it.
            if (surface == null)
            {
                string mesgge = "Surface is not valid";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            // Surfaces with more than 100000 triangles are refused before any solid is built. The
            // node then returns an empty list and logs an error.
            var count = (surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface).Triangles.Count;
            if (count>100000)
            {
                string mesgge = "Surface contains more than 100000 triangles. Operation Cancelled";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
               return returnobject;
            }
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                // The layer is ensured before the solids are created, so the layer name passed to
                // the API exists in this drawing.
                AutoCADUtility.EnsureLayer(ctx, Consulting.Utilities.GetLayer(layer));
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // The CAD API is always given a positive depth. A negative input is applied
                    // afterwards as a vertical move. For example, depth -3 builds the solids 3
                    // below the surface, then shifts them by -3 in Z.
                    var newdepth = Math.Abs(depth);
                    // A null, empty or whitespace-only path means the solids go into the current
                    // drawing. Any other value sends them to that file.
                    if (String.IsNullOrEmpty(path) || String.IsNullOrWhiteSpace(path))
                    {
                        // The trailing 0 is passed unchanged to the API; its meaning is not set
                        // here.
                        ObjectIdCollection objIds = civilsurface.CreateSolidsAtDepth(newdepth, layer, 0);
                        foreach (ObjectId objId in objIds)
                        {
                            var obj = SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString());
                            if (depth < 0)
                            {
                                // Only the in-drawing solids are moved here, by the signed depth.
                                // With depth 2 nothing moves; with depth -2 each returned object
                                // is moved 2 down.
                                obj = obj.Transform(DSCoordinateSystem.ByOrigin(0, 0, depth));
                            }
                            returnobject.Add(obj);
                        }
                    }
                    else
                    {

                        // The CAD file is written with the positive depth; the solids are then
                        // opened in that file and shifted by the signed depth, so a negative depth
                        // only takes effect after this step.
                        ObjectIdCollection objIds = civilsurface.CreateSolidsAtDepthToFile(newdepth, layer, 0, ref path);
                        // Handles are kept rather than ObjectIds because ids belong to one open
                        // database. The handles are looked up again once the written file is
                        // opened as its own document.
                        var handles = objIds.Cast<ObjectId>().Select(x => x.Handle);
                        if (depth < 0)
                        {
                            var matrix = Matrix3d.Displacement(new Autodesk.AutoCAD.Geometry.Vector3d(0, 0, depth));
                            // The file at path is opened as a separate document, edited and saved.
                            // It is not the drawing bound to ctx, so it needs its own lock and
                            // transaction.
                            using (var doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(path, false))
                            {
                                using (doc.LockDocument())
                                {
                                    Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
                                    {
                                        using (Autodesk.AutoCAD.DatabaseServices.Transaction tr = db.TransactionManager.StartTransaction())
                                        {
                                            foreach (var handle in handles)
                                            {
                                                // A handle that does not resolve in the opened file
                                                // gives ObjectId.Null. It is logged and skipped, so
                                                // the other solids are still moved.
                                                var objid = db.GetObjectId(false, handle, 0);
                                                if (objid != ObjectId.Null)
                                                {
                                                    var id = tr.GetObject(objid, OpenMode.ForWrite);
                                                    Autodesk.Consulting.Log.Instance.Info(string.Format("Object: {0}", id));
                                                    if (id is Autodesk.AutoCAD.DatabaseServices.Entity)
                                                    {
                                                        try
                                                        {
                                                            ((Autodesk.AutoCAD.DatabaseServices.Entity)id).TransformBy(matrix);
                                                        }
                                                        catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }
                                                    }
                                                }
                                                else
                                                {
                                                    Autodesk.Consulting.Log.Instance.Error("ObjectId is null");
                                                
                                                }
                                            }
                                            // The commit has to come before CloseAndSave, or the
                                            // moves are lost when the file is written.
                                            tr.Commit();
                                        }
                                    }
                                }
                                // When depth is not negative the file is never reopened. In both
                                // file cases the returned list stays empty, because the solids
                                // live in the file and not in the current drawing.
                                doc.CloseAndSave(path);
                            }
                        }

                    }
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return returnobject;
        }

        /// <summary>
        /// Create a volume on a flat surface at a user defined elevation above the surface
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="elevation"></param>
        /// <param name="layer">Layer for the Solid to be put on</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> CreateSolidsAtFixedElevation(
          this Autodesk.Civil.DynamoNodes.TinSurface surface, double elevation, string layer = "0",
            string path = "")//Solid Color could not be added
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> returnobject = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            if (surface == null)
            {
                string mesgge = "Surface is not valid";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            var count = (surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface).Triangles.Count;
            // The same 100000-triangle limit as the depth solids applies here.
            if (count > 100000)
            {
                string mesgge = "Surface contains more than 100000 triangles. Operation Cancelled";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                AutoCADUtility.EnsureLayer(ctx, Consulting.Utilities.GetLayer(layer));
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    if (String.IsNullOrEmpty(path) || String.IsNullOrWhiteSpace(path))
                    {
                        ObjectIdCollection objIds = civilsurface.CreateSolidsAtFixedElevation(elevation, layer, 0);
                        foreach (ObjectId objId in objIds)
                        {
                            returnobject.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));
                        }
                    }
                    else
                    {
                        // In file mode the solids are written to path and nothing is returned. The
                        // list stays empty.
                        civilsurface.CreateSolidsAtFixedElevationToFile(elevation, layer, 0, ref path);
                    }
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return returnobject;

        }

        /// <summary>
        /// Create a volume by extruding a surface to another surface.
        /// </summary>
        /// <param name="surface"></param>
        /// <param name="bottomSurface"></param>
        /// <param name="layer">Layer for the Solid to be put on</param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static List<Autodesk.AutoCAD.DynamoNodes.Object> CreateSolidsAtSurface(
            this Autodesk.Civil.DynamoNodes.TinSurface surface, TinSurface bottomSurface, string layer = "0", string path = "")
        {
            List<Autodesk.AutoCAD.DynamoNodes.Object> returnobject = new List<Autodesk.AutoCAD.DynamoNodes.Object>();
            if (surface == null)
            {
                string mesgge = "Top Surface is not valid";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            // The triangle limit is checked on the top surface only. The bottom surface is checked
            // for null, not for size.
            var count = (surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface).Triangles.Count;
            if (count > 100000)
            {
                string mesgge = "Surface contains more than 100000 triangles. Operation Cancelled";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            if (bottomSurface == null)
            {
                string mesgge = "Bottom Surface is not valid";
                Autodesk.Consulting.Log.Instance.Error(mesgge);
                return returnobject;
            }
            using (var ctx = new DocumentContext(surface.InternalDBObject.Database))
            {
                AutoCADUtility.EnsureLayer(ctx, Consulting.Utilities.GetLayer(layer));
                // Model space is opened for write inside the context's transaction. The solids
                // themselves are added by the surface API, not through btr.
                BlockTable blkTblRec = ctx.Transaction.GetObject(ctx.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord btr = ctx.Transaction.GetObject(blkTblRec[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    // The bottom surface is passed by its database id, so both surfaces need to be
                    // in the same drawing.
                    var civilBottomsurface = bottomSurface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    if (String.IsNullOrEmpty(path) || String.IsNullOrWhiteSpace(path)) { 
                    ObjectIdCollection objIds = civilsurface.CreateSolidsAtSurface(civilBottomsurface.Id, layer, 0);
                    foreach (ObjectId objId in objIds)
                    {
                        Solid3d aecobj = ctx.Transaction.GetObject(objId, OpenMode.ForWrite) as Solid3d;
                        returnobject.Add(SelectionByQuery.GetObjectByObjectHandle(objId.Handle.ToString()));


                    }
                    }
                    else { 
                    // In file mode nothing is returned, as with the other solid nodes.
                    civilsurface.CreateSolidsAtSurfaceToFile(civilBottomsurface.Id, layer, 0, ref path);
                    }
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
            return returnobject;

        }

        /// <summary>
        /// Crops this surface by the given curves into a new surface named newName, keeping the
        /// area that contains keepLocation. It returns that surface when it is found by name in the
        /// active drawing, and null otherwise.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Autodesk.Civil.DynamoNodes.Surface Crop(
        this Autodesk.Civil.DynamoNodes.TinSurface surface, string newName, List<Autodesk.AutoCAD.DynamoNodes.Object> croppingObjects, DSPoint keepLocation)
        {

            Autodesk.Civil.DynamoNodes.Surface returnobj = null;
            bool cropped = false;
            if (String.IsNullOrEmpty(newName) || String.IsNullOrWhiteSpace(newName))
            {
                Consulting.Log.Instance.Error("New Name is invalid");
                return returnobj;
            }
            // Each guard logs an error and returns null before any database work starts.
            if (croppingObjects == null || croppingObjects.Count()==0)
            {
                Consulting.Log.Instance.Error("No Cropping Objects found");
                return returnobj;
            }
            if (keepLocation == null)
            {
                Consulting.Log.Instance.Error("Keep Location point is invalid");
                return returnobj;
            }
        
        // This uses the current Dynamo document, not the surface's own database, so the surface
        // has to belong to the active drawing.
        using (var ctx = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
            {
                BlockTable blkTblRec = ctx.Transaction.GetObject(ctx.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord btr = ctx.Transaction.GetObject(blkTblRec[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                try
                {
                    var civilsurface = surface.InternalDBObject as Autodesk.Civil.DatabaseServices.TinSurface;
                    ObjectIdCollection croppingObjCollection = new ObjectIdCollection();
                    foreach (Autodesk.AutoCAD.DynamoNodes.Object obj in croppingObjects)
                    {
                        if (obj.InternalDBObject is Autodesk.AutoCAD.DatabaseServices.Curve)
                        {
                            Autodesk.AutoCAD.DatabaseServices.Curve crv = obj.InternalDBObject as Autodesk.AutoCAD.DatabaseServices.Curve;
                            // The condition is true for every curve, so every Curve entity is
                            // accepted. Entities that are not curves are dropped without a
                            // message.
                            if (crv.IsPlanar == true || crv.IsPlanar == false)
                            {
                                croppingObjCollection.Add(obj.InternalObjectId);
                            }
                        }
                    }
                    // The cropped surface is built in an in-memory database and then copied into
                    // model space of the current drawing. The temporary database is disposed after
                    // the copy.
                    using (Database Tempdb = new Database()) { 
                    using (Transaction trans = Tempdb.TransactionManager.StartTransaction()) { 
                       

                        if (croppingObjCollection.Count > 0)
                    {
                        // The keep point is reduced to 2D, so its Z value is ignored.
                        var objId = Autodesk.Civil.DatabaseServices.TinSurface.CreateByCropping(Tempdb, newName, surface.InternalObjectId, croppingObjCollection, DynamoToAutoCAD.ToPoint2d(keepLocation));
                        if (objId != ObjectId.Null)
                        {
                            // With DuplicateRecordCloning.Ignore, records that already exist in
                            // the target drawing are left as they are rather than overwritten.
                            Tempdb.WblockCloneObjects(new ObjectIdCollection(new ObjectId[] { objId }), btr.ObjectId, new Autodesk.AutoCAD.DatabaseServices.IdMapping(), DuplicateRecordCloning.Ignore, false);
                            cropped = true;
                        }
                        else
                        {
                            Consulting.Log.Instance.Error("Failed to create surface by cropping");
                        }
                    }
                    else { Consulting.Log.Instance.Error("Cropping Objects are not valid planar curves"); }
                    }
                    }
                }
                catch (Exception ex) { Autodesk.Consulting.Log.Instance.Exception(ex); }

            }
    
            // A second context finds the copied surface by name, once cropping has made one.
            if (cropped)
            using (var ctx = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
            {
                foreach (ObjectId siteId in Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetSurfaceIds())
                {
                    var dbObject = ctx.Transaction.GetObject(siteId, OpenMode.ForRead);
                    if (dbObject is Autodesk.Civil.DatabaseServices.TinSurface)
                    {
                        var newTinsurface = dbObject as Autodesk.Civil.DatabaseServices.TinSurface;
                        if (newTinsurface != null)
                        {
                            // The first TinSurface whose name matches exactly wins. Names are
                            // compared with case sensitivity.
                            if (newTinsurface.Name == newName)
                            {
                                returnobj = SelectionByQuery.GetObjectByObjectHandle(siteId.Handle.ToString()) as Autodesk.Civil.DynamoNodes.Surface;
                                break;
                            }
                        }
                        else { Consulting.Log.Instance.Error("Object is null"); }
                    }
                    else
                    { Consulting.Log.Instance.Error("Object is not a TinSurface "); }
                }
            }

            return returnobj;

        }



    }
}
