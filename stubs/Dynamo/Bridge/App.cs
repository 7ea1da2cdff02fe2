// Stand-in for Dynamo for Civil 3D's application (Autodesk.AutoCAD.DynamoApp): its Dynamo model
// with the drawing's document events, the drawing reactor that tells of changed objects, and the
// logic that marks nodes to run again. The host program raises no such events.
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Dynamo.Graph.Nodes;

namespace Autodesk.AutoCAD.DynamoApp
{
    public class AcDynamoModel : Dynamo.Models.DynamoModel
    {
        public enum DocumentEventType { BeginClose, Closed, Activated }
        public event Action<DocumentEventType> DocumentEvent;
        public void RaiseDocumentEvent(DocumentEventType type) => DocumentEvent?.Invoke(type);
    }

    public enum ObjectUpdateType { Added, Modified, Erased }

    public class DrawingReactors
    {
        public static DrawingReactors Instance { get; } = new DrawingReactors();
        public event Action<ObjectUpdateType, DBObject> ObjectUpdated;
        public void RaiseObjectUpdated(ObjectUpdateType type, DBObject obj) => ObjectUpdated?.Invoke(type, obj);
    }

    public class DynamicUpdateLogic
    {
        public static DynamicUpdateLogic Instance { get; } = new DynamicUpdateLogic();
        public bool Available { get; set; }
        public void MarkNodeAsModified(NodeModel node) { }
    }
}
