/*
 * Wraps a corridor subassembly shape for Dynamo, exposing its codes, index and links, each read
 * through from the wrapped shape.
 */
using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [RegisterForTrace]
    public class SubassemblyShape
    {
        internal Shape AcShape;

        public List<string> Codes => AcShape.Codes.ToList();

        public int Index => AcShape.Index;

        /// <summary>
        /// Each read makes fresh link wrappers over the shape's current links.
        /// </summary>
        public List<SubassemblyLink> Links =>
                AcShape.Links.Select(x => new SubassemblyLink(x)).ToList();

        internal SubassemblyShape(Shape shape)
        {
            this.AcShape = shape;
        }

        public override string ToString()
        {
            return string.Format("SubassemblyShape(Codes={0})", string.Join(", ", Codes));
        }
    }
}
