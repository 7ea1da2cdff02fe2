/*
 * Walks a drawing's Civil pipe data read-only and wraps what it finds in the Dynamo-side wrapper
 * types. Each method opens a DocumentContext on the database of a document, parts list or part
 * family, opens object ids through that context's transaction and builds wrappers with the
 * external flag false before the context is disposed. The lookups chain from document to parts
 * lists, from a parts list to part families and from a family to part sizes, with each child
 * wrapper given its parent wrapper. Every method returns null when its first argument is null. The
 * list methods return an empty list when the context has no database.
 */
using System.Collections.Generic;
using System.Linq;
using AD = Autodesk.AutoCAD.ApplicationServices;
using ACDB = Autodesk.AutoCAD.DatabaseServices;

using Autodesk.DesignScript.Runtime;

using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil.DynamoNodes.PipeNetworks
{
    /// <summary>
    /// Holds static lookups only. Every method builds its own DocumentContext, so no state is
    /// shared between calls.
    /// </summary>
    public class Selection
    {
        /// <summary>
        /// Being internal, this constructor keeps code outside the assembly from creating
        /// instances; callers use the static members.
        /// </summary>
        internal Selection() { }

        /// <summary>
        /// False hides this node from the Dynamo library. Only PartsListByName, PartFamilyByName
        /// and PartSizeByName in this class are marked visible.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static IList<PipeNetwork> PipeNetworks(Autodesk.AutoCAD.DynamoNodes.Document document)
        {
            // A null document gives null rather than an empty list, so callers must tell a missing
            // input apart from a drawing with no networks.
            if (document == null)
                return null;
            
            var pipeNetworkList = new List<PipeNetwork>();
            // The wrappers are created inside this block while its transaction is open, and the
            // context is disposed when the block ends.
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(document?.AcDocument))
            {
                // With no database nothing is read, and the method returns the empty list.
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    // OfType turns the id collection into a typed sequence of ObjectIds and skips
                    // any entry that isn't one.
                    var ids = civilDocument.GetPipeNetworkIds().OfType<ACDB.ObjectId>();
                    foreach (var id in ids)
                    {
                        // The as cast gives null for an object that is not a Network, and such ids
                        // are skipped rather than throwing.
                        var pipeNetwork = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Network;
                        if (pipeNetwork != null)
                        {
                            // The list keeps the order of the ids returned by GetPipeNetworkIds.
                            pipeNetworkList.Add(new PipeNetwork(pipeNetwork, external: false));
                        }
                    }
                }
            }

            return pipeNetworkList;
        }

        /// <summary>
        /// Searches network by network and returns the first structure whose name matches, or null
        /// if none does.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static Structure GetStructureByName(Autodesk.AutoCAD.DynamoNodes.Document document, string name)
        {
            if (document == null)
                return null;
            // A null, empty or whitespace-only name, such as "  ", returns null before the drawing
            // is opened.
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return null;

            Structure retStructure = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(document?.AcDocument))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    var ids = civilDocument.GetPipeNetworkIds().OfType<ACDB.ObjectId>();
                    foreach (var id in ids)
                    {
                        // Non-network objects are passed over, but the check after this block
                        // still runs for them.
                        var pipeNetwork = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Network;
                        if (pipeNetwork != null)
                        {
                            var structureIds = pipeNetwork.GetStructureIds();
                            foreach (var sId in structureIds)
                            {
                                var structure = documentContext.Transaction.GetObject(sId, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Structure;
                                if (structure != null)
                                {
                                    // The == comparison is ordinal and case-sensitive, so "mh-1"
                                    // does not match a structure named "MH-1".
                                    if (structure.Name == name)
                                    {
                                        retStructure = new Structure(structure, false);

                                        // Leaves only the structure loop, and the check below then
                                        // ends the network loop. If networks N1 and N2 each hold a
                                        // structure "MH-1", the one in N1 is returned.
                                        break;
                                    }
                                }
                            }
                        }

                        // Without this second break the search would keep going through later
                        // networks after a match was found.
                        if (retStructure != null)
                            break;
                    }
                }
            }

            return retStructure;
        }

        /// <summary>
        /// Works like GetStructureByName but reads each network's pipe ids. It returns the first
        /// pipe with a matching name in network order, or null.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static Pipe GetPipeByName(Autodesk.AutoCAD.DynamoNodes.Document document, string name)
        {
            if (document == null)
                return null;
            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return null;

            Pipe retPipe = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(document?.AcDocument))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    var ids = civilDocument.GetPipeNetworkIds().OfType<ACDB.ObjectId>();
                    foreach (var id in ids)
                    {
                        var pipeNetwork = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Network;
                        if (pipeNetwork != null)
                        {
                            var pipeIds = pipeNetwork.GetPipeIds();

                            foreach (var pId in pipeIds)
                            {
                                var pipe = documentContext.Transaction.GetObject(pId, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Pipe;
                                if (pipe != null)
                                {
                                    // Exact, case-sensitive match. A pipe named "Pipe - (1)" is
                                    // not found by "pipe - (1)".
                                    if (pipe.Name == name)
                                    {
                                        retPipe = new Pipe(pipe, false);

                                        break;
                                    }
                                }
                            }
                        }

                        // Ends the network loop once the pipe loop has found a match, so the first
                        // match in the first network that has one wins.
                        if (retPipe != null)
                            break;
                    }
                }
            }

            return retPipe;
        }

        /// <summary>
        /// Lists every parts list in the drawing's style set, wrapping each one that opens as a
        /// Civil PartsList.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static IList<PartsList> PartsLists(Autodesk.AutoCAD.DynamoNodes.Document document)
        {
            if (document == null)
                return null;

            var partsLists = new List<PartsList>();
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(document?.AcDocument))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    // Reads ids from the drawing's parts list style set rather than from the pipe
                    // networks.
                    var ids = civilDocument.Styles.PartsListSet.OfType<ACDB.ObjectId>();
                    foreach (var id in ids)
                    {
                        var partsList = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartsList;
                        if (partsList != null)
                        {
                            partsLists.Add(new PartsList(partsList, external: false));
                        }
                    }
                }
            }

            return partsLists;
        }

        /// <summary>
        /// Visible in the Dynamo library. It returns null for a null document, for a blank name or
        /// when no parts list has that name.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static PartsList PartsListByName(Autodesk.AutoCAD.DynamoNodes.Document document, string name)
        {
            if (document == null)
                return null;

            // A null name returns here as well, just like an empty or whitespace-only one.
            if (name== null || string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return null;

            PartsList retPartsList = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(document?.AcDocument))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    var ids = civilDocument.Styles.PartsListSet.OfType<ACDB.ObjectId>();
                    foreach (var id in ids)
                    {
                        var partsList = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartsList;
                        if (partsList != null)
                        {
                            // There is no break, so the scan runs to the end and a later parts
                            // list with the same name replaces an earlier match; the last match is
                            // returned.
                            if (partsList.Name == name)
                            {
                                retPartsList = new PartsList(partsList, false);
                            }
                        }
                    }
                }
            }

            return retPartsList;
        }

        /// <summary>
        /// Collects only the families in the parts list whose domain is Pipe; structure families
        /// are handled by PartStructureFamilies.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static IList<PartFamily> PartPipeFamilies(PartsList partsList)
        {
            if (partsList == null)
                return null;

            var PartFamilyList = new List<PartFamily>();
            // The database comes from the wrapped Civil parts list, so this works without a
            // document argument.
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(partsList?.Internal.Database))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    // Indexes the underlying Civil parts list from 0 up to partsList.Count - 1,
                    // and each index gives a family id.
                    for (int i = 0; i < partsList.Count; i++)
                    {
                        var id = partsList.Internal[i];
                        var partFamily = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartFamily;
                        // Families of other domains and ids that do not open as a PartFamily are
                        // skipped. The parts list wrapper is handed to each family as its parent.
                        if (partFamily != null && partFamily.Domain == Autodesk.Civil.DatabaseServices.DomainType.Pipe )
                        {
                            PartFamilyList.Add(new PartFamily(partFamily, partsList,false));
                        }
                    }
                }
            }

            return PartFamilyList;
        }

        /// <summary>
        /// Searches both pipe and structure families by exact name and returns null when none
        /// matches.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static PartFamily PartFamilyByName(PartsList partsList, string name)
        {
            if (partsList == null)
                return null;

            if (name == null || string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return null;

            PartFamily retPartFamily = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(partsList?.Internal.Database))
            {
                if (documentContext.Database != null)
                {
                    for (int i = 0; i < partsList.Count; i++)
                    {
                        var id = partsList.Internal[i];
                        var partFamily = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartFamily;
                        // Pipe-domain families are checked here and structure-domain families in
                        // the branch below. A family of any other domain is never matched.
                        if (partFamily != null && partFamily.Domain == Autodesk.Civil.DatabaseServices.DomainType.Pipe)
                        {
                            if (partFamily.Name == name) {
                                retPartFamily =new PartFamily(partFamily, partsList, false);
                            }

                        }
                        else if (partFamily != null && partFamily.Domain == Autodesk.Civil.DatabaseServices.DomainType.Structure)
                        { 
                            // There is no break in either branch, so the last matching family
                            // wins. With a pipe family "A" followed by a structure family "A", the
                            // structure family is returned.
                            if (partFamily.Name == name)
                            {
                                retPartFamily = new PartFamily(partFamily, partsList, false);
                            }
                        }
                    }
                }
            }

            // Null when no pipe or structure family has the name, or when the context has no
            // database.
            return retPartFamily;
        }

        /// <summary>
        /// Mirrors PartPipeFamilies but keeps families whose domain is Structure.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static IList<PartFamily> PartStructureFamilies(PartsList partsList)
        {
            if (partsList == null)
                return null;

            var PartFamilyList = new List<PartFamily>();
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(partsList?.Internal.Database))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    for (int i = 0; i < partsList.Count; i++)
                    {
                        var id = partsList.Internal[i];
                        var partFamily = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartFamily;
                        // Pipe families and ids that do not open as a PartFamily are left out.
                        if (partFamily != null && partFamily.Domain == Autodesk.Civil.DatabaseServices.DomainType.Structure)
                        {
                            PartFamilyList.Add(new PartFamily(partFamily, partsList, false));
                        }
                    }
                }
            }

            return PartFamilyList;
        }

        /// <summary>
        /// Wraps every size in the family, in index order, and passes the family wrapper to each
        /// size as its parent.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        public static IList<PartSize> PartSizes(PartFamily partFamily)
        {
            if (partFamily == null)
                return null;

            var partSizeList = new List<PartSize>();
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(partFamily?.Internal.Database))
            {
                if (documentContext.Database != null)
                {
                    var civilDocument = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(documentContext.Database);
                    // Indexes the underlying Civil family from 0 up to partFamily.Count - 1, and
                    // each index gives a size id.
                    for (int i = 0; i < partFamily.Count; i++)
                    {
                        var id = partFamily.Internal[i];
                        var partSize = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartSize;
                        if (partSize != null)
                        {
                            partSizeList.Add(new PartSize(partSize, partFamily, false));
                        }
                    }
                }
            }

            return partSizeList;
        }

        /// <summary>
        /// Returns the first size in the family whose name matches exactly, or null for a null
        /// family, a blank name or no match.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static PartSize PartSizeByName(PartFamily partFamily, string name)
        {
            if (partFamily == null)
                return null;
            if (name == null || string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return null;

            PartSize ret = null;
            using (Autodesk.AutoCAD.DynamoApp.Services.DocumentContext documentContext =
              new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(partFamily?.Internal.Database))
            {
                if (documentContext.Database != null)
                {
                    for (int i = 0; i < partFamily.Count; i++)
                    {
                        var id = partFamily.Internal[i];
                        var partSize = documentContext.Transaction.GetObject(id, ACDB.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.PartSize;
                        if (partSize != null)
                        {
                            // The comparison is case-sensitive and ordinal, like the other name
                            // lookups here.
                            if (partSize.Name == name)
                            {
                                ret = new PartSize(partSize, partFamily, false);
                                // Unlike PartsListByName and PartFamilyByName, this stops at the
                                // first match, so an earlier size wins over a later duplicate.
                                break;
                            }
                        }
                    }
                }
            }

            // Null here means no matching size was found, or the family's database could not be
            // opened through the context.
            return ret;
        }
    }
}
