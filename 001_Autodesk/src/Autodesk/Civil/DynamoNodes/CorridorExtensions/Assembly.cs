/*
 * Wraps a drawing's road-section assemblies as script-facing objects that can be listed, found by
 * name, created at a point, and extended with subassemblies. Each lookup reads the active
 * drawing's assembly collection inside a DocumentContext, whose transaction opens the database
 * objects. AddSubassembly is the main path. It finds a free subassembly by name, sets its side,
 * and then either hooks it onto a point of a subassembly in an existing named group or starts a
 * new group with it. Most invalid arguments are logged and replaced by a default rather than
 * thrown.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using DynamoServices;
using System;
using System.Collections.Generic;
using System.Linq;
using Transaction = Autodesk.AutoCAD.DatabaseServices.Transaction;
using Point = Autodesk.DesignScript.Geometry.Point;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    /// <summary>
    /// Civil 3D Assembly
    /// </summary>
    [RegisterForTrace]
    public class Assembly : CivilObject
    {
        #region Internal Properties

        /// <summary>
        /// Casts the wrapped base object to an assembly; the result is null if the wrapped object
        /// is some other type, and every property below dereferences it.
        /// </summary>
        internal Civil.DatabaseServices.Assembly AcAssembly
        {
            get { return AcObject as Civil.DatabaseServices.Assembly; }
        }

        /// <summary>
        /// Kept private; it is used for the name matching in GetAssemblyByName and for ToString.
        /// </summary>
        private string Name
        {
            get { return AcAssembly.Name; }
        }

        /// <summary>
        /// Returns the type of the assembly
        /// </summary>
        public string Type
        {
            get { return AcAssembly.Type.ToString(); }
        }

        /// <summary>
        /// Shows whether this assembly is currently in use
        /// </summary>
        public bool IsUsed
        {
            get { return AcAssembly.IsUsed; }
        }

        #endregion Internal Properties

        /// <summary>
        /// Every Assembly created in this class passes false for isDynamoOwned, so the base class
        /// never treats these drawing objects as owned by the script.
        /// </summary>
        internal Assembly(Civil.DatabaseServices.Assembly assembly, bool isDynamoOwned) : base(assembly, isDynamoOwned)
        {
        }

        #region Methods

        /// <summary>
        /// Get the Assemblies from this drawing
        /// </summary>
        public static List<Assembly> GetAssemblies()
        {
            // An empty list is returned when the drawing has no assemblies.
            List<Assembly> assemblies = new List<Assembly>();
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                foreach (ObjectId id in civilDoc.AssemblyCollection)
                {
                    // The object is opened read-only in this context's transaction and wrapped as
                    // it is; the wrapper outlives the using block.
                    Civil.DatabaseServices.Assembly selectedAssembly = ctx.Transaction.GetObject(id, OpenMode.ForRead) as Civil.DatabaseServices.Assembly;
                    assemblies.Add(new Assembly(selectedAssembly, false));
                }
            }
            return assemblies;
        }

        /// <summary>
        /// Get an Assembly from this drawing
        /// </summary>
        public static Assembly GetAssemblyByName(string name)
        {
            // LINQ First throws InvalidOperationException when no assembly has exactly this name;
            // the match is case-sensitive and rebuilds the full list on each call.
            return GetAssemblies().First(x => x.Name == name);
        }

        /// <summary>
        /// Create or get an assembly by its name
        /// </summary>
        public static Assembly ByNamePoint(
                string name,
                Point location = null,
                int assemblyType = 1)
        {
            // Only 1 to 6 are accepted, and they map to the six types chosen below; for example, 0
            // or 7 logs an error and becomes 1, which is kGenericLeft.
            if (assemblyType < 1 || assemblyType > 6)
            {
                Log.Instance.Error("assemblyType needs to be between 1 and 6 inlcuded, overridden to 1");
                assemblyType = 1;
            }

            if (location == null)
            {
                // A missing location places a new assembly at the origin, (0,0,0).
                location = Point.Origin();
            }

            Assembly assembly = null;

            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                AssemblyCollection coll = civilDoc.AssemblyCollection;
                foreach (ObjectId id in coll)
                {
                    Civil.DatabaseServices.Assembly selectedAssembly = ctx.Transaction.GetObject(id, OpenMode.ForRead) as Civil.DatabaseServices.Assembly;
                    // An existing assembly of the same name is returned as it is; location and
                    // assemblyType are then ignored, and no second assembly is created.
                    if (selectedAssembly.Name == name)
                    {
                        // Returning here leaves the using block, so the context is disposed after
                        // GetAssemblyByName has built its own context and list.
                        return GetAssemblyByName(name);
                    }
                }

                // if not found create it
                if (assembly == null)
                {
                    // kGenericLeft is the default for 1; each other value in 2–6 picks one type
                    // through the chain below.
                    var type = AssemblyType.kGenericLeft;
                    if (assemblyType == 2) { type = AssemblyType.kGenericRight; }
                    else if (assemblyType == 3) { type = AssemblyType.kMedLeft; }
                    else if (assemblyType == 4) { type = AssemblyType.kMedRight; }
                    else if (assemblyType == 5) { type = AssemblyType.kOneLaneLeft; }
                    else if (assemblyType == 6) { type = AssemblyType.kOneLaneRight; }

                    // The script point is converted to a 3D point for the collection's Add call,
                    // which returns the new assembly's id.
                    ObjectId newAssembly = coll.Add(name, type, location.ToPoint3d());
                    Civil.DatabaseServices.Assembly selectedAssembly = ctx.Transaction.GetObject(newAssembly, OpenMode.ForRead) as Civil.DatabaseServices.Assembly;
                    assembly = new Assembly(selectedAssembly, false);
                }
            }

            return assembly;
        }

        /// <summary>
        /// Add a subassembly to this assembly
        /// </summary>
        [MultiReturn(new[] { "Assembly", "Group", "Subassembly" })]
        public Dictionary<string, object> AddSubassembly(
            string subassemblyName,
            string groupName,
            string hookSubassembly = "",
            int hookPoint = -1,
            int side = 0)
        {
            // Null or empty names stop the method with null before any drawing access.
            if (string.IsNullOrEmpty(subassemblyName))
            {
                Log.Instance.Error("The subassembly display name is not valid");
                return null;
            }
            if (string.IsNullOrEmpty(groupName))
            {
                Log.Instance.Error("The group name is not valid");
                return null;
            }

            // The group is resolved before the context opens; null means the else branch below
            // creates a new group with this name.
            AssemblyGroup group = GetGroupByName(groupName);
            Subassembly retSubassembly = null;

            // Side 0 means left and 1 means right; any other value, such as 2 or -1, logs an error
            // and becomes 0.
            if(side < 0 || side > 1)
            {
                Log.Instance.Error("Side must be either 0 or 1, Overridden to 0 (Left)");
                side = 0;
            }


            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                CivilDocument civilDoc = CivilApplication.ActiveDocument;

                // ObjectId.Null marks that no usable subassembly was found yet.
                ObjectId sClearId = ObjectId.Null;

                // Find the available SubassemblyClearing from the civil doc and select it
                {
                    var scos = Subassembly.GetSubassembliesByName(subassemblyName);
                    if (scos.Count > 0)
                        foreach (Subassembly sc in scos)
                        {
                            // Subassemblies that already have a parent are skipped, so only the
                            // first unattached one with this name is picked; its wrapper is the
                            // one returned as "Subassembly".
                            if (sc.HasParent)
                                continue;
                            sClearId = sc.InternalObjectId;
                            retSubassembly = sc;
                            Log.Instance.Debug($"Subassembly '{subassemblyName}' found");
                            break;
                        }
                }

                // Get the SubassemblyClearing from model
                Civil.DatabaseServices.Subassembly sClear = null;
                if (sClearId == ObjectId.Null)
                {
                    Log.Instance.Error($"Could not find unassigned subassembly '{subassemblyName}'");
                    return null;
                }
                sClear = ctx.Transaction.GetObject(sClearId, OpenMode.ForWrite) as Civil.DatabaseServices.Subassembly;
                // Side is set only when the subassembly has a side and is writable; otherwise an
                // error is logged, and the method continues without setting it.
                sClear.UpgradeOpen();
                if (sClear.IsWriteEnabled && sClear.HasSide)
                {
                    if (side == 0)
                    {
                        sClear.Side = SubassemblySideType.kLeft;
                    }
                    else if (side == 1)
                    {
                        sClear.Side = SubassemblySideType.kRight;
                    }
                }
                else
                {
                    Log.Instance.Error($"Write is not enabled on Subassembly '{subassemblyName}'");
                }
                sClear.RecordGraphicsModified(true);
                // Downgrading after the graphics update leaves it read-only, so the rename below
                // has to upgrade again.
                sClear.DowngradeOpen();

                // if the group is already created
                if (group != null)
                {
                    try
                    {
                        Log.Instance.Debug($"Existing group '{group.Name}' found");
                        // get master subassemly from the group to use the point hook
                        Subassembly subassemblyHook = group.GetSubassemblyByName(hookSubassembly);

                        // Change name if subassembly with this name already exists
                        List<Subassembly> existingSa = group.GetSubassemblies().Where(x => x.Name.StartsWith(subassemblyName)).ToList();

                        if (existingSa.Count > 0)
                        {
                            // add () with the count to make name unique
                            subassemblyName = $"{subassemblyName} - ({existingSa.Count})";
                            Log.Instance.Warning($"Subassembly Name already in use in the AssemblyGroup...");
                            sClear.UpgradeOpen();
                            sClear.Name = subassemblyName;
                            sClear.DowngradeOpen();
                            Log.Instance.Warning($"Renamed to '{subassemblyName}'");
                        }

                        SubassemblyPoint sp = null;
                        if (subassemblyHook == null)
                        {
                            Log.Instance.Warning($"Hook Subassembly '{hookSubassembly}' could not be found in the existing group '{group.Name}'");
                            // Default to whatever available
                            subassemblyHook = group.GetSubassemblies()[0];
                            hookPoint = 0;
                            Log.Instance.Debug($"Hook Subassembly '{subassemblyHook}' found");
                        }
                        else
                        {
                            Log.Instance.Debug($"Hook Subassembly '{subassemblyHook}' found");
                        }

                        // hookPoint -1 means the first point. With 3 points, values 0–2 are used,
                        // and 3 logs an error and returns null.
                        if (subassemblyHook.Points.Count > 0 && hookPoint < subassemblyHook.Points.Count)
                        {
                            if (hookPoint == -1)
                            {
                                hookPoint = 0;
                            }
                            sp = subassemblyHook.Points[hookPoint];
                            // The assembly stays read-only outside these edits; the upgrade is
                            // required before AddSubassembly, and the downgrade restores read-only
                            // access.
                            AcAssembly.UpgradeOpen();
                            AcAssembly.AddSubassembly(sClearId, sp.AcPoint); // adding a subassembly attaches it to the group automatically
                            AcAssembly.RecordGraphicsModified(true);
                            Log.Instance.Debug($"Subassembly '{subassemblyName}' added");
                            AcAssembly.DowngradeOpen();
                        }
                        else
                        {
                            Log.Instance.Error($"Subassembly '{subassemblyName}' has no valid points to use as hook");
                            return null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions are logged rather than rethrown, so the dictionary is still
                        // returned with whatever group was found.
                        Log.Instance.Exception(ex);
                    }
                }
                else // add a new group with the subassembly attached
                {
                    try
                    {
                        AcAssembly.UpgradeOpen();
                        // Adding without a hook point returns a new group, which is renamed right
                        // away to the requested group name.
                        Civil.DatabaseServices.AssemblyGroup sg = AcAssembly.AddSubassembly(sClearId);
                        sg.Name = groupName;
                        Log.Instance.Debug($"New group '{groupName}' created");
                        Log.Instance.Debug($"Subassembly '{subassemblyName}' added");

                        AcAssembly.RecordGraphicsModified(true);
                        AcAssembly.DowngradeOpen();
                        // The new group is wrapped with this assembly as its owner, matching
                        // GetGroups, so it can be returned.
                        group = new AssemblyGroup(sg, this);
                    }
                    catch (Exception ex)
                    {
                        Log.Instance.Exception(ex);
                    }
                }
            }

            // The three entries match the MultiReturn keys so the script node can split them into
            // outputs.
            return new Dictionary<string, object>
            {
                {"Assembly", this },
                {"Group", group },
                {"Subassembly", retSubassembly},
            };
        }

        /// <summary>
        /// Get the list of Assembly Group from this Assembly
        /// </summary>
        public List<AssemblyGroup> GetGroups()
        {
            // Builds fresh wrappers on every call, each pointing back to this assembly.
            return AcAssembly.Groups
                .Cast<Civil.DatabaseServices.AssemblyGroup>()
                .Select(x => new AssemblyGroup(x, this))
                .ToList();
        }

        /// <summary>
        /// Get the offset assemblies in this assembly
        /// </summary>
        public List<OffsetAssembly> GetOffsetAssemblies()
        {
            // Offset assemblies are wrapped with isDynamoOwned false, like the assemblies
            // themselves.
            return AcAssembly.OffsetAssemblies
                .Cast<Civil.DatabaseServices.OffsetAssembly>()
                .Select(x => new OffsetAssembly(x, false))
                .ToList();
        }

        /// <summary>
        /// Get an Assembly Group by name from this assembly
        /// </summary>
        public AssemblyGroup GetGroupByName(string name)
        {
            AssemblyGroup group = null;

            // Returns null when there are no groups, or when the name is null, empty or
            // whitespace.
            if (GetGroups().Count == 0)
                return group;

            if (string.IsNullOrEmpty(name) || string.IsNullOrWhiteSpace(name))
                return group;

            try
            {
                foreach (var g in GetGroups())
                {
                    // Exact, case-sensitive comparison; the first group with this name wins, and
                    // null is returned if none matches.
                    if (g.Name == name)
                    {
                        group = g;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Instance.Exception(ex);
            }

            return group;
        }

        #endregion Methods

        public override string ToString()
        {
            // Uses the private Name property, so this reads the underlying assembly.
            return $"Assembly(Name={this.Name})";
        }
    }
}
