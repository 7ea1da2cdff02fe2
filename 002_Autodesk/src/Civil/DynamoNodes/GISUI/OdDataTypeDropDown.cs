/*
 * Provides a Dynamo drop-down node listing four data type names for object data fields.
 * PopulateItemsCore fills the item list and picks a default, and BuildOutputAst then turns the
 * chosen item's string into the node's single output.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;

using Newtonsoft.Json;

using ProtoCore.AST.AssociativeAST;
using ProtoCore.DSASM;

using Dynamo.Utilities;
using Dynamo.Graph.Nodes;
using CoreNodeModels;

namespace Autodesk.Civil.DynamoNodes.GISUI
{
    [NodeName("OdField Data Types")]
    [NodeCategory("Autodesk.Civil3DToolkit.GIS.ObjectData")]
    [NodeDescription("Returns a data type for OdFields")]
    [OutPortNames("DataType")]
    [OutPortTypes("string")]
    [OutPortDescriptions("OdField Data Type")]
    [IsDesignScriptCompatible]
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(true)]
    public class OdDataTypeDropDown : AcDropDownBase
    {
        private const string outputName = "DataType";

        public OdDataTypeDropDown() : base(outputName) { }

        [JsonConstructor]
        public OdDataTypeDropDown(IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts) : base(outputName, inPorts, outPorts) { }

        protected override SelectionState PopulateItemsCore(string currentSelection)
        {
            // Clearing first keeps repeated populates from piling up duplicate entries.
            Items.Clear();

            // Each entry uses the same string for its label and its value, so the output equals
            // the text shown.
            var items = new List<DynamoDropDownItem>()
            {
                new DynamoDropDownItem("Integer", "Integer"),
                new DynamoDropDownItem("Real", "Real"),
                new DynamoDropDownItem("Character", "Character"),
                new DynamoDropDownItem("Point", "Point")
            };

            Items.AddRange(items);

            // Index 2 is "Character" (0 Integer, 1 Real, 2 Character, 3 Point), chosen on every
            // populate whatever currentSelection holds.
            SelectedIndex = 2;

            return SelectionState.Done;
        }

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            // SelectedIndex must lie within 0..3 here, or the indexer throws.
            var inputNode = AstFactory.BuildStringNode((string)Items[SelectedIndex].Item);

            var assign = AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), inputNode);

            return new List<AssociativeNode> { assign };
        }
    }
}
