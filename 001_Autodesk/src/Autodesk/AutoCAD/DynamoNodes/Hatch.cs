/*
 * Wraps an AutoCAD hatch entity for Dynamo and can also build new hatches from PolyCurve
 * boundaries. The constructor reads each boundary loop into PolyCurves, either from its vertices
 * and bulges or by joining its 2D edge curves, and also reads the pattern name, scale and angle.
 * ByGeometry passes CommonConstruct a callback that sets the pattern and replaces all loops with
 * vertex-and-bulge loops built from each boundary. The callback then evaluates the hatch and sets
 * the layer, scale and angle. CollectionByPolyCurve writes a boundary into model space as separate
 * lines and arcs and returns their object IDs. Failures are mostly logged and skipped rather than
 * thrown.
 */
using System;
using System.Collections.Generic;

using Autodesk.DesignScript.Runtime;

using Log = Autodesk.Consulting.Log;
using Autodesk.DesignScript.Geometry;
using System.Collections;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DynamoApp.Services;
using DynamoServices;
using Curve = Autodesk.DesignScript.Geometry.Curve;
using DSArc = Autodesk.DesignScript.Geometry.Arc;

namespace Autodesk.AutoCAD.DynamoNodes
{
  /// <summary>
  /// Representation of a 2D Hatch
  /// </summary>
  [RegisterForTrace]
  public class Hatch : Object
  {
    /// <summary>
    /// Filled only by the constructor; a loop whose curves cannot be joined adds one entry per
    /// curve, so the count can differ from the number of loops.
    /// </summary>
    private List<PolyCurve> _geometry = new List<PolyCurve>();
    private string _pattern = "";
    /// <summary>
    /// Scale 1 and rotation 0 remain in place if reading the value from the hatch throws.
    /// </summary>
    private double _scale = 1;
    private double _rotation = 0;

    /// <summary>
    /// Polyline boundaries that form the closed area in which to place the hatch.
    /// </summary>
    public List<PolyCurve> Geometry { get => _geometry; }

    /// <summary>
    /// Hatch Pattern
    /// </summary>
    public string Pattern { get => _pattern; }

    /// <summary>
    /// The 2D or 3D scale factor with respect to the pattern.
    /// </summary>
    public double Scale { get => _scale; }

    /// <summary>
    /// Rotation is based on World Coordinate System.
    /// </summary>
    public double Rotation { get => _rotation; }

    internal Autodesk.AutoCAD.DatabaseServices.Hatch Internal
    {
      // The as cast yields null when the wrapped object is not a database hatch.
      get { return (AcObject as Autodesk.AutoCAD.DatabaseServices.Hatch); }
    }

    internal Hatch(Autodesk.AutoCAD.DatabaseServices.Hatch hatch, bool isDynamoOwned) : base(hatch, isDynamoOwned)
    {
      Log.Instance.Add("Hatch Constructor Started...");
      // Each loop is read inside its own try, so an error in one loop is logged and later loops
      // are still read.
      for (int i = 0; i < hatch.NumberOfLoops; i++)
      {
        Log.Instance.Add($"Loop {i}");
        try
        {
          HatchLoop loop = hatch.GetLoopAt(i);
          if (loop.IsPolyline)
          {
            List<Curve> curves = new List<Curve>();
            Log.Instance.Add($"isPolyline");
            var polyline = loop.Polyline;
            int count = polyline.Count;
            // Copies the loop's vertices and bulges into a database Polyline so ToPolyCurve can
            // convert it; start and end widths are passed as 1.
            Autodesk.AutoCAD.DatabaseServices.Polyline converted = new Autodesk.AutoCAD.DatabaseServices.Polyline(count);
            for (int j = 0; j < polyline.Count; j++)
            {
              var tempVertex = polyline[j];
              converted.AddVertexAt(j, tempVertex.Vertex, tempVertex.Bulge, 1, 1);
            }
            // Closes the loop by appending a copy of the first vertex at the end, so the converted
            // polyline has one more vertex than the loop.
            converted.AddVertexAt(converted.NumberOfVertices, polyline[0].Vertex, polyline[0].Bulge, 1, 1);
            // For a square loop of 4 vertices, the polyline passed here has 5 vertices, the last
            // repeating the first.
            Geometry.Add(converted.ToPolyCurve());
            Log.Instance.Add($"PolyCurve Added");
          }
          else
          {
            List<Curve> curves = new List<Curve>();
            foreach (var edge in loop.Curves)
            {
              // Each edge is converted in its own try, so a failing edge is dropped while the
              // other edges of the loop are kept.
              try
              {
                Log.Instance.Add($"{edge}");
                Curve tempCurve = (edge as Autodesk.AutoCAD.Geometry.Curve2d).ToCurve();
                // A null result from ToCurve is skipped, so it never reaches ByJoinedCurves.
                if (tempCurve != null)
                {
                  curves.Add(tempCurve);
                }
              }
              catch (Exception e)
              {
                Log.Instance.Exception(e);
              }
            }
            // A loop with no convertible edge adds nothing to Geometry.
            if (curves.Count > 0)
            {
              try
              {
                Geometry.Add(PolyCurve.ByJoinedCurves(curves));
                Log.Instance.Add($"PolyCurve Added");
              }
              catch (Exception e)
              {
                Log.Instance.Exception(e);
                // When the edges do not join, for example 3 edges with gaps, each edge becomes its
                // own PolyCurve, so 3 entries are added for that loop.
                var polyCurves = new List<PolyCurve>();
                foreach (var curve in curves)
                {
                  polyCurves.Add(PolyCurve.ByJoinedCurves(new Curve[] { curve }));
                }
                // This loop's separate pieces follow the PolyCurves of the earlier loops.
                Geometry.AddRange(polyCurves);
                Log.Instance.Warning($"Could not create a continuous PolyCurve");
              }
            }
            // Once the PolyCurves have been built, the converted source curves are disposed.
            foreach (var item in curves)
            {
              if (item != null)
              {
                item.Dispose();
              }
            }
          }
        }
        catch (Exception e)
        {
          Log.Instance.Exception(e);
        }
      }
      // Pattern, scale and rotation are each read in a separate try, so a failing read keeps only
      // that field's default.
      try
      {
        _pattern = hatch.PatternName;
        Log.Instance.Add($"Pattern: {_pattern}");
      }
      catch (Exception e)
      {
        Log.Instance.Exception(e);
      }
      try
      {
        _scale = hatch.PatternScale;
        Log.Instance.Add($"Scale: {_scale}");
      }
      catch (Exception e)
      {
        Log.Instance.Exception(e);
      }
      try
      {
        // PatternAngle is in radians and is stored in degrees; for example, π/4 becomes 45.
        _rotation = hatch.PatternAngle.RadToDeg();
        Log.Instance.Add($"Rotation: {_rotation}");
      }
      catch (Exception e)
      {
        Log.Instance.Exception(e);
      }
      Log.Instance.Add("Hatch Constructor Completed");
    }

    /// <summary>
    /// Locks the current document and makes sure the layer exists. Inside one transaction it then
    /// splits each boundary curve into arc and line segments and appends one entity per segment to
    /// model space. It commits and returns the new IDs in the order they were added.
    /// </summary>
    private static Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection CollectionByPolyCurve(PolyCurve boundary, string layer, Block block)
    {
      var objectIdCollection = new Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection();

      // The document lock is held for the whole database write, including the layer check.
      using (Document.Current.AcDocument.LockDocument())
      using (var dc = new DocumentContext(Document.Current.AcDocument))
      {
        AutoCADUtility.EnsureLayer(dc, Autodesk.Consulting.Utilities.GetLayer(layer));

        using (var tr = dc.Database.TransactionManager.StartTransaction())
        {
          var bt = tr.GetObject(dc.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
          var btr_ms = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
          var curves = boundary.Curves();
          foreach (var item in curves)
          {
            Log.Instance.Add($"{item}");
            // Segments that are arcs become Arc entities; all other segments are written as a
            // straight Line from their start point to their end point.
            var line = item.ApproximateWithArcAndLineSegments();
            foreach (var linecurve in line)
            {
              var arc = linecurve as DSArc;
              if (arc != null)
              {
                // rotate curve to x-y plane
                var test = new Autodesk.AutoCAD.DatabaseServices.Arc();
                var centerDyn = arc.CenterPoint;
                // The arc is mapped into the XY plane of a plane at its center, so that its start
                // and end angles can be measured about Z.
                var arcPlane = Plane.ByOriginNormal(centerDyn, arc.Normal);
                var inverse = arcPlane.ToCoordinateSystem().Inverse();
                var arcXY = (arc.Transform(inverse) as DSArc);

                // converting to vectors here is probably unnecessary, but it keeps the calculation for angle correct with respect to direction
                var startVec = Vector.ByTwoPoints(arcXY.CenterPoint, arcXY.StartPoint);
                var endVec = Vector.ByTwoPoints(arcXY.CenterPoint, arcXY.EndPoint);
                // The angles are passed through DegToRad below; for example, a start point lying
                // along +Y from the center gives 90, which becomes π/2.
                var startAngle = Vector.XAxis().AngleAboutAxis(startVec, Vector.ZAxis());
                var endAngle = Vector.XAxis().AngleAboutAxis(endVec, Vector.ZAxis());

                // The flat Arc is built at the transformed center with normal +Z; the matrix below
                // then maps the world axes onto the arc's plane at its real center, putting it
                // back in 3D.
                test.Center = arcXY.CenterPoint.ToPoint3d();
                test.Normal = new Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 1);
                // A rigid transform does not change the radius, so the original arc's radius
                // applies to the flat copy.
                test.Radius = arc.Radius;
                test.StartAngle = startAngle.DegToRad();
                test.EndAngle = endAngle.DegToRad();
                test.Layer = layer;
                var m = Autodesk.AutoCAD.Geometry.Matrix3d.AlignCoordinateSystem(Autodesk.AutoCAD.Geometry.Point3d.Origin,
                Autodesk.AutoCAD.Geometry.Vector3d.XAxis,
                Autodesk.AutoCAD.Geometry.Vector3d.YAxis,
                Autodesk.AutoCAD.Geometry.Vector3d.ZAxis,
                arc.CenterPoint.ToPoint3d(),
                arcPlane.XAxis.ToVector3d(),
                arcPlane.YAxis.ToVector3d(),
                arc.Normal.ToVector3d()
                );
                test.TransformBy(m);

                // Disposes the temporary Dynamo objects made for this arc; the segment itself is
                // disposed in the loop after all segments of the curve are written.
                arcXY.Dispose();
                centerDyn.Dispose();
                arcPlane.Dispose();
                inverse.Dispose();
                startVec.Dispose();
                endVec.Dispose();

                // AppendEntity adds the entity to model space, and AddNewlyCreatedDBObject then
                // registers it with the transaction.
                objectIdCollection.Add(btr_ms.AppendEntity(test));
                tr.AddNewlyCreatedDBObject(test, true);
                Log.Instance.Add($"Added Arc: {objectIdCollection[objectIdCollection.Count - 1]}");
              }
              else
              {
                var lineEntity = new Autodesk.AutoCAD.DatabaseServices.Line();
                lineEntity.StartPoint = linecurve.StartPoint.ToPoint3d();
                lineEntity.EndPoint = linecurve.EndPoint.ToPoint3d();
                lineEntity.Layer = layer;
                objectIdCollection.Add(btr_ms.AppendEntity(lineEntity));
                tr.AddNewlyCreatedDBObject(lineEntity, true);
                Log.Instance.Add($"Added Line: {objectIdCollection[objectIdCollection.Count - 1]}");
              }
            }
            foreach (var linecurve in line)
            {
              if (linecurve != null)
              {
                linecurve.Dispose();
              }
            }
          }
          // The original curves from boundary.Curves() are disposed only after all of their
          // segments have been written.
          foreach (var item in curves)
          {
            if (item != null)
            {
              item.Dispose();
            }
          }
          // Without Commit, the appended entities are discarded when the transaction is disposed.
          tr.Commit();
        }
      }

      return objectIdCollection;
    }

    /// <summary>
    /// Get a Hatch by Object
    /// </summary>
    /// <param name="obj"></param>
    /// <returns></returns>
    public static Hatch ByObject(Object obj)
    {
      // Returns null when the object is not a hatch; the wrapper is created with isDynamoOwned
      // false.
      if (obj.InternalDBObject is Autodesk.AutoCAD.DatabaseServices.Hatch hatch)
      {
        return new Hatch(obj.InternalDBObject as Autodesk.AutoCAD.DatabaseServices.Hatch, false);
      }
      return null;
    }

    private IList<string> GetPatterns()
    {
      var names = new List<string>();
      var db = this.AcDatabase;
      {
        using (var tr = db.TransactionManager.StartTransaction())
        {
          var bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
          var ms = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord;
        }
      }
      return names;
    }
    /// <summary>
    /// Create a Hatch by Geometry
    /// </summary>
    /// <param name="boundaries"></param>
    /// <param name="pattern"></param>
    /// <param name="scale"></param>
    /// <param name="rotation"></param>
    /// <param name="layer"></param>
    /// <param name="block"></param>
    /// <returns></returns>
    public static Hatch ByGeometry(
      List<PolyCurve> boundaries,
      [DefaultArgument("\"ANSI31\"")] string pattern,
      [DefaultArgument("1")] double scale,
      [DefaultArgument("0")] double rotation,
      [DefaultArgument("\"0\"")] string layer,
      [DefaultArgument("null")] Block block)
    {

      if (block == null)
      {
        // A null block falls back to the model space of the current document.
        block = Document.Current.ModelSpace;
      }
      var test = CommonConstruct<Hatch, Autodesk.AutoCAD.DatabaseServices.Hatch>
      (
          layer: layer,
          block: block,
          createAcObject: ctx => { return new Autodesk.AutoCAD.DatabaseServices.Hatch(); },
          setAcObjectProperties: (ctx, hatch, existing) =>
          {
            AutoCADUtility.EnsureLayer(ctx, Autodesk.Consulting.Utilities.GetLayer(layer));

            hatch.SetHatchPattern(HatchPatternType.PreDefined, pattern);

            // Loops are removed from the last index down, so removing a loop never shifts the
            // indices still to be removed; this clears any loops the hatch already has before new
            // ones are appended.
            for (int i = hatch.NumberOfLoops - 1; i >= 0; i--)
            {
              hatch.RemoveLoopAt(i);
            }
            CoordinateSystem startCS = null;
            CoordinateSystem midCS = null;
            CoordinateSystem endCS = null;
            for (int i = 0; i < boundaries.Count; i++)
            {
              try
              {
                var polybound = boundaries[i].Transform(CoordinateSystem.Identity()) as PolyCurve;
                if (boundaries[i].Normal.Z < 0)
                {
                }
                var temppts = new Autodesk.AutoCAD.Geometry.Point2dCollection();
                var bulges = new Autodesk.AutoCAD.Geometry.DoubleCollection();
                foreach (var line in polybound.Curves())
                {
                  // Parameters 0, 0.5 and 1 sample the start, middle and end of each curve. Only
                  // the start point is stored, because the next curve starts where this one ends.
                  startCS = line.CoordinateSystemAtParameter(0);
                  midCS = line.CoordinateSystemAtParameter(0.5);
                  endCS = line.CoordinateSystemAtParameter(1);
                  var startPt = startCS.Origin.ToPoint2d();
                  var endPt = endCS.Origin.ToPoint2d();
                  var midPt = midCS.Origin.ToPoint2d();
                  Log.Instance.Add($"Start: {startPt}");
                  Log.Instance.Add($"Mid: {midPt}");
                  Log.Instance.Add($"End: {endPt}");
                  // When the Y axes at start, middle and end are parallel within TOLERANCE (dot
                  // product near 1), the curve is treated as straight with bulge 0; otherwise it
                  // is fitted as a circular arc through the three points.
                  if (Math.Abs(startCS.YAxis.Dot(midCS.YAxis) - 1) < Autodesk.Consulting.Utilities.TOLERANCE && Math.Abs(midCS.YAxis.Dot(endCS.YAxis) - 1) < Autodesk.Consulting.Utilities.TOLERANCE)
                  {
                    temppts.Add(startPt);
                    bulges.Add(0);
                  }
                  else
                  {
                    var arc = new Autodesk.AutoCAD.Geometry.CircularArc2d(startPt, midPt, endPt);
                    var start = arc.StartAngle;
                    // Shifting the start angle down by 2π keeps the sweep (end minus start)
                    // positive. For example, a start of 3π/2 and an end of π/2 give a start of
                    // -π/2, a sweep of π and a bulge of tan(π/4) = 1, which is a semicircle.
                    if (arc.StartAngle > arc.EndAngle)
                    {
                      start = arc.StartAngle - (2 * Math.PI);
                    }
                    else
                    {
                      start = arc.StartAngle;
                    }
                    var bulge = Math.Tan((arc.EndAngle - start) / 4.0);
                    // The bulge is negated for clockwise arcs.
                    if (arc.IsClockWise)
                    {
                      bulge = -bulge;
                    }
                    temppts.Add(startPt);
                    bulges.Add(bulge);
                    Log.Instance.Add($"{bulge}");
                  }
                }
                // Closes the loop by repeating the first point and its bulge; a boundary with no
                // curves throws here and is logged and skipped.
                temppts.Add(temppts[0]);
                bulges.Add(bulges[0]);
                // The loop is appended only after every curve of the boundary has been read, so a
                // boundary that fails partway adds no loop.
                hatch.AppendLoop(HatchLoopTypes.Default, temppts, bulges);
                if (polybound != null)
                {
                  polybound.Dispose();
                }
                if (startCS != null)
                {
                  startCS.Dispose();
                }
                if (endCS != null)
                {
                  endCS.Dispose();
                }
                if (midCS != null)
                {
                  midCS.Dispose();
                }
              }
              catch (Exception e)
              {
                Log.Instance.Add($"ERROR: {e.Message}");
              }
            }
            // update the hatch
            hatch.EvaluateHatch(true);
            Log.Instance.Add($"Hatch Evaluate");

            hatch.Layer = layer;
            hatch.PatternScale = scale;
            // Rotation is given in degrees and stored in radians; for example, 90 becomes π/2.
            hatch.PatternAngle = rotation.DegToRad();

            hatch.Draw();

            return true;
          }
      );
      return test;
    }
    public override string ToString()
    {
      // The count is the number of Geometry PolyCurves, which can exceed the number of hatch loops
      // when a loop could not be joined.
      return $"Hatch(Loops={this.Geometry.Count})";
    }
  }

}
