/*
 * Defines a Dynamo dropdown node that offers four attainment region types and emits the chosen one
 * as a string. PopulateItemsCore fills and sorts the Items collection and resets SelectedIndex.
 * BuildOutputAst later reads Items at SelectedIndex, so it depends on population having run first,
 * and turns that entry's value into an assignment to output port 0.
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
    [NodeName("Alignment Attainment Region Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.Civil3D.AlignmentExtensions")]
    [NodeDescription("Selects an Alignment Attainment Region Type")]
    [OutPortNames(outputName)]
    [OutPortTypes("string")]
    [OutPortDescriptions("Attainment Region Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class AlignmentAttainmentRegionTypesDropDown : AcDropDownBase
    {
        /// <summary>
        /// One constant feeds both the OutPortNames attribute and the base constructors, so the
        /// declared port name and the name passed to the base stay identical.
        /// </summary>
        private const string outputName = "AttainmentRegionType";

        /// <summary>
        /// Instantiate the attainment region type dropdown node.
        /// </summary>
        public AlignmentAttainmentRegionTypesDropDown() : base(outputName) { }

        /// <summary>
        /// Instantiate the attainment region type dropdown node from a .dyn/.dyf file.
        /// </summary>
        [JsonConstructor]
        public AlignmentAttainmentRegionTypesDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts) { }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Clearing first matters because AddRange appends; without it each repopulation would
            // add the four entries again as duplicates.
            this.Items.Clear();
            // The names are the attainment region types that AddSuperelevationData reads.
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("None", "None"),
                new DynamoDropDownItem("InAlignment", "InAlignment"),
                new DynamoDropDownItem("OutOfAlignment", "OutOfAlignment"),
                new DynamoDropDownItem("Shared", "Shared")
            };
            Items.AddRange(items);
            // Sorting by display name places "InAlignment" first, then "None", "OutOfAlignment"
            // and "Shared".
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();
            // Selection always returns to index 0, "InAlignment", after repopulating.
            SelectedIndex = 0;
            return SelectionState.Restore;
        }

        /// <summary>
        /// Every path returns a one-element list. If SelectedIndex is negative, that element is the
        /// bare null node built first rather than an assignment, so output 0 gets no statement
        /// here.
        /// </summary>
        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            AssociativeNode returnNode = AstFactory.BuildNullNode();
            if (SelectedIndex >= 0)
            {
                // Item is the value passed as each entry's second argument. Here it matches the
                // display name, so choosing None emits the string "None".
                AssociativeNode rhs = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
                try
                {
                    returnNode = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), rhs);
                }
                catch (System.Exception ex)
                {
                    // On failure output 0 still gets an assignment, to null, and the exception is
                    // logged instead of thrown.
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
