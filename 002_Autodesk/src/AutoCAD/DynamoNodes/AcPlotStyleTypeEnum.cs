/*
 * Defines three Dynamo drop-down nodes for plot-style and property-set work, each offering a fixed
 * list of option strings and outputting the chosen one as a string. Each node passes its output
 * name to the shared base. PopulateItemsCore fills Items and sets a default SelectedIndex.
 * BuildOutputAst later reads Items[SelectedIndex] and emits a string literal assigned to output
 * port 0. The two must agree: the index set during population has to fall inside the list that
 * BuildOutputAst reads.
 */
using Autodesk.DesignScript.Runtime;
using Autodesk.AutoCAD.DynamoNodes;
using System.Collections.Generic;
using System.Linq;
using ProtoCore.AST.AssociativeAST;
using Newtonsoft.Json;
using Dynamo.Graph.Nodes;
using CoreNodeModels;
using Dynamo.Utilities;
using System;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [NodeName("Plot Style Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.PlotStyle")]
    [NodeDescription("Returns a plot style type")]
    [OutPortNames("Plot Style Type")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Plot Style Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PlotStyleTypesDropDown : AcDropDownBase
    {
        /// <summary>
        /// Name handed to the base constructor; both constructors pass the same value, so a newly
        /// placed node and one restored from JSON are set up alike.
        /// </summary>
        private const string outputName = "PlotStyleType";

        public PlotStyleTypesDropDown() : base(outputName) { }

        /// <summary>
        /// Used by Newtonsoft.Json when a saved graph is loaded, so the node reuses its stored
        /// ports instead of creating new ones.
        /// </summary>
        [JsonConstructor]
        public PlotStyleTypesDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Clearing first keeps a repeated population from stacking duplicate entries in Items.
            Items.Clear();

            // The first argument is the text shown in the list and the second is the value that
            // BuildOutputAst emits; here they are identical.
            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("ByBlock", "ByBlock"),
                new DynamoDropDownItem("ById", "ById"),
                new DynamoDropDownItem("ByLayer", "ByLayer"),
                new DynamoDropDownItem("ByDefault", "ByDefault"),
            };
            Items.AddRange(items);
            // Every population resets the selection to index 3, ByDefault, which is the last of
            // the four entries.
            SelectedIndex = 3;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // The cast to string holds because every item value here is a string; selecting ById
            // yields the literal "ById".
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }

    [NodeName("Paper Units")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.PlotStyle")]
    [NodeDescription("Returns a paper unit")]
    [OutPortNames("Paper Unit")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Paper Unit")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PaperUnitDropDown : AcDropDownBase
    {
        private const string outputName = "PaperUnit";

        public PaperUnitDropDown() : base(outputName) { }

        [JsonConstructor]
        public PaperUnitDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            Items.Clear();

            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("Millimeters", "Millimeters"),
                new DynamoDropDownItem("Inches", "Inches"),
                new DynamoDropDownItem("Pixels", "Pixels"),
            };
            Items.AddRange(items);
            // Defaults to Millimeters, the first entry.
            SelectedIndex = 0;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }

    [NodeName("Property Data Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.PropertySetsExtensions")]
    [NodeDescription("Returns a data type")]
    [OutPortNames("Data Type")]
    [OutPortTypes("string")]
    [OutPortDescriptions("Data Type")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PropertyDataTypeDropDown : AcDropDownBase
    {
        private const string outputName = "DataType";

        public PropertyDataTypeDropDown() : base(outputName) { }

        [JsonConstructor]
        public PropertyDataTypeDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts)
        {
        }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            Items.Clear();

            var items = new List<DynamoDropDownItem>
            {
                new DynamoDropDownItem("Text", "Text"),
                new DynamoDropDownItem("Integer", "Integer"),
                new DynamoDropDownItem("Real", "Real"),
                new DynamoDropDownItem("TrueFalse", "TrueFalse"),
                new DynamoDropDownItem("List", "List"),
            };
            Items.AddRange(items);
            // Sorting by display name replaces Items with a new collection ordered Integer, List,
            // Real, Text, TrueFalse, so indices refer to this order rather than the order written
            // above.
            Items = Items.OrderBy(x => x.Name).ToObservableCollection();

            // After the sort, index 2 is Real.
            SelectedIndex = 2;
            return SelectionState.Done;
        }


        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            var value = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);
            var result = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), value);

            return new List<AssociativeNode> { result };
        }
    }
}
