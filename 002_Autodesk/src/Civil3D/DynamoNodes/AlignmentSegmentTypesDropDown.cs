/*
 * Supplies a Dynamo dropdown node for the eight lane and shoulder cross slope segments, where each
 * entry shows a short name but outputs a longer value. PopulateItemsCore fills and sorts Items and
 * selects the first entry. BuildOutputAst emits the selected entry's value, not its displayed
 * name, as the string assigned to output port 0.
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
    [NodeName("Alignment Cross Segment Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.AlignmentExtensions")]
    [NodeDescription("Selects an Alignment Cross Segment Type")]
    [OutPortNames(outputName)]
    [OutPortTypes("string")]
    [OutPortDescriptions("Cross Segment Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class AlignmentSegmentTypesDropDown : AcDropDownBase
    {
        private const string outputName = "CrossSegmentType";

        /// <summary>
        /// Instantiate the cross segment type dropdown node.
        /// </summary>
        public AlignmentSegmentTypesDropDown() : base(outputName) { }

        /// <summary>
        /// Instantiate the cross segment type dropdown node from a .dyn/.dyf file.
        /// </summary>
        [JsonConstructor]
        public AlignmentSegmentTypesDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts) { }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            this.Items.Clear();
            // Each entry's first argument is the name shown in the list and the second is the
            // value emitted. The value is the name with "CrossSlope" appended, so "LeftInLane"
            // outputs "LeftInLaneCrossSlope".
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("LeftInLane", "LeftInLaneCrossSlope"),
                new DynamoDropDownItem("LeftInShoulder", "LeftInShoulderCrossSlope"),
                new DynamoDropDownItem("LeftOutLane", "LeftOutLaneCrossSlope"),
                new DynamoDropDownItem("LeftOutShoulder", "LeftOutShoulderCrossSlope"),
                new DynamoDropDownItem("RightInLane", "RightInLaneCrossSlope"),
                new DynamoDropDownItem("RightInShoulder", "RightInShoulderCrossSlope"),
                new DynamoDropDownItem("RightOutLane", "RightOutLaneCrossSlope"),
                new DynamoDropDownItem("RightOutShoulder", "RightOutShoulderCrossSlope")
            };
            Items.AddRange(items);
            // Names are already alphabetical (Left before Right, In before Out, Lane before
            // Shoulder), so the sort keeps this order and index 0 is "LeftInLane".
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();
            // The previous selection passed in as currentSelection is ignored; every repopulation
            // starts from the first entry.
            SelectedIndex = 0;
            return SelectionState.Restore;
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode returnNode = AstFactory.BuildNullNode();
            if (SelectedIndex >= 0)
            {
                // Reads Item, not Name, so the string built here carries the "CrossSlope" suffix;
                // reading Name instead would drop it.
                AssociativeNode rhs = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
                try
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), rhs);
                }
                catch (System.Exception ex)
                {
                    // Falls back to assigning null, so output 0 still has a definition when the
                    // assignment cannot be built.
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), AstFactory.BuildNullNode());
                    Log.Instance.Exception(ex);
                }
            }
            else
            {
                Log.Instance.Error("Selected Index is not valid");
            }
            return new List<AssociativeNode>() { returnNode };
        }
    }
}
