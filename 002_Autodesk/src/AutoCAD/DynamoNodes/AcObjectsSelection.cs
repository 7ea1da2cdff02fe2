using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using CoreNodeModels;
using Dynamo.Engine;
using Dynamo.Graph.Nodes;
using Dynamo.Logging;
using Dynamo.Utilities;
using Newtonsoft.Json;
using ProtoCore.AST.AssociativeAST;
using ProtoCore.DSASM;
using System.Linq;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;

#if ADT

namespace Autodesk.AutoCAD.DynamoNodes
{
    internal class AcObjectsSelectionHelper<T> : LogSourceBase, IModelSelectionHelper<T>
            where T : Entity
    {
        public static AcObjectsSelectionHelper<T> Instance { get; } =
            new AcObjectsSelectionHelper<T>();

        /// <summary>
        /// Asks at the editor's prompt for entities of type T, one a prompt, until the prompt is
        /// answered with nothing (after the first for SelectionType.One).
        /// </summary>
        IEnumerable<T> IModelSelectionHelper<T>.RequestSelectionOfType(string selectionMessage,
            SelectionType selectionType, SelectionObjectType objectType)
        {
            var list = new List<T>();
            var o = DocumentContext.StartupDocument;
            if (o == null)
                return list;
            using (var context = new DocumentContext(o))
            {
                Application.MainWindow?.Focus();
                PromptEntityResult item;
                while ((item = o.Editor.GetEntity(new PromptEntityOptions("\r\n" + selectionMessage))).Status == PromptStatus.OK)
                {
                    if (context.Transaction.GetObject(item.ObjectId, OpenMode.ForRead) is T entity)
                        list.Add(entity);
                    if (selectionType == SelectionType.One)
                        break;
                }
            }
            return list;
        }
    }

    [NodeName("Select Objects")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.Selection")]
    [NodeDescription("Returns a selection of objects")]
    [OutPortNames("Objects")]
    [OutPortTypes("Object[]")]
    [OutPortDescriptions("Objects")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]

    public class ObjectsSelection : AcObjectSelectionBase<Entity, Object>
    {
        private const string message = "Select objects";
        private const string prefix = "Objects";
        
        [JsonConstructor]
        public ObjectsSelection(IEnumerable<string> selectionIdentifier, IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
                : base(SelectionType.Many, SelectionObjectType.Entire, message, prefix, selectionIdentifier, inPorts, outPorts)
        {
            this.ByObjectHandleFunc = new Func<string, Object>(SelectionByQuery.GetObjectByObjectHandle);
        }

        public ObjectsSelection() : base(SelectionType.Many, SelectionObjectType.Entire, message, prefix)
        {
            this.ByObjectHandleFunc = new Func<string, Object>(SelectionByQuery.GetObjectByObjectHandle);
            this.InPorts.Clear();
            this.OutPorts.Clear();
            this.RegisterAllPorts();
        }

        public override IModelSelectionHelper<Entity> SelectionHelper
        {
            get
            {
                return AcObjectsSelectionHelper<Entity>.Instance;
            }
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode functionCallFromSelectionIdentifiers;
            var source = (from x in SelectionResults where x != null && x.ObjectId.IsValid select x).ToList();
            if (SelectionResults != null && source.Any<Entity>())
            {
                List<AssociativeNode> list2 = (from el in source
                                               select AstFactory.BuildFunctionCall<string, Object>(ByObjectHandleFunc, new List<AssociativeNode> { AstFactory.BuildStringNode(el.Handle.ToString()) })).ToList<AssociativeNode>();
                functionCallFromSelectionIdentifiers = AstFactory.BuildExprList(list2);
            }
            else
            {
                functionCallFromSelectionIdentifiers = AstFactory.BuildNullNode();
            }
            return new[] { AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), functionCallFromSelectionIdentifiers) };
        }
    }

    public class ObjectsSelectionNodeViewCustomization : AcObjectSelectionNodeViewCustomization<Entity, Object[]> { }
}
#endif
