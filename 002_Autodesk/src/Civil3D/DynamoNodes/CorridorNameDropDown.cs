/*
 * Defines a Dynamo selection node that lists the corridors of the active Civil 3D drawing and
 * outputs the one the user picks. PopulateItemsCore walks the document's CorridorCollection, reads
 * each corridor and stores its name with its handle string in Items, sorted by name.
 * BuildOutputAst emits a call to SelectionByQuery.GetObjectByObjectHandle with the selected handle
 * string, assigned to the single output. The corridor is therefore resolved from its handle each
 * time the graph runs.
 */
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Consulting;
using CoreNodeModels;
using Dynamo.Graph.Nodes;
using Dynamo.Utilities;
using Newtonsoft.Json;
using ProtoCore.AST.AssociativeAST;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil3D.DynamoNodes
{
    [NodeName("Corridors")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.Selection")]
    [NodeDescription("Selects a Corridor in the document")]
    [OutPortNames("Corridor")]
    [OutPortTypes("Autodesk.Civil.DynamoNodes.Corridor")]
    [OutPortDescriptions("Corridor")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class CorridorNameDropDown : AcDropDownBase
    {
        const string outputName = "Corridor";

        /// <summary>
        /// Node that presents a list of Corridor names and outputs the selected one 
        /// </summary>
        public CorridorNameDropDown() : base(outputName)
        {
        }

        /// <summary>
        /// Used by Newtonsoft when a saved graph is loaded, reusing the ports stored in the file.
        /// </summary>
        [JsonConstructor]
        public CorridorNameDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts) : base(outputName, inPorts, outPorts)
        {
        }

        /// <summary>
        /// Collects all corridors in the drawing and populates Items
        /// </summary>
        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Items is emptied before every rebuild so the list mirrors the drawing as it is now.
            Items.Clear();
            List<DynamoDropDownItem> dict = new List<DynamoDropDownItem>();

            using (var docContext = new DocumentContext(Document.Current.AcDocument))
            {
                var civDoc = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument;
                // Unlike the other selection nodes, this one enumerates the CorridorCollection
                // directly rather than calling an id-list method.
                foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId id in civDoc.CorridorCollection)
                {
                    {
                        var entity = (Autodesk.Civil.DatabaseServices.Corridor)docContext.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead);

                        // The name is shown to the user, and the handle string is the value the
                        // output expression carries.
                        dict.Add(new DynamoDropDownItem(entity.Name, id.Handle.ToString()));
                    }
                }
            }

            if (dict.Count > 0)
            {
                //we have the dict, now we just put it into a dropdown with names and values
                Items.AddRange(dict);
            }
            else
            {
                // The error is logged and a single empty entry stands in for the list, so the
                // dropdown is never left with zero items.
                Log.Instance.Error("No Corridors");

                //to support deserialization
                Items.Add(new DynamoDropDownItem("", ""));
            }

            // For example, corridors enumerated as C, A, B are listed as A, B, C; equal names stay
            // in their original order.
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();

            return SelectionState.Done;
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode assocNode = AstFactory.BuildNullNode();

            // A negative index means no selection, and the result is then an unassigned null node.
            if (SelectedIndex >= 0)
            {
                var func = AstFactory.BuildFunctionCall<string, Autodesk.AutoCAD.DynamoNodes.Object>(
                    SelectionByQuery.GetObjectByObjectHandle,
                    new List<AssociativeNode>()
                    {
                        AstFactory.BuildStringNode((string) Items[SelectedIndex].Item),
                    });

                // If building the assignment throws, the output is bound to null instead and the
                // exception goes to the log.
                try
                {
                    assocNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), func);
                }
                catch (Exception e)
                {
                    assocNode =
                        AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), AstFactory.BuildNullNode());
                    Log.Instance.Exception(e, null);
                }
            }
            else{
                Log.Instance.Error("Selected Index is not valid");
            }

            return new List<AssociativeNode> { assocNode };
        }
    }
}
