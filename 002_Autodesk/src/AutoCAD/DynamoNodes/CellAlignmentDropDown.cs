/*
 * Defines a Dynamo drop-down node that offers the nine table cell alignments and outputs the
 * chosen one as a string. PopulateItemsCore fills Items and sets the default index. BuildOutputAst
 * then emits Items[SelectedIndex].Item as a string literal assigned to output port 0.
 */
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoNodes;
using System.Collections.Generic;
using ProtoCore.AST.AssociativeAST;
using Newtonsoft.Json;
using Dynamo.Graph.Nodes;
using CoreNodeModels;
using Dynamo.Utilities;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [NodeName("Cell Alignments")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.Table")]
    [NodeDescription("Returns a table alignment")]
    [OutPortNames("Cell Alignment")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Cell Alignment")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class CellAlignmentDropDown : AcDropDownBase
    {
        private const string outputName = "CellAlignment";

        public CellAlignmentDropDown() : base(outputName) { }

        [JsonConstructor]
        public CellAlignmentDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Clearing first prevents duplicate entries when the list is populated again.
            Items.Clear();

            // The display names contain spaces while the emitted values do not: choosing "Top
            // Left" outputs "TopLeft".
            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("Bottom Center", "BottomCenter"),
                new DynamoDropDownItem("Bottom Left", "BottomLeft"),
                new DynamoDropDownItem("Bottom Right", "BottomRight"),
                new DynamoDropDownItem("Middle Center", "MiddleCenter"),
                new DynamoDropDownItem("Middle Left", "MiddleLeft"),
                new DynamoDropDownItem("Middle Right", "MiddleRight"),
                new DynamoDropDownItem("Top Center", "TopCenter"),
                new DynamoDropDownItem("Top Left", "TopLeft"),
                new DynamoDropDownItem("Top Right", "TopRight"),
            };
            Items.AddRange(items);
            // Index 3 is Middle Center, which each repopulation restores as the default.
            SelectedIndex = 3;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // Uses the item value rather than the display name, so the output string is the form
            // without spaces.
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }
}
