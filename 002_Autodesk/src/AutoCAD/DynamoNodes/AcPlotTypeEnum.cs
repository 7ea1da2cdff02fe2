/*
 * Defines two Dynamo drop-down nodes that offer fixed plot-type and plot-rotation choices, each
 * emitting the selected item's value as a string on output port 0. PopulateItemsCore clears and
 * refills Items and picks a default index. BuildOutputAst then turns Items[SelectedIndex].Item
 * into a string literal assigned to the output.
 */
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoNodes;
using System.Collections.Generic;
using ProtoCore.AST.AssociativeAST;
using Newtonsoft.Json;
using Dynamo.Graph.Nodes;
using CoreNodeModels;
using Dynamo.Utilities;
using System;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [NodeName("Plot Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.PlotStyle")]
    [NodeDescription("Returns a plot type")]
    [OutPortNames("Plot Type")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Plot Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PlotTypeDropDown : AcDropDownBase
    {
        private const string outputName = "PlotType";

        public PlotTypeDropDown() : base(outputName) { }

        /// <summary>
        /// Chosen by Newtonsoft.Json when loading a saved graph, so the serialized ports are
        /// reused.
        /// </summary>
        [JsonConstructor]
        public PlotTypeDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Cleared before refilling so that a second population does not duplicate the six
            // entries.
            Items.Clear();

            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("Display", "Display"),
                new DynamoDropDownItem("Extents", "Extents"),
                new DynamoDropDownItem("Limits", "Limits"),
                new DynamoDropDownItem("View", "View"),
                new DynamoDropDownItem("Window", "Window"),
                new DynamoDropDownItem("Layout", "Layout"),
            };
            Items.AddRange(items);
            // Index 5 is Layout, the last of the six entries, so each repopulation starts on
            // Layout.
            SelectedIndex = 5;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }

    [NodeName("Plot Rotations")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.PlotStyle")]
    [NodeDescription("Returns a plot rotation")]
    [OutPortNames("Plot Rotation")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Plot Rotation")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PlotRotationDropDown : AcDropDownBase
    {
        /// <summary>
        /// Both constructors forward this name to the base; it is the only per-node argument the
        /// base receives.
        /// </summary>
        private const string outputName = "PlotRotation";

        public PlotRotationDropDown() : base(outputName) { }

        [JsonConstructor]
        public PlotRotationDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            Items.Clear();

            // The shown names are plain degrees while the emitted values differ: picking "90"
            // makes the node output "Degrees090".
            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("0", "Degrees000"),
                new DynamoDropDownItem("90", "Degrees090"),
                new DynamoDropDownItem("180", "Degrees180"),
                new DynamoDropDownItem("270", "Degrees270"),
            };
            Items.AddRange(items);
            // Defaults to the 0 entry, whose emitted value is Degrees000.
            SelectedIndex = 0;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // Reads Item rather than Name, which is why this node outputs the Degrees-prefixed
            // strings instead of the numbers shown.
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }
}
