/*
 * Defines a Dynamo node offering four fixed target options, Nearest, Farthest, Flattest and
 * Steepest, mapped to the integers 0 through 3. PopulateItemsCore rebuilds the list and resets the
 * selection to the first entry. BuildOutputAst emits the selected integer as a literal assigned to
 * the output.
 */
using Autodesk.DesignScript.Runtime;
using Newtonsoft.Json;
using System.Collections.Generic;
using Dynamo.Graph.Nodes;
using Autodesk.AutoCAD.DynamoNodes;
using CoreNodeModels;
using Autodesk.AutoCAD.DynamoApp.Services;
using ProtoCore.AST.AssociativeAST;
using Dynamo.Utilities;

namespace Autodesk.Civil3D.DynamoNodes
{
    [NodeName("Target Options")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.SubassemblyTargetInfo")]
    [NodeDescription("Selects a target option")]
    [OutPortNames("Option")]
    [OutPortTypes("int")]
    [OutPortDescriptions("Target Option")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class TargetOptionsDropDown : AcDropDownBase
    {
        const string outputName = "Option";

        /// <summary>
        /// Node that presents a list of target options and outputs the selected one 
        /// </summary>
        public TargetOptionsDropDown() : base(outputName)
        {

        }

        /// <summary>
        /// Newtonsoft uses this constructor on load, reusing the ports stored in the saved graph.
        /// </summary>
        [JsonConstructor]
        public TargetOptionsDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        /// <summary>
        /// Sets the options list
        /// </summary>
        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            Items.Clear();
            var items = new List<DynamoDropDownItem>();

            // These integers are what the output port emits, and this list is not sorted, so
            // display order matches value order.
            items.Add(new DynamoDropDownItem("Nearest", 0));

            items.Add(new DynamoDropDownItem("Farthest", 1));

            items.Add(new DynamoDropDownItem("Flattest", 2));

            items.Add(new DynamoDropDownItem("Steepest", 3));

            if (items.Count > 0)
            {
                //we have the list, now we just put it into a dropdown with names and values
                Items.AddRange(items);
                
            }
            // Every repopulation resets the choice to Nearest, which also gives BuildOutputAst an
            // in-range index.
            SelectedIndex = 0;

            return SelectionState.Done;
        }
        
        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // Items is indexed directly, so this relies on SelectedIndex pointing at an existing
            // entry; the stored value is unboxed to int, so Steepest yields 3.
            var intNode = AstFactory.BuildIntNode((int)Items[SelectedIndex].Item);

            var bin = AstFactory.BuildAssignment(
                GetAstIdentifierForOutputIndex(0),
                intNode);

            return new List<AssociativeNode> { bin };
        }
    }
}
