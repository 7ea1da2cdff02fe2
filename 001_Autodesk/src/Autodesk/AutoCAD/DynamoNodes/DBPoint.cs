using Autodesk.AECC.Interop.Land;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using DynamoServices;
using System;
using System.Drawing;
using ADB = Autodesk.AutoCAD.DatabaseServices;
using ADR = Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// Wraps a point entity of the drawing.
    /// </summary>
    [RegisterForTrace]
    public class DBPoint : Autodesk.AutoCAD.DynamoNodes.Object
    {
        #region PUBLIC API

        /// <summary>
        /// Return a portable version of the current geometry
        /// </summary>
        public DesignScript.Geometry.Point Geometry
        {
            get
            {
                return AutoCADToDynamo.ToPoint(Internal.Position);
            }
        }

        /// <summary>
        /// X, Y and Z read the raw position directly, without the conversion that Geometry applies.
        /// </summary>
        public double X
        {
            get
            {
                return Internal.Position.X;
            }
        }

        public double Y
        {
            get
            {
                return Internal.Position.Y;
            }
        }

        public double Z
        {
            get
            {
                return Internal.Position.Z;
            }
        }

        /// <summary>
        /// Returns a string representation of this object.
        /// </summary>
        /// <returns>A string representation of this object.</returns>
        public override string ToString()
        {
            return string.Format("DBPoint(Geometry={0})", Geometry);
        }

        /// <summary>
        /// Create a DBPoint by its object
        /// </summary>
        /// <param name="obj">The object</param>
        /// <returns name="DBPoint">The DBPoint</returns>
        /// <search>
        /// deserialize,deserialise
        /// </search>
        public static DBPoint ByObject(Object obj)
        {
            if (obj.InternalDBObject is ADB.DBPoint)
            {
                // Passing false wraps the drawing's existing entity without marking it as owned by
                // Dynamo.
                return new DBPoint(obj.InternalDBObject as ADB.DBPoint, false);
            }
            // An object that is not a point yields null instead of an exception.
            return null;
        }

        #endregion

        #region INTERNAL API

        internal Autodesk.AutoCAD.DatabaseServices.DBPoint Internal
        {
            get { return AcObject as Autodesk.AutoCAD.DatabaseServices.DBPoint; }
        }

        internal DBPoint(Autodesk.AutoCAD.DatabaseServices.DBPoint arc, bool isDynamoOwned)
          : base(arc, isDynamoOwned) { }

        #endregion

        /// <summary>
        /// Create or update a representation of a DBPoint in the document.
        /// </summary>
        public static DBPoint ByGeometry(Autodesk.DesignScript.Geometry.Point point, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")]Block block)
        {
            if (block == null)
            {
                // A null block places the point in model space of the current document, matching
                // the null default argument.
                block = Document.Current.ModelSpace;
            }

            // The first lambda only builds an empty point. The second sets position and layer on
            // every call, whether the point is new or existing.
            return CommonConstruct<DBPoint, Autodesk.AutoCAD.DatabaseServices.DBPoint>(
                layer,
                block,
                (ctx) => new Autodesk.AutoCAD.DatabaseServices.DBPoint(),
                (ctx, p, existing) =>
                {
                    // The layer is ensured in the drawing before the point is assigned to it by
                    // name on the next lines.
                    AutoCADUtility.EnsureLayer(ctx, Autodesk.Consulting.Utilities.GetLayer(layer));

                    p.Position = DynamoToAutoCAD.ToPoint3d(point);
                    p.Layer = layer;

                    return true;
                }
            );
        }
    }
}
