/*
 * Provides a Dynamo dropdown node listing eleven critical station types and outputs the selected
 * type as a string. PopulateItemsCore rebuilds the Items collection and pins SelectedIndex to the
 * first sorted entry. BuildOutputAst then reads that entry's value to build the AST that assigns
 * output port 0. It falls back to a null assignment if building fails, and to an unassigned null
 * node when the index is negative.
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
        /// The name of the output port, as the attributes above declare it.
        /// </summary>
        private const string outputName = "CriticalStationType";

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
            // Removes entries from any earlier call. The collection is rebuilt from scratch every
            // time, and currentSelection is not consulted to keep anything.
            this.Items.Clear();
            // Display name and output value match for every entry, so the emitted string equals
            // the name shown: the critical station types that AddSuperelevationData reads.
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("BeginLevelCrown", "BeginLevelCrown"),
                new DynamoDropDownItem("BeginNormalCrown", "BeginNormalCrown"),
                new DynamoDropDownItem("BeginReverseCurve", "BeginReverseCurve"),
                new DynamoDropDownItem("BeginSuper", "BeginSuper"),
                new DynamoDropDownItem("EndLevelCrown", "EndLevelCrown"),
                new DynamoDropDownItem("EndNormalCrown", "EndNormalCrown"),
                new DynamoDropDownItem("EndReverseCurve", "EndReverseCurve"),
                new DynamoDropDownItem("EndSuper", "EndSuper"),
                new DynamoDropDownItem("FullSuper", "FullSuper"),
                new DynamoDropDownItem("None", "None"),
                new DynamoDropDownItem("NormalCrownFull", "NormalCrownFull")
            };
            Items.AddRange(items);
            // OrderBy sorts by display name. The list is already written in that order ("None"
            // precedes "NormalCrownFull" because 'n' sorts before 'r'), so sorting leaves it
            // unchanged and matters only if entries are added out of order. ToObservableCollection
            // builds a new collection that replaces Items rather than sorting it in place.
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();
            // Selection is always reset to index 0, "BeginLevelCrown", regardless of
            // currentSelection.
            SelectedIndex = 0;
            return SelectionState.Restore;
        }

        /// <summary>
        /// Produces the single AST node that defines output 0 from SelectedIndex and Items, both
        /// set by PopulateItemsCore.
        /// </summary>
        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode returnNode = AstFactory.BuildNullNode();
            if (SelectedIndex >= 0)
            {
                // With the index reset to 0, this yields the string node "BeginLevelCrown".
                AssociativeNode rhs = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
                try
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), rhs);
                }
                catch (System.Exception ex)
                {
                    // Any exception from building the assignment is caught, so the node degrades
                    // to a null output and the error reaches the log.
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), AstFactory.BuildNullNode());
                    Log.Instance.Exception(ex);
                }
            }
            else
            {
                // A negative index skips assignment altogether; the list returned below then
                // carries only the initial null node.
                Log.Instance.Error("Selected Index is not valid");
            }
            return new List<AssociativeNode>() { returnNode };
        }
    }
}
