/*
 * Implements a two-entry Dynamo dropdown node for choosing an In or Out transition region type and
 * emitting it as a string. PopulateItemsCore resets Items and selects the first entry.
 * BuildOutputAst turns the selected entry's value into an assignment to output port 0, logging
 * instead of throwing on failure.
 */
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Consulting;
using Autodesk.DesignScript.Runtime;
using CoreNodeModels;
using Dynamo.Graph.Nodes;
using Dynamo.Utilities;
using Newtonsoft.Json;
using ProtoCore.AST.AssociativeAST;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil3D.DynamoNodes
{
    [NodeName("Alignment Transition Region Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.AlignmentExtensions")]
    [NodeDescription("Selects an Alignment Transition Region Type")]
    [OutPortNames(outputName)]
    [OutPortTypes("string")]
    [OutPortDescriptions("Transition Region Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class AlignmentTransitionRegionTypesDropDown : AcDropDownBase
    {
        private const string outputName = "TransitionRegionType";

        /// <summary>
        /// Instantiate the transition region type dropdown node.
        /// </summary>
        public AlignmentTransitionRegionTypesDropDown() : base(outputName) { }

        /// <summary>
        /// Instantiate the transition region type dropdown node from a .dyn/.dyf file.
        /// </summary>
        [JsonConstructor]
        public AlignmentTransitionRegionTypesDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts) { }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Emptying Items first keeps repeated population calls from stacking copies of both
            // entries.
            this.Items.Clear();
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("In", "In"),
                new DynamoDropDownItem("Out", "Out")
            };
            Items.AddRange(items);
            // "In" sorts before "Out", so sorting leaves the order unchanged and index 0 is "In".
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();
            // This is always "In" after repopulation, whichever entry was selected before.
            SelectedIndex = 0;
            return SelectionState.Restore;
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode returnNode = AstFactory.BuildNullNode();
            // With a negative index no assignment is built and only the error is logged.
            if (SelectedIndex >= 0)
            {
                // For the default selection this builds the string node "In".
                AssociativeNode rhs = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
                try
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), rhs);
                }
                catch (System.Exception ex)
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), AstFactory.BuildNullNode());
                    Log.Instance.Exception(ex);
                }
            }
            else
            {
                Log.Instance.Error("Selected Index is not valid");
            }
            // The list holds either an assignment to output 0 or, when the index was negative, the
            // plain null node.
            return new List<AssociativeNode>() { returnNode };
        }
    }
}
