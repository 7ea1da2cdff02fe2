/*
 * Defines a Dynamo drop-down node that lists seven cell border choices and outputs the selected
 * one as a string on output port 0. PopulateItemsCore fills Items and sets the default index,
 * which BuildOutputAst later reads.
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
    [NodeName("Cell Borders")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.Table")]
    [NodeDescription("Returns a cell border")]
    [OutPortNames("Cell Border")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Cell Border")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class CellBorderDropDown : AcDropDownBase
    {
        /// <summary>
        /// The output name given to the base is Border, which differs from the node's display name,
        /// Cell Borders.
        /// </summary>
        private const string outputName = "Border";

        public CellBorderDropDown() : base(outputName) { }

        [JsonConstructor]
        public CellBorderDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            Items.Clear();

            // The display names and emitted values are identical here, so the output string is
            // exactly the visible text.
            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("All", "All"),
                new DynamoDropDownItem("Horizontal", "Horizontal"),
                new DynamoDropDownItem("Vertical", "Vertical"),
                new DynamoDropDownItem("Top", "Top"),
                new DynamoDropDownItem("Bottom", "Bottom"),
                new DynamoDropDownItem("Left", "Left"),
                new DynamoDropDownItem("Right", "Right"),
            };
            Items.AddRange(items);
            // Defaults to All, the first entry, on every population.
            SelectedIndex = 0;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // The cast to string holds because every item value above is a string.
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }
}
