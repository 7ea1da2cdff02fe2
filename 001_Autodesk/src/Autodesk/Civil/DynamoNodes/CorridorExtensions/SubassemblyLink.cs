/*
 * Wraps a corridor subassembly link so Dynamo graphs can read its codes, index and points, with
 * each property reading through to the wrapped link on every access.
 */
using Autodesk.Civil.DatabaseServices;
using DynamoServices;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [RegisterForTrace]
    public class SubassemblyLink
    {
        internal Link AcLink;

        public List<string> Codes => AcLink.Codes.ToList();

        public int Index => AcLink.Index;

        /// <summary>
        /// Builds new point wrappers on each read, so two reads give separate lists.
        /// </summary>
        public List<SubassemblyPoint> Points =>
                AcLink.Points.Select(x => new SubassemblyPoint(x)).ToList();

        internal SubassemblyLink(Link link)
        {
            this.AcLink = link;
        }

        public override string ToString()
        {
            return string.Format("SubassemblyLink(Codes={0})", string.Join(", ", Codes));
        }
    }
}
