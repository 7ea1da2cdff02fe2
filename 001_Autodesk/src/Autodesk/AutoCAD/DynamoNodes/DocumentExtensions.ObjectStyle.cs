/*
 * Sets and reads the style of a drawing object passed in from Dynamo. SetStyle sends tables to
 * their own SetStyle; for any other object it opens the entity for write inside a DocumentContext
 * and hands it to EntitySetStyle. GetStyle reads the name from a Civil entity directly, or from a
 * COGO point through its PointStyle, and logs exceptions instead of throwing them.
 */
#region Using Statements
using System;

using Autodesk.Civil.ApplicationServices;

using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DatabaseServices;

using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
#endregion


namespace Autodesk.AutoCAD.DynamoNodes
{
    public partial class DocumentExtensions
    {
        [IsVisibleInDynamoLibrary(true)]
        public static Object SetStyle(Object obj, string styleName = "")
        {
            CivilDocument dwg = CivilDocument.GetCivilDocument(Document.Current.AcDocument.Database);
            // Tables are styled before any DocumentContext is opened.
            if (obj is Table)
            {
                ((Table)obj).SetStyle(styleName);
                return obj;
            }
            using (DocumentContext ds = new DocumentContext(Document.Current.AcDocument))
            {
                // obj must derive from ObjectBase; any other type fails this cast with
                // InvalidCastException.
                ObjectId objId = ((ObjectBase)obj).InternalObjectId;

                // The as cast gives null when the id refers to a non-entity object, and that case
                // is logged rather than thrown.
                Entity ent = ds.Transaction.GetObject(objId, OpenMode.ForWrite) as Entity;
                if (ent != null)
                {
                    EntitySetStyle(ent, styleName);

                }
                else
                {
                    Log.Instance.Error("The Object is null");
                }
            }
            // The input wrapper itself is returned, not a new object.
            return obj;
        }

        [IsVisibleInDynamoLibrary(true)]
        public static String GetStyle(Object obj)
        {
            String styleName = "";
            try
            {
                using (DocumentContext ds = new DocumentContext(Document.Current.AcDocument))
                {
                    DBObject dbObject = ((ObjectBase)obj).InternalDBObject;
                    dbObject.UpgradeOpen();
                    if (dbObject is Autodesk.Civil.DatabaseServices.Entity)
                    {
                        styleName = ((Autodesk.Civil.DatabaseServices.Entity)dbObject).StyleName;
                    }
                    else if (dbObject is Autodesk.AutoCAD.DatabaseServices.Entity)
                    {
                        if (dbObject is Autodesk.Civil.DatabaseServices.CogoPoint)
                        {
                            ObjectId styleId = ((Autodesk.Civil.DatabaseServices.CogoPoint)dbObject).StyleId;
                            // If the id does not resolve to a PointStyle, pointStyle is null, so
                            // reading Name throws and the catch below logs it.
                            Autodesk.Civil.DatabaseServices.Styles.PointStyle pointStyle = ds.Transaction.GetObject(styleId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PointStyle;
                            styleName = pointStyle.Name;
                        }

                    }
                    // This returns the object to read mode after the UpgradeOpen above.
                    dbObject.DowngradeOpen();
                }
            }
            catch (Exception ex)
            {
                // Callers then get whatever name was read before the failure, which is empty
                // unless the error came after the assignment.
                Log.Instance.Exception(ex);
            }
            return styleName;
        }
    }
}
