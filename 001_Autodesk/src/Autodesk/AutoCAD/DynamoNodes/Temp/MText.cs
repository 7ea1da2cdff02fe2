/*
 * Wraps an AutoCAD multiline text entity as a Dynamo node object. ByObject re-wraps an existing
 * object as not Dynamo-owned, or returns null when its database object is not multiline text. The
 * two builders fall back to the current document's model space when no block is given. Each then
 * passes CommonConstruct a factory for a new entity and a setter that ensures the layer exists,
 * fills in the entity and returns true.
 */
using System;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using DynamoServices;
using acGeom = Autodesk.AutoCAD.Geometry;
using dsGeom = Autodesk.DesignScript.Geometry;

namespace Autodesk.AutoCAD.DynamoNodes.Temp
{
    [RegisterForTrace]
    public class MText : Object
    {
        /// <summary>
        /// Uses an as-cast, so this is null when the base object holds some other entity type.
        /// </summary>
        internal new global::Autodesk.AutoCAD.DatabaseServices.MText Internal => base.AcObject as global::Autodesk.AutoCAD.DatabaseServices.MText;

        internal MText(global::Autodesk.AutoCAD.DatabaseServices.MText mtext, bool isDynamoOwned) : base(mtext, isDynamoOwned) { }

        public static MText ByObject(Object obj)
        {
            if (obj.InternalDBObject is global::Autodesk.AutoCAD.DatabaseServices.MText)
            {
                // False marks the wrapper as not owned by Dynamo, since the entity already
                // existed.
                return new MText(obj.InternalDBObject as global::Autodesk.AutoCAD.DatabaseServices.MText, false);
            }
            return null;
        }
        public static MText ByPointTextRotation(dsGeom.Point location, string text, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("1")] double height, [DefaultArgument("0")] double rotation, [DefaultArgument("null")] Block block)
        {
            if (block == null)
            {
                block = Document.Current.ModelSpace;
            }
            return CommonConstruct<MText, global::Autodesk.AutoCAD.DatabaseServices.MText>(
                  layer,
                  block,
                  ctx => new global::Autodesk.AutoCAD.DatabaseServices.MText(),
                  (ctx, mtext, existing) =>
                  {
                      // Runs before the Layer property is set further down.
                      AutoCADUtility.EnsureLayer(ctx, layer.GetLayer());
                      mtext.TextHeight = height;
                      // The rotation argument goes through Utils.DegToRad before assignment,
                      // whereas ByText copies the DBText rotation unchanged.
                      mtext.Rotation = Utils.DegToRad(rotation);
                      mtext.Location = location.ToPoint3d();
                      mtext.Layer = layer;
                      mtext.Contents = text;
                      return true;
                  }
                  );

        }

        public static MText ByText(Text text, [DefaultArgument("\"0\"")] string layer, [DefaultArgument("null")] Block block)
        {

            if (block == null)
            {
                block = Document.Current.ModelSpace;
            }
            return CommonConstruct<MText, global::Autodesk.AutoCAD.DatabaseServices.MText>(
                  layer,
                  block,
                  ctx => new global::Autodesk.AutoCAD.DatabaseServices.MText(),
                  (ctx, mtext, existing) =>
                  {
                      AutoCADUtility.EnsureLayer(ctx, layer.GetLayer());
                      // The input must wrap a DBText; otherwise t is null and reading Height
                      // throws.
                      var t = text.InternalDBObject as global::Autodesk.AutoCAD.DatabaseServices.DBText;
                      mtext.TextHeight = t.Height;
                      mtext.Rotation = t.Rotation;
                      mtext.Location = t.Position;
                      mtext.Layer = layer;
                      mtext.Contents = t.TextString;
                      return true;
                  }
                  );

        }

        public override string ToString()
        {
            // The format string has no placeholders, so the result is always "MText" and the extra
            // argument is ignored.
            return string.Format("MText", "");
        }
    }
}
