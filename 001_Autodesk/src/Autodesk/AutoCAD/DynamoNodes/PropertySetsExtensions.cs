/*
 * Creates or updates AutoCAD property set definitions and their property definitions, and writes
 * property values. These are exposed as Dynamo nodes through the wrapper types. Each call opens
 * its own DocumentContext on the current document and works on the underlying database objects
 * through that context's transaction. It then reads the result back by name through
 * Document.Current. Failures are logged rather than thrown, so callers see null or their unchanged
 * input. A definition has to exist before PropertyDefinitionByParameters can add properties to it,
 * so that call depends on PropertySetDefinitionByParameters or an existing definition of the same
 * name.
 */
using Autodesk.Aec.DatabaseServices;
using Autodesk.Aec.PropertyData;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes.TempPSE;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using AcDb = Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// The class is hidden from the Dynamo library, while each public method is made visible on its
    /// own.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public static class PropertySetsExtensions
    {
        /// <summary>
        /// Finds the named definition in the database's property set definition dictionary or
        /// creates it there, then sets its description and applies-to rule. Returns the wrapper
        /// looked up by the same name, or null if anything inside the context throws.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static PropertySetDefinition PropertySetDefinitionByParameters(string name, [DefaultArgument("''")]string description, List<string> applyTo, [DefaultArgument("false")]bool appliesToAll)
        {
            PropertySetDefinition _psetDef = null;
            Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition psetDef = null;

            // This runs before the context and outside the try block, so applyTo must not be null
            // or the exception goes straight to the caller.
            var appliesToCol = new StringCollection();
            appliesToCol.AddRange(applyTo.ToArray());

            using (var ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var acDB = ctx.Database;
                    var psetDefDict = new DictionaryPropertySetDefinitions(acDB);

                    // The lookup uses the context's transaction, so a definition added earlier in
                    // the same transaction is also found.
                    if (psetDefDict.Has(name, ctx.Transaction))
                    {
                        psetDef = ctx.Transaction.GetObject(psetDefDict.GetAt(name), AcDb.OpenMode.ForWrite) as
                            Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition;
                    }
                    else
                    {
                        // A new definition is registered in the dictionary under the given name
                        // and then added to the transaction, so it is saved when the context
                        // commits.
                        psetDef = new Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition();
                        psetDef.SetToStandard(acDB);
                        psetDef.SubSetDatabaseDefaults(acDB);
                        psetDefDict.AddNewRecord(name, psetDef);
                        ctx.Transaction.AddNewlyCreatedDBObject(psetDef, true);
                    }

                    // Applied before Description and AppliesTo are changed, so existing and new
                    // definitions both start from the database's standard and default settings and
                    // keep the values given here.
                    psetDef.SetToStandard(acDB);
                    psetDef.SubSetDatabaseDefaults(acDB);

                    psetDef.Description = description;
                    // When appliesToAll is true the filter collection is not passed on; only the
                    // AppliesToAll flag is set.
                    if (!appliesToAll)
                    {
                        psetDef.SetAppliesToFilter(appliesToCol, false);
                    }
                    else
                    {
                        psetDef.AppliesToAll = true;
                    }

                    // The wrapper is read back by name while the context is still open, inside the
                    // try, so a failed lookup is logged and null is returned.
                    _psetDef = Document.Current.PropertySetDefinitionByName(name);
                }
                catch (Exception e) { Log.Instance.Exception(e); }
            }

            return _psetDef;
        }

        /// <summary>
        /// Requires psetDef to name a definition already in the database; otherwise it logs an
        /// error and returns null. It adds the property if the name is new, or overwrites the
        /// description, type and default of an existing one. The wrapper is then returned by
        /// looking up both names.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static PropertyDefinition PropertyDefinitionByParameters(
            PropertySetDefinition psetDef, 
            string name, string description = "", 
            string dataType = "Text", 
            [DefaultArgument("null")] TempPSE.ListDefinition source = null)
        {
            PropertyDefinition propertyDef = null;

            using (var ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var acDB = ctx.Database;
                    var psetDefDict = new DictionaryPropertySetDefinitions(acDB);
                    Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition psetDefObj = null;

                    if (psetDefDict.Has(psetDef.Name, ctx.Transaction))
                    {
                        psetDefObj = ctx.Transaction.GetObject(psetDefDict.GetAt(psetDef.Name), AcDb.OpenMode.ForWrite) as
                            Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition;
                    }
                    else
                    {
                        Log.Instance.Error("The Property Set Definition is not valid");
                        return null;
                    }

                    var propertyDefs = psetDefObj.Definitions;

                    // The switch is an ordinal, case-sensitive match, so "integer" or "Boolean"
                    // fall to the default case and become Text with an empty default.
                    DataType type = DataType.Text;
                    object defaultData;
                    switch (dataType)
                    {
                        case "Integer":
                            type = DataType.Integer;
                            defaultData = 0;
                            break;
                        case "Real":
                            type = DataType.Real;
                            // The default is a boxed int 0 even for Real.
                            defaultData = 0;
                            break;
                        case "TrueFalse":
                            type = DataType.TrueOrFalse;
                            defaultData = true;
                            break;
                        case "List":
                            type = DataType.List;
                            // A placeholder only; when source is given, the branches below replace
                            // it with the first list item's name.
                            defaultData = (source!=null) ? source.Name: "";
                            break;
                        default:
                            type = DataType.Text;
                            defaultData = "";
                            break;
                    }

                    Autodesk.Aec.PropertyData.DatabaseServices.PropertyDefinition propDef = null;
                    // IndexOf returns a negative value when no property of that name exists, which
                    // selects the create branch.
                    if(propertyDefs.IndexOf(name) < 0)
                    {
                        propDef = new Autodesk.Aec.PropertyData.DatabaseServices.PropertyDefinition
                        {
                            Automatic = false
                        };

                        propDef.Description = description;
                        propDef.DataType = type;
                        propDef.DefaultData = defaultData;
                        propDef.Name = name;

                        // Both conditions are needed: a source passed with another data type is
                        // ignored. The list definition is looked up by source.Name in the
                        // database's list dictionary, and source must have at least one item or
                        // the indexer throws, which is caught and logged below.
                        if(source != null && dataType == "List")
                        {
                            var lsDef = new DictionaryListDefinition(ctx.Database);
                            propDef.ListDefinitionId = lsDef.GetAt(source.Name);
                            propDef.DefaultData = source.Items[0].Name;
                        }

                        propDef.SetToStandard(acDB);
                        propDef.SubSetDatabaseDefaults(acDB);
                        // The property is added to the definition that was opened for write, so it
                        // is saved with it when the context commits.
                        propertyDefs.Add(propDef);
                    }
                    else
                    {
                        // In the update branch, Name and Automatic are left as they were; only
                        // description, type, default and list binding are rewritten.
                        propDef = propertyDefs[propertyDefs.IndexOf(name)];

                        propDef.Description = description;
                        propDef.DataType = type;
                        propDef.DefaultData = defaultData;

                        if (source != null && dataType == "List")
                        {
                            var lsDef = new DictionaryListDefinition(ctx.Database);
                            propDef.ListDefinitionId = lsDef.GetAt(source.Name);
                            propDef.DefaultData = source.Items[0].Name;
                        }

                        propDef.SetToStandard(acDB);
                        propDef.SubSetDatabaseDefaults(acDB);
                    }

                    // A missing definition or property at this point surfaces as an exception,
                    // which is logged, leaving the result null.
                    propertyDef = Document.Current.PropertySetDefinitionByName(psetDef.Name).PropertyDefinitionByName(name);
                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return propertyDef;
        }

        /// <summary>
        /// Opens the property's set for write and finds the data entry whose Id matches the
        /// property's name. It converts the value to that entry's data type through its string form
        /// and writes it. The input property is returned whether or not anything was written.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Property SetPropertyValue(Property property, object propertyValue)
        {
            using (var ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    var pset = ctx.Transaction.GetObject(property.PropertySet.InternalObjectId, AcDb.OpenMode.ForWrite) as
                         Autodesk.Aec.PropertyData.DatabaseServices.PropertySet;

                    var propId = pset.PropertyNameToId(property.Name);

                    // If no entry matches, propertyType stays null and the switch below throws,
                    // which the outer catch logs.
                    PropertySetData propertyType = null;
                    foreach (PropertySetData propItem in pset.PropertySetData)
                    {
                        if (propItem.Id == propId)
                        {
                            propertyType = propItem;
                            break;
                        }
                    }

                    // propertyValue must not be null; ToString on null throws and is caught by the
                    // outer handler.
                    var value = propertyValue.ToString();

                    switch (propertyType.DataType)
                    {
                        case DataType.Text:
                            {
                                pset.SetAt(propId, value);
                                break;
                            }
                        case DataType.Real:
                            {
                                double dblValue;
                                // A failed parse writes nothing and logs nothing, so the old value
                                // stays. For example "3.5" on an Integer property fails
                                // int.TryParse and is skipped, while "3.5" on a Real parses to 3.5
                                // using the current culture.
                                bool conversionSucceed = double.TryParse(value, out dblValue);
                                if (conversionSucceed)
                                {
                                    pset.SetAt(propId, dblValue);
                                }
                                break;
                            }
                        case DataType.Integer:
                            {
                                int intValue;
                                bool conversionSucceed = int.TryParse(value, out intValue);
                                if (conversionSucceed)
                                {
                                    pset.SetAt(propId, intValue);
                                }
                                break;
                            }
                        case DataType.TrueOrFalse:
                            {
                                bool boolValue;
                                // bool.TryParse accepts "True" or "false" in any case, but rejects
                                // "1" or "yes", which are then skipped.
                                bool conversionSucceed = bool.TryParse(value, out boolValue);
                                if (conversionSucceed)
                                {
                                    pset.SetAt(propId, boolValue);
                                }
                                break;
                            }
                        case DataType.List:
                            {
                                // A failure writing a List value is logged here, and the method
                                // carries on to return the property.
                                try
                                {
                                    pset.SetAt(propId, value);
                                }
                                catch (Exception e1)
                                {
                                    Log.Instance.Exception(e1);
                                }
                                break;
                            }
                        default:
                            {
                                pset.SetAt(propId, value);
                                break;
                            }
                    }

                }
                catch (Exception e2) { Log.Instance.Exception(e2); }
            }

            return property;
        }

        /// <summary>
        /// Looks up the set and then the property by name and delegates to SetPropertyValue. It
        /// returns null with a warning when either name is not found, and otherwise returns obj.
        /// That includes the case where the write itself failed or an exception was logged here.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        public static Object SetPropertyValueByName(Object obj, string propertySetName, string propertyName, object propertyValue)
        {
            try
            {
                PropertySet pSet = obj.PropertySetByName(propertySetName);
                if (pSet == null)
                {
                    Log.Instance.Warning("The PropertySetName '" + propertySetName + "' is not associated to the object");
                    return null;
                }

                Property property = pSet.PropertyByName(propertyName);
                if (property == null)
                {
                    Log.Instance.Warning("The Property '" + propertyName + "' was not found");
                    return null;
                }

                // The returned property is discarded; the return value only reports that the
                // lookups succeeded.
                SetPropertyValue(property, propertyValue);
            }
            catch (Exception e2) { Log.Instance.Exception(e2); }

            return obj;
        }
    }
}
