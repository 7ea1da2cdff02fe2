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
    /// <summary>
    /// Dropdown node that outputs the chosen critical station type as a string; the output port is
    /// declared with its name written out directly.
    /// </summary>
    [NodeName("Alignment Critical Station Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.AlignmentExtensions")]
    [NodeDescription("Selects an Alignment Critical Station Type")]
    [OutPortNames("CriticalStationType")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Critical Station Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class AlignmentCriticalStationTypesDropDown : AcDropDownBase
    {
        /// <summary>
        /// This value is what the constructors pass to the base class, and it differs from the port
        /// name declared in the attributes above.
        /// </summary>
        private const string outputName = "AttainmentRegionType";

        /// <summary>
        /// Instantiate the critical station type dropdown node.
        /// </summary>
        public AlignmentCriticalStationTypesDropDown() : base(outputName) { }

        /// <summary>
        /// Instantiate the critical station type dropdown node from a .dyn/.dyf file.
        /// </summary>
        [JsonConstructor]
        public AlignmentCriticalStationTypesDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts) { }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            this.Items.Clear();
            // Display name and output value match for every entry, so the emitted string equals
            // the name shown.
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("BeginAlignment", "BeginAlignment"),
                new DynamoDropDownItem("BeginFullCant", "BeginFullCant"),
                new DynamoDropDownItem("BeginFullSuper", "BeginFullSuper"),
                new DynamoDropDownItem("BeginLevelRail", "BeginLevelRail"),
                new DynamoDropDownItem("BeginNormalCrown", "BeginNormalCrown"),
                new DynamoDropDownItem("BeginNormalShoulder", "BeginNormalShoulder"),
                new DynamoDropDownItem("BeginShoulderRollover", "BeginShoulderRollover"),
                new DynamoDropDownItem("EndAlignment", "EndAlignment"),
                new DynamoDropDownItem("EndFullCant", "EndFullCant"),
                new DynamoDropDownItem("EndFullSuper", "EndFullSuper"),
                new DynamoDropDownItem("EndLevelRail", "EndLevelRail"),
                new DynamoDropDownItem("EndNormalCrown", "EndNormalCrown"),
                new DynamoDropDownItem("EndShoulderRollover", "EndShoulderRollover"),
                new DynamoDropDownItem("LevelCrown", "LevelCrown"),
                new DynamoDropDownItem("LowShoulderMatch", "LowShoulderMatch"),
                new DynamoDropDownItem("Manual", "Manual"),
                new DynamoDropDownItem("ReverseCrown", "ReverseCrown"),
                new DynamoDropDownItem("ShoulderBreakOver", "ShoulderBreakOver")
            };
            Items.AddRange(items);
            // Ordinal-free LINQ ordering by name uses the current culture's comparison; the
            // entries above are already in that order, so sorting leaves them unchanged.
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();
            // Selection is always reset to index 0, "BeginAlignment", regardless of
            // currentSelection.
            SelectedIndex = 0;
            return SelectionState.Restore;
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode returnNode = AstFactory.BuildNullNode();
            // Only a non-negative index produces an output assignment; otherwise the result is a
            // bare null node with a logged error.
            if (SelectedIndex >= 0)
            {
                // The item value is cast to string and embedded as a string literal in the
                // generated code.
                AssociativeNode rhs = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
                try
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), rhs);
                }
                catch (System.Exception ex)
                {
                    // A failed assignment build still assigns null to the output so downstream
                    // nodes evaluate with null.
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
