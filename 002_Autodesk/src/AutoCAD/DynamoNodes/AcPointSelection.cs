/*
 * Provides a Dynamo node that lets the user pick one point in AutoCAD and outputs it as a Dynamo
 * Point. It also provides the view customization that links the node to the host model. The
 * selection base collects Point3d results through the shared AcPointSelectionHelper, and
 * BuildOutputAst turns the first result into a Point.ByCoordinates call. The view customization
 * assigns the model its AcDynamoModel when the node's view is built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DynamoApp;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using Dynamo.Controls;
using Dynamo.Graph.Nodes;
using Dynamo.Wpf;
using ProtoCore.AST.AssociativeAST;
using CoreNodeModels;
using CoreNodeModelsWpf.Nodes;
using Newtonsoft.Json;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [NodeName("Pick Point")]
    [NodeCategory("Autodesk.Civil3DToolkit.AutoCAD.Selection")]
    [NodeDescription("Returns a point")]
    [OutPortNames("Point")]
    [OutPortTypes("Point")]
    [OutPortDescriptions("Point")]
    [IsDesignScriptCompatible]
    [IsVisibleInDynamoLibrary(true)]
    public class PickPoint : AcPointSelectionBase<Point3d, Point>
    {
        private const string message = "Pick Point";
        private const string prefix = "Point";

        /// <summary>
        /// Passes the stored selection identifiers and ports to the base, along with the same
        /// single-element selection settings as the parameterless constructor.
        /// </summary>
        [JsonConstructor]
        public PickPoint(IEnumerable<string> selectionIdentifier, IEnumerable<PortModel> inPorts,
            IEnumerable<PortModel> outPorts)
            : base(SelectionType.One, SelectionObjectType.Element, message, prefix, selectionIdentifier, inPorts,
                outPorts)
        {

        }

        public PickPoint()
            : base(SelectionType.One, SelectionObjectType.Element, message, prefix)
        {
        }

        public override IModelSelectionHelper<Point3d> SelectionHelper => AcPointSelectionHelper<Point3d>.Instance;

        public override IEnumerable<AssociativeNode> BuildOutputAst(List<AssociativeNode> inputAstNodes)
        {
            var points = SelectionResults.Where(x => true);

            if (points != null && points.Count() > 0)
            {
                // Only the first result is used, matching the node's SelectionType.One setting.
                var point = points.First();

                Log.Instance.Info($"Point picked: {point}");
                AssociativeNode result = null;

                // The coordinates are baked into the graph as double literals, so the output is a
                // new Point built from the picked X, Y and Z values.
                result = AstFactory.BuildFunctionCall<double, double, double, Point>(Point.ByCoordinates
                    , new List<AssociativeNode>
                    {
                    AstFactory.BuildDoubleNode(point.X),
                    AstFactory.BuildDoubleNode(point.Y),
                    AstFactory.BuildDoubleNode(point.Z)
                    });

                return new[] { AstFactory.BuildAssignment(GetAstIdentifierForOutputIndex(0), result) };
            }

            // With nothing picked, a lone null node is returned in place of an assignment to the
            // output.
            return new[] { AstFactory.BuildNullNode() };
        }
    }

    [IsVisibleInDynamoLibrary(false)]
    public class AcPointSelectionNodeViewCustomization<T, TNodeType> : SelectionBaseNodeViewCustomization<T, T>,
        INodeViewCustomization<AcPointSelectionBase<T, TNodeType>>
    {
        public void CustomizeView(AcPointSelectionBase<T, TNodeType> model, NodeView nodeView)
        {
            base.CustomizeView(model, nodeView);
            // The as cast leaves DynamoModel null when the running model is not an AcDynamoModel.
            model.DynamoModel = nodeView.ViewModel.DynamoViewModel.Model as AcDynamoModel;
        }
    }

    /// <summary>
    /// Closes the generic customization over Point3d and Point so that it matches PickPoint's base
    /// type.
    /// </summary>
    public class PickPointNodeViewCustomization : AcPointSelectionNodeViewCustomization<Point3d, Point>
    {

    }
}
