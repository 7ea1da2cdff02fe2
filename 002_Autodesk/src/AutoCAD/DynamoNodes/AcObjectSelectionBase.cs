using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Runtime;
using CoreNodeModels;
using CoreNodeModelsWpf.Nodes;
using Dynamo.Controls;
using Dynamo.Graph.Nodes;
using Dynamo.Wpf;
using Newtonsoft.Json;

#if ADT

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// Base of the nodes that output the drawing's entities the user selects. A selected entity is
    /// kept by its handle, so a saved graph finds it again in the drawing; the output is made from
    /// each handle by ByObjectHandleFunc.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public class AcObjectSelectionBase<T, TNodeType> : SelectionBase<T, T> where T : Entity
    {
        protected AcObjectSelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix)
            : base(selectionType, selectionObjectType, message, prefix)
        {
        }

        [JsonConstructor]
        public AcObjectSelectionBase(SelectionType selectionType, SelectionObjectType selectionObjectType, string message, string prefix,
            IEnumerable<string> selectionIdentifier, IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(selectionType, selectionObjectType, message, prefix, selectionIdentifier, inPorts, outPorts)
        {
        }

        /// <summary>The node that gives the output object of a handle.</summary>
        [JsonIgnore]
        public Func<string, TNodeType> ByObjectHandleFunc { get; set; }

        public override IModelSelectionHelper<T> SelectionHelper => AcObjectsSelectionHelper<T>.Instance;

        protected override string GetOutputPortName()
        {
            return typeof(TNodeType).Name;
        }

        protected override string FormatSelectionText<TT>(IEnumerable<TT> elements)
        {
            return string.Join(" ", elements.OfType<Entity>().Select(e => e.Handle.ToString()));
        }

        protected override IEnumerable<T> ExtractSelectionResults(T selections)
        {
            yield return selections;
        }

        protected override string GetIdentifierFromModelObject(T modelObject)
        {
            return modelObject?.Handle.ToString();
        }

        /// <summary>The entity of the startup drawing with that hex handle; null when it is no T.</summary>
        protected override T GetModelObjectFromIdentifer(string id)
        {
            Database db = DocumentContext.StartupDocument.Database;
            ObjectId objectId = db.GetObjectId(false, new Handle(Convert.ToInt64(id, 16)), 0);
            using (var tr = db.TransactionManager.StartTransaction())
                return tr.GetObject(objectId, OpenMode.ForRead) as T;
        }
    }

    [IsVisibleInDynamoLibrary(false)]
    public class AcObjectSelectionNodeViewCustomization<T, TNodeType> : SelectionBaseNodeViewCustomization<T, T>,
        INodeViewCustomization<AcObjectSelectionBase<T, TNodeType>> where T : Entity
    {
        public void CustomizeView(AcObjectSelectionBase<T, TNodeType> model, NodeView nodeView)
        {
            base.CustomizeView(model, nodeView);
        }
    }
}
#endif
