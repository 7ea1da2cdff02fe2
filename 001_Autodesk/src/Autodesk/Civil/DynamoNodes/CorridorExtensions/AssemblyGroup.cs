/*
 * Wraps a Civil 3D assembly group for Dynamo, keeping the native group and the wrapper Assembly
 * passed in when it was built. Subassemblies are read fresh on each call, inside a document
 * context opened on the current document, and each one is wrapped as it is read. Name lookup
 * builds on that listing and calls it again for each check.
 */
using System.Collections.Generic;

using Civil = Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using AutoCAD = Autodesk.AutoCAD;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [DynamoServices.RegisterForTrace]
    public class AssemblyGroup
    {
        /// <summary>
        /// Native group that Name and GetSubassemblies read through; it is set only by the
        /// constructor.
        /// </summary>
        internal Autodesk.Civil.DatabaseServices.AssemblyGroup AcAssemblyGroup;
        internal Assembly _assembly;

        public string Name
        {
            get { return AcAssemblyGroup.Name; }
        }

        public Assembly Assembly
        {
            get
            {
                return _assembly;
            }
        }

        /// <summary>
        /// Internal, so only code in this assembly creates these, such as OffsetAssembly.GetGroups.
        /// </summary>
        internal AssemblyGroup(Autodesk.Civil.DatabaseServices.AssemblyGroup group, Assembly assembly)
        {
            AcAssemblyGroup = group;
            _assembly = assembly;
        }

        public List<Subassembly> GetSubassemblies()
        {
            List<Subassembly> subassemblies = new List<Subassembly>();

            // The DocumentContext supplies the transaction that GetObject uses; the list is
            // returned from inside the using block, so the context is disposed once the loop ends.
            using(AutoCAD.DynamoApp.Services.DocumentContext doc = new AutoCAD.DynamoApp.Services.DocumentContext(AutoCAD.DynamoNodes.Document.Current.AcDocument)) {
     
                foreach(AutoCAD.DatabaseServices.ObjectId item in AcAssemblyGroup.GetSubassemblyIds())
                {
                    // The as cast gives null for an object of another type, and that value is what
                    // gets wrapped on the next line.
                    Autodesk.Civil.DatabaseServices.Subassembly subassembly = doc.Transaction.GetObject(item, AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Subassembly;
                    subassemblies.Add(new Subassembly(subassembly, false));
                }

                return subassemblies;
            };
        }

        public Subassembly GetSubassemblyByName(string name)
        {
            Subassembly subassembly = null;

            // Every GetSubassemblies call opens a new context and rereads the group, so this
            // method may read it up to three times; an empty group gives null.
            if (GetSubassemblies().Count == 0) return subassembly;
            // A null, empty or whitespace-only name such as "  " returns the first subassembly,
            // element [0], rather than null.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
            {
                subassembly = GetSubassemblies()[0];
                return subassembly;
            }

            foreach (Subassembly item in GetSubassemblies())
            {
                // Exact, case-sensitive comparison; the first match wins, and no match leaves the
                // result null.
                if (item.Name == name)
                {
                    subassembly = item;
                    break;
                }
            }
            return subassembly;
        }

        public override string ToString()
        {
            return $"AssemblyGroup(Name={Name})";
        }
    }
}
