using System.Collections.Generic;
using Autodesk.DesignScript.Runtime;
using CoreNodeModels;
using Dynamo.Graph.Nodes;
using Newtonsoft.Json;

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// The base of the toolkit's drop-down nodes: Dynamo's drop-down, whose single output port is
    /// named by the node.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public abstract class AcDropDownBase : DSDropDownBase
    {
        protected AcDropDownBase(string outputName) : base(outputName) { }

        [JsonConstructor]
        protected AcDropDownBase(string outputName, IEnumerable<PortModel> inPorts, IEnumerable<PortModel> outPorts)
            : base(outputName, inPorts, outPorts) { }
    }
}
