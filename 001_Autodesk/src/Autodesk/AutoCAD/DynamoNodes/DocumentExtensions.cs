using System;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Dy = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo;
using Ac = Autodesk.AutoCAD.DynamoNodes.GeometryConversion.DynamoToAutoCAD;
using AC = Autodesk.AutoCAD.ApplicationServices;


namespace Autodesk.AutoCAD.DynamoNodes
{
    [IsVisibleInDynamoLibrary(false)]
    public partial class DocumentExtensions
    {
        /// <summary>
        /// Regenerates the document.
        /// </summary>
        /// <param name="document"></param>
        /// <returns name="Document">The regenerated document.</returns>
        [IsVisibleInDynamoLibrary(true)]
        public static Document Regen(Document document)
        {
            document.AcDocument.Editor.Regen();
            Consulting.Log.Instance.Info("Document Regenerated");
            return document;
        }

        /// <summary>
        /// Returns a Point from a user mouse pick.
        /// </summary>
        /// <returns name="Point">The selected point.</returns>
        /// <search>Point,Pick</search>
        [IsVisibleInDynamoLibrary(false)]
        public static Autodesk.DesignScript.Geometry.Point GetPoint(Document document)
        {
            // This registers the wrapper types before any descriptor lookup runs.
            AddNewTypes();
            Autodesk.DesignScript.Geometry.Point _point = null;
            var ed = document.AcDocument.Editor;
            var ppo = new Autodesk.AutoCAD.EditorInput.PromptPointOptions("\nPick a Point...");
            ((Autodesk.AutoCAD.EditorInput.PromptCornerOptions)ppo).AllowNone = false;
            // On cancel or any status other than OK, no point is converted and null is returned.
            var ppr = ed.GetPoint(ppo);
            if (ppr.Status != Autodesk.AutoCAD.EditorInput.PromptStatus.OK)
                return _point;
            var cadPoint = ppr.Value;
            _point = Dy.ToPoint(cadPoint);
            return _point;
        }

        /// <summary>
        /// Returns an object based on its handle.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="handle">Hex Value</param>
        /// <returns name="Object">Found Object.</returns>
        /// <search>Handle,Document,Object</search>
        [IsVisibleInDynamoLibrary(true)]
        public static Object ObjectByHandle(Document document, String handle)
        {
            AddNewTypes();
            Object _object = null;
            // The lock is held until the transaction ends, and the transaction is disposed without
            // Commit, so the read-only open leaves the drawing unchanged.
            using (document.AcDocument.LockDocument())
            {
                // The document's own Database is borrowed here and left open for the drawing.
                var dwgDb = document.AcDocument.Database;
                {
                    using (var trans = dwgDb.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            // Convert.ToInt32 parses the hex string into a 32-bit value before
                            // widening to long, so a handle above 7FFFFFFF throws
                            // OverflowException even though Handle holds 64 bits; a "0x" prefix is
                            // accepted, and a null string yields 0.
                            long ln = Convert.ToInt32(handle, 16);
                            DatabaseServices.Handle fromString = new DatabaseServices.Handle(ln);
                            // The flag is false, so erased objects are not returned; an unknown
                            // handle throws here and is logged and rethrown below.
                            ObjectId id = dwgDb.GetObjectId(false, fromString, 0);
                            // The "as Entity" cast gives null for non-entity objects such as table
                            // records, and that null is passed on to the wrappers.
                            Entity entity = trans.GetObject(id, DatabaseServices.OpenMode.ForRead) as Entity;
                            // The generic wrapper stays the result unless the registered
                            // descriptor produces a more specific Dynamo object.
                            _object = Object.InternalMakeObject(entity, false);
                            var descriptor = DynamoApp.Services.ObjectDescriptors.GetDescriptorById(id);
                            var dynamoObject = descriptor.DynamoCreator(entity, false) as Object;
                            if (dynamoObject != null)
                            {
                                _object = dynamoObject;
                            }
                        }
                        catch (Exception exception)
                        {
                            Consulting.Log.Instance.Exception(exception, null);
                            // "throw exception" resets the stack trace to this line; the original
                            // trace survives only in the log entry above.
                            throw exception;
                        }
                    }
                }
            }

            return _object;
        }

        /// <summary>
        /// Returns the handle of the object.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns name="handle">Object Handle.</returns>
        /// <search>Handle,Document,Object</search>
        [IsVisibleInDynamoLibrary(true)]
        public static String ObjectHandle(Object obj)
        {
            return obj.Handle;
        }

        /// <summary>
        /// Returns an object based on its AutoCAD ObjectID.
        /// </summary>
        /// <param name="document"></param>
        /// <param name="objectId">ObjectID</param>
        /// <returns name="Object">Found Object.</returns>
        /// <search>Handle,Document,Object</search>
        [IsVisibleInDynamoLibrary(false)]
        public static Object ObjectByObjectId(Document document, long objectId)
        {
            Object _object = null;
            using (document.AcDocument.LockDocument())
            {
                var dwgDb = document.AcDocument.Database;
                {
                    using (var trans = dwgDb.TransactionManager.StartTransaction())
                    {
                        try
                        {
                            // The long is taken as a raw native pointer, so it is valid only for
                            // an ObjectId from this same session and database.
                            ObjectId id = new ObjectId(new System.IntPtr(objectId));
                            Entity entity = trans.GetObject(id, DatabaseServices.OpenMode.ForRead) as Entity;
                            _object = Object.InternalMakeObject(entity, false);
                        }
                        catch (Exception exception)
                        {
                            Consulting.Log.Instance.Exception(exception, null);
                            throw exception;
                        }
                    }
                }
            }
            return _object;
        }

    }
}
