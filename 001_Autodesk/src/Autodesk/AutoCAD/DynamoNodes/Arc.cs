/*
 * Wraps an AutoCAD database arc as a Dynamo object and converts it to and from a DesignScript arc.
 * Geometry rebuilds a DesignScript arc from the database arc's points. ByGeometry flattens the
 * input arc into a local XY frame, reads its angles there, then moves the result back into the
 * arc's plane.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using GeometryConversion = Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.DesignScript.Geometry;
using Db = Autodesk.AutoCAD.DatabaseServices;
using DSArc = Autodesk.DesignScript.Geometry.Arc;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.DesignScript.Runtime;
using Autodesk.Consulting;
using DynamoServices;

namespace Autodesk.AutoCAD.DynamoNodes
{
	[RegisterForTraceAttribute]
    public class Arc : Object
	{
		/// <summary>
		/// A new DesignScript arc is built on each read, so ToString also creates one.
		/// </summary>
		public DSArc Geometry
		{
			get
			{
				var center = Internal.Center;
				var start  = Internal.StartPoint;
				var end    = Internal.EndPoint;

				return DSArc.ByCenterPointStartPointEndPoint
				(
					center.ToPoint(),
					start.ToPoint(),
					end.ToPoint()
				);
			}
		}

		internal Db.Arc Internal
		{
			get
			{
				// Null when the wrapped object is not a database arc.
				return this.AcObject as Db.Arc;
			}
		}

		internal Arc(Db.Arc arc, bool isDynamoOwned) : base(arc, isDynamoOwned)
		{
		}

		public static Arc ByObject(Object obj)
		{
            // Any other object type yields null; the wrapper is not Dynamo-owned.
            if (obj.InternalDBObject is Db.Arc)
            {
                return new Arc(
                    obj.InternalDBObject as Db.Arc, false);
            }
            return (null);
		}

		public static Arc ByGeometry(DSArc arc, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")] Block block)
		{
			// A null block places the arc in the current document's model space.
			if (block == null)
			{
				block = Document.Current.ModelSpace;
			}

			return Object.CommonConstruct<Arc, Db.Arc>(
				layer, 
				block,
				ctx => new Db.Arc(),
				(ctx, a, existing) =>
				{
					AutoCADUtility.EnsureLayer(ctx, Autodesk.Consulting.Utilities.GetLayer(layer));

					var center = arc.CenterPoint;
					var plane  = Autodesk.DesignScript.Geometry.Plane.ByOriginNormal(center, arc.Normal);
					// The inverse maps the arc's plane onto world XY with the center at the
					// origin, so angles can be measured about Z.
					var cs     = plane.ToCoordinateSystem().Inverse();

					var localArc = arc.Transform(cs) as DSArc;
					// get the start and end points relative to the center
					var start = Vector.ByTwoPoints(localArc.CenterPoint, localArc.StartPoint);
					var end   = Vector.ByTwoPoints(localArc.CenterPoint, localArc.EndPoint);
					// get the angle between the base CoordinateSystem's XAxis and the start / end points
					var localStartAngle = Vector.XAxis().AngleAboutAxis(start, Vector.ZAxis());
					// Angles come back in degrees: an arc from local X to local Y gives 0 and 90,
					// stored below as 0 and π/2 radians.
					var localEndAngle   = Vector.XAxis().AngleAboutAxis(end, Vector.ZAxis());

					a.Center      = DynamoToAutoCAD.ToPoint3d(localArc.CenterPoint);
					a.Normal      = new Vector3d(0, 0, 1);
					a.Radius      = arc.Radius;
					a.StartAngle  = GeometryConversion.Utils.DegToRad(localStartAngle);
					a.EndAngle    = GeometryConversion.Utils.DegToRad(localEndAngle);
					a.Layer       = layer;

					// Aligns world axes with the plane's axes at the arc center, moving the flat
					// arc back onto the input arc.
					var targetCS  = Matrix3d.AlignCoordinateSystem(new Point3d(0,0,0), Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, 
					  DynamoToAutoCAD.ToPoint3d(arc.CenterPoint), DynamoToAutoCAD.ToVector3d(plane.XAxis), DynamoToAutoCAD.ToVector3d(plane.YAxis), DynamoToAutoCAD.ToVector3d(arc.Normal));
					
					a.TransformBy(targetCS);

					// Disposes the intermediate DesignScript geometry created here.
					localArc.Dispose();
					center.Dispose();
					plane.Dispose();
					cs.Dispose();
					start.Dispose();
					end.Dispose();
					
					return true;
				});
		}

		public static Arc ByThreePoints(Point firstPoint, Point secondPoint, Point thirdPoint, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")] Block block)
		{
			return Arc.ByGeometry(
			  DSArc.ByThreePoints(firstPoint, secondPoint, thirdPoint),
			  layer,
			  block
			 );
		}

		public override string ToString()
        {
			return $"Arc(Geometry={Geometry})";
        }
	}
}
