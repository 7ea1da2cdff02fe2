/*
 * Wraps a Civil 3D offset assembly for Dynamo, exposing its name, its offset as a Dynamo vector,
 * its parent Assembly and its groups. The parent is found by scanning all assemblies for a
 * matching object id, and each group is wrapped together with that parent. GetGroupByName matches
 * names exactly, logs exceptions raised while scanning and returns null when nothing is found.
 */
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using AutoCAD = Autodesk.AutoCAD;
using Civil = Autodesk.Civil;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [DynamoServices.RegisterForTrace]
    public class OffsetAssembly
    {
        internal Autodesk.Civil.DatabaseServices.OffsetAssembly AcOffsetAssembly { get; private set; }
        /// <summary>
        /// Set once by the constructor; the shown code does not read it.
        /// </summary>
        internal bool IsDynamoOwned { get; private set; }

        public string Name
        {
            get { return AcOffsetAssembly.Name; }
        }

        public Vector Offset
        {
            get { return AutoCAD.DynamoNodes.GeometryConversion.AutoCADToDynamo.ToVector(AcOffsetAssembly.Offset); }
        }

        private string Type
        {
            get { return AcOffsetAssembly.GetType().ToString(); }
        }

        public Assembly Assembly{
            get {
                // The scan runs on every access, and First throws InvalidOperationException when
                // no assembly has a matching id.
                return Assembly.GetAssemblies().First(x => x.InternalObjectId.Equals(AcOffsetAssembly.AssemblyId));
            }
        }

        internal OffsetAssembly(Autodesk.Civil.DatabaseServices.OffsetAssembly assembly, bool isDynamoOwned)
        {
            AcOffsetAssembly = assembly;
            IsDynamoOwned = isDynamoOwned;
        }

        public List<AssemblyGroup> GetGroups()
        {
            // this.Assembly sits inside the lambda, so the assembly scan is repeated for each
            // group.
            return AcOffsetAssembly.Groups.Cast<Autodesk.Civil.DatabaseServices.AssemblyGroup>().Select(x=> new AssemblyGroup(x, this.Assembly)).ToList();
        }

        public AssemblyGroup GetGroupByName(string name)
        {
            AssemblyGroup group = null;

            if (GetGroups().Count == 0) return group;
            // Unlike AssemblyGroup.GetSubassemblyByName, a blank name here returns null, not the
            // first item.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name)) return group;

            // Only the loop is guarded; an exception from the GetGroups call above propagates,
            // while one in the loop is logged and a null result returned.
            try
            {
                
                foreach(AssemblyGroup item in GetGroups())
                {
                    // Exact, case-sensitive comparison; the first group with that name is
                    // returned.
                    if (item.Name == name)
                    {
                        group = item;
                        break;
                    }
                }
            }catch (Exception ex)
            {
                Consulting.Log.Instance.Exception(ex, null);
            }

            return group;
        }


        public override string ToString()
        {
            return $"OffsetAssembly(Name={Name})";
        }

    }
}
