using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Specialized;

// AutoCAD Internal (.NET) References
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;

// AutoCAD Civil (.NET) References
using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;

using Autodesk.AutoCAD.Geometry;
using Autodesk.Consulting;

namespace Autodesk.AutoCAD.DynamoNodes.TempPSE
{
    /// <summary>
    /// A named list definition in the drawing database together with its list items.
    /// </summary>
    public class ListDefinition
    {
#region Internal Properties

        /// <summary>
        /// Wrapped database object; every member reads through it, so it must be set by the
        /// constructor before any use.
        /// </summary>
        private Autodesk.Aec.DatabaseServices.ListDefinition Internal = null;

        #endregion


        #region Public Properties

        /// <summary>
        /// The alternate name of the list definition.
        /// </summary>
        public String Name { get { return Internal.AlternateName; } }

        /// <summary>
        /// Returns the list of items from the database
        /// </summary>
        public List<ListItem> Items
        {
            get
            {
                // Built fresh on each read, so the result reflects the database at call time and
                // changes made later are not seen by an earlier list.
                List<ListItem> items = new List<ListItem>();
                // Item ids are only valid to open inside a transaction, so the items are read
                // while this document context is alive.
                using (DocumentContext context = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
                {
                    ObjectIdCollection itemIds = Internal.GetListItems();
                    foreach (ObjectId oid in itemIds)
                    {
                        // The cast yields null when the id is not a list item, and that null is
                        // still wrapped and added.
                        Autodesk.Aec.DatabaseServices.ListItem item = context.Transaction.GetObject(oid, OpenMode.ForRead) as Autodesk.Aec.DatabaseServices.ListItem;
                        items.Add(new ListItem(item));
                    }
                }
                return items;
            }
        }
        #endregion

        internal ListDefinition(Autodesk.Aec.DatabaseServices.ListDefinition definition)
        {
            Internal = definition;
        }

        /// <summary>
        /// providing a name for the List Definition creates a new list or returns the existing one from the database
        /// </summary>
        /// <param name="name"></param>
        /// <param name="description"></param>
        /// <returns></returns>
        public static ListDefinition ByName(string name, string description="")
        {
            // Set only on the create path; it decides below whether the object must be added to
            // the transaction.
            bool isNew = false;
            Autodesk.Aec.DatabaseServices.ListDefinition definition = null;

            using (DocumentContext context = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
            {
                Database database = Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument.Database;
                DictionaryListDefinition dictDef = new DictionaryListDefinition(database);

                ObjectId oid = ObjectId.Null;
                try
                {
                    // Shouldn't be another "List Name" but an alternate one, since it does not follow the Name and Id nomenclature of Civil definitions.
                    if (!dictDef.Has(name, context.Transaction))
                    {
                        // Create new records...
                        definition = new Autodesk.Aec.DatabaseServices.ListDefinition();
                        // need to add a property def filter to the classification filter
                        // otherwise it won't show up in the sample app
                        definition.AppliesToFilter = new StringCollection() { "AecListUserManualPropertyDef" };

                        // Add back to the Database
                        definition.AlternateName = name;
                        // Registers the new definition under its name in the dictionary before it
                        // is added to the transaction further down.
                        dictDef.AddNewRecord(name, definition);

                        isNew = true;
                    }
                    else
                    {
                        oid = dictDef.GetAt(name);
                        // Opened for write because defaults and the description are assigned
                        // below; the cast yields null if the entry is another type.
                        definition = context.Transaction.GetObject(oid, OpenMode.ForWrite) as Autodesk.Aec.DatabaseServices.ListDefinition;
                    }

                    // A definition opened for read elsewhere must be upgraded before any property
                    // can be set.
                    if (!definition.IsWriteEnabled)
                    {
                        definition.UpgradeOpen();
                    }

                    // Assign other default values...
                    definition.SetToStandard(database); // NOTE: Extremely Important...ensures all of the objects are initialized.
                    // Runs for existing definitions too, so calling ByName on an existing list
                    // reapplies these defaults to it.
                    definition.SubSetDatabaseDefaults(database);

                    // A null, empty or blank description leaves any existing description
                    // unchanged.
                    if (!String.IsNullOrEmpty(description) && !String.IsNullOrWhiteSpace(description))
                    {
                        definition.Description = description;
                    }

                    // Only add newly created/cloned definitions to the Database.
                    if (isNew)
                    {
                        // Add to the database
                        if (definition != null)
                        {
                            // Only a newly created object is handed to the transaction; an
                            // existing one is already database resident.
                            context.Transaction.AddNewlyCreatedDBObject(definition, true);
                        }
                        else
                        {
                            Log.Instance.Error("Failed to create ListDefinition");
                            return null;
                        }
                    }

                }
                catch (System.Exception e)
                {
                    // Errors are logged and not rethrown, so the method can still return a wrapper
                    // around a null or partly set definition.
                    Log.Instance.Exception(e);
                }
            }
            // For a new list this wraps the in-memory object whose transaction context has just
            // ended.
            return new ListDefinition(definition);
        }
        /// <summary>
        /// Creates or returns the list definition with the given name and adds the given items with their descriptions. Existing items are kept.
        /// </summary>
        /// <param name="name">The name of the list definition</param>
        /// <param name="items">New items to add to this definition. Note, this does not erase existing values</param>
        /// <param name="descriptions">The descriptions of the items, in the same order as the items</param>
        /// <returns name="ListDefinition">out of the box list object</returns>
        public static ListDefinition ByNameItems(string name, List<string> items, List<string>descriptions)
        {
            // Created or looked up first, so items are added to the existing list when the name is
            // already taken.
            ListDefinition definition = ListDefinition.ByName(name);
            // Descriptions are paired by index: with 3 items and 2 descriptions, the third item
            // raises an index error that is logged and skipped.
            for (int i = 0; i < items.Count; ++i)
            {
                try
                {
                    // Blank names are skipped one by one, so one bad entry does not stop the rest.
                    if ((String.IsNullOrEmpty(items[i]) || String.IsNullOrWhiteSpace(items[i])))
                    {
                        Log.Instance.Error("Invalid ListItem Name");
                        continue;
                    }
                    definition.AddItemByNameDescription(items[i], descriptions[i]);
                }
                catch (System.Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }
            return definition;
        }

        /// <summary>
        /// Returns the List Object from the list by its name
        /// </summary>
        /// <param name="name"></param>
        /// <returns name="List">List if a match is found, else null</returns>
        public ListItem GetItemByName(String name)
        {
            // Exact, case-sensitive match; the first hit wins and null is returned when none
            // matches.
            return Items.FirstOrDefault(x => x.Name == name);
        }

        /// <summary>
        /// Use this methiod to add a new entry to your pre-existing ListDefinition.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="description"></param>
        /// <returns></returns>
        public ListDefinition AddItemByNameDescription(String name, String description)
        {
            using(DocumentContext context = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
            {
               
                ObjectId oid = ObjectId.Null;
                // The definition is upgraded so items can be added or deleted, and downgraded
                // again before leaving.
                if (!Internal.IsWriteEnabled)
                {
                    Internal.UpgradeOpen();
                }

                try
                {
                    // A lookup failure is treated as not found, leaving the id null so the item is
                    // created next.
                    oid = Internal.GetListItem(name);
                }
                catch
                {
                    // no match
                }

                try
                {
                    if (oid == ObjectId.Null)
                    {
                        // Only a missing name creates an item; an existing name just gets its
                        // description replaced.
                        oid = Internal.AddListItem(name);
                    }
                    if(oid != ObjectId.Null)
                    {
                        Autodesk.Aec.DatabaseServices.ListItem item = context.Transaction.GetObject(oid, OpenMode.ForWrite) as Autodesk.Aec.DatabaseServices.ListItem;
                        if (item != null)
                        {
                            item.Description = description;
                            Log.Instance.Info("'" + name + "' Description set to '" + description + "'");
                        }
                    }
                    else
                    {
                        Log.Instance.Error("Could not add '" + name + "' to the ListDefinition");
                    }
                    
                }
                catch (System.Exception e)
                {
                    Log.Instance.Exception(e);
                }
                // Downgrades even after a logged exception so the definition is left opened for
                // read.
                Internal.DowngradeOpen();
            }
            return this;
        }

        /// <summary>
        /// Removes a child list item from this definition.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public ListDefinition RemoveItemByName(String name)
        {
            using(DocumentContext context = new DocumentContext(Autodesk.AutoCAD.DynamoNodes.Document.Current.AcDocument))
            {
                ObjectId oid = ObjectId.Null;
                if (!Internal.IsWriteEnabled)
                {
                    Internal.UpgradeOpen();
                }
                try
                {
                    oid = Internal.GetListItem(name);
                }
                catch(System.Exception)
                {
                    // A failed lookup is treated as absent and returns early without downgrading
                    // the definition.
                    Log.Instance.Warning("The item '" + name + "' is not in the ListDefinition");
                    return this ;
                }

                try
                {
                    if (oid != ObjectId.Null)
                    {
                        Autodesk.Aec.DatabaseServices.ListItem item = context.Transaction.GetObject(oid, OpenMode.ForWrite) as Autodesk.Aec.DatabaseServices.ListItem;
                        if (item != null)
                        {
                           // The item is opened for write first, and deletion only happens when it
                           // really is a list item.
                           Internal.DeleteListItem(oid);
                        }
                    }

                }
                catch(System.Exception e)
                {
                    Log.Instance.Exception(e);
                }
                Internal.DowngradeOpen();
            }
            return this;
        }

        public override string ToString()
        {
            return string.Format("ListDefinition(Name={0})", Name);
        }
    }
}
