/*
 * Wraps a Civil 3D subassembly database object for Dynamo, exposing its side, origin, points,
 * links, shapes and typed parameters, and adds static helpers that find subassemblies in the
 * active document or import new ones. The instance getters each open a context on the current
 * document and upgrade the object to write mode while reading. They wrap each child item and log
 * per-item failures instead of throwing. Catalog import chains GetAtcItemId to locate the .atc
 * file and item id, GetParams to read its parameter definitions grouped by type, and GetEnum to
 * split a long default into its number and enum entries. Both import paths end by pushing every
 * parameter's current value back through SetParameterValueByName.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.ApplicationServices;

using Autodesk.Consulting;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;
using System.IO;
using System.Xml;

namespace Autodesk.Civil.DynamoNodes.CorridorExtensions
{
    [DynamoServices.RegisterForTrace]
    public class Subassembly : CivilObject
    {
        /// <summary>
        /// The `as` cast yields null when the wrapped object is not a Civil subassembly, so every
        /// member below that dereferences it would then throw.
        /// </summary>
        internal Autodesk.Civil.DatabaseServices.Subassembly AcSubassembly => AcObject as Autodesk.Civil.DatabaseServices.Subassembly;

        /// <summary>
        /// Returns null when the subassembly has no side; otherwise the side enum's name as text.
        /// </summary>
        public string Side
        {
            get
            {
                string side = null;
                if (HasSide)
                {
                    using (new DocumentContext(Document.Current.AcDocument))
                    {
                        // The object is raised to write mode around the read and lowered again
                        // right after, the same bracket every collection getter below uses.
                        AcSubassembly.UpgradeOpen();
                        side = AcSubassembly.Side.ToString();
                        AcSubassembly.DowngradeOpen();
                    }
                }

                return side;
            }
        }

        private string Name => AcSubassembly.Name;

        public bool HasSide => AcSubassembly.HasSide;
        public bool HasParent => AcSubassembly.HasParentAssembly;

        public Point Origin => AcSubassembly.Origin.ToPoint();

        /// <summary>
        /// Builds a fresh list of wrappers on every access, so callers that read it repeatedly pay
        /// the full enumeration each time.
        /// </summary>
        public List<SubassemblyPoint> Points
        {
            get
            {
                List<SubassemblyPoint> points = new List<SubassemblyPoint>();

                using (new DocumentContext(Document.Current.AcDocument))
                {
                    AcSubassembly.UpgradeOpen();
                    foreach (Autodesk.Civil.DatabaseServices.Point p in AcSubassembly.Points)
                    {
                        // A point whose wrapper cannot be built is logged and skipped, so the
                        // result can be shorter than the underlying point collection.
                        try
                        {
                            points.Add(new SubassemblyPoint(p));
                        }
                        catch (Exception e)
                        {
                           Log.Instance.Exception(e); 
                        }
                    }

                    AcSubassembly.DowngradeOpen();
                }

                return points;
            }
        }

        /// <summary>
        /// Same pattern as Points: a new list on each read, with links that fail to wrap logged and
        /// left out.
        /// </summary>
        public List<SubassemblyLink> Links
        {
            get
            {
                List<SubassemblyLink> links = new List<SubassemblyLink>();

                using (new DocumentContext(Document.Current.AcDocument))
                {
                    AcSubassembly.UpgradeOpen();
                    foreach (Autodesk.Civil.DatabaseServices.Link l in AcSubassembly.Links)
                    {
                        try
                        {
                            links.Add(new SubassemblyLink(l));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    AcSubassembly.DowngradeOpen();
                }

                return links;
            }
        }

        /// <summary>
        /// Same pattern as Points and Links, applied to the shape collection.
        /// </summary>
        public List<SubassemblyShape> Shapes
        {
            get
            {
                List<SubassemblyShape> shapes = new List<SubassemblyShape>();

                using (new DocumentContext(Document.Current.AcDocument))
                {
                    AcSubassembly.UpgradeOpen();
                    foreach (Autodesk.Civil.DatabaseServices.Shape l in AcSubassembly.Shapes)
                    {
                        try
                        {
                            shapes.Add(new SubassemblyShape(l));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    AcSubassembly.DowngradeOpen();
                }

                return shapes;
            }
        }

        /// <summary>
        /// Collects all four typed parameter collections into one list in a fixed order: all bool,
        /// then double, then long, then string parameters. Each wrapper is given this subassembly,
        /// and unwrappable parameters are logged and skipped.
        /// </summary>
        public List<TkSubassemblyParameter> Parameters
        {
            get
            {
                List<TkSubassemblyParameter> parameters = new List<TkSubassemblyParameter>();

                using (new DocumentContext(Document.Current.AcDocument))
                {
                    AcSubassembly.UpgradeOpen();
                    foreach (Autodesk.Civil.Runtime.ParamBool p in AcSubassembly.ParamsBool)
                    {
                        try
                        {
                            parameters.Add(new TkSubassemblyParameter(p, this));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    foreach (Autodesk.Civil.Runtime.ParamDouble p in AcSubassembly.ParamsDouble)
                    {
                        try
                        {
                            parameters.Add(new TkSubassemblyParameter(p, this));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    foreach (Autodesk.Civil.Runtime.ParamLong p in AcSubassembly.ParamsLong)
                    {
                        try
                        {
                            parameters.Add(new TkSubassemblyParameter(p, this));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    foreach (Autodesk.Civil.Runtime.ParamString p in AcSubassembly.ParamsString)
                    {
                        try
                        {
                            parameters.Add(new TkSubassemblyParameter(p, this));
                        }
                        catch (Exception e)
                        {
                            Log.Instance.Exception(e);
                        }
                    }

                    AcSubassembly.DowngradeOpen();
                }

                return parameters;
            }
        }

        /// <summary>
        /// One entry of a long parameter's enumeration as read from catalog XML: the element name,
        /// its DisplayName attribute and its inner text, which ImportSubassembly later converts to
        /// an integer.
        /// </summary>
        private class EnumItem
        {
            public string Name;
            public string DisplayName;
            public string Value;

            public EnumItem(string name, string display, string value)
            {
                Name = name;
                DisplayName = display;
                Value = value;
            }
        }

        /// <summary>
        /// Wraps an already opened database subassembly; both finders and both import methods pass
        /// false for isDynamoOwned.
        /// </summary>
        internal Subassembly(Autodesk.Civil.DatabaseServices.Subassembly subassembly, bool isDynamoOwned) : base(subassembly, isDynamoOwned)
        {
        }

        /// <summary>
        /// Finds the catalog file and item id for a tool folder. Returns a tuple of the .atc path
        /// and the id with braces removed, or null after logging an error when no .atc file is
        /// found. The id can still be null when the file holds no ItemID element.
        /// </summary>
        internal static Tuple<string, string> GetAtcItemId(string name, string path = "")
        {
            string atc_path = null;
            string itemid = null;
            var install_dir = Environment.GetEnvironmentVariable("AECCCONTENT_DIR");

            // A blank or whitespace path falls back to the Imported Tools folder under the
            // directory named by the AECCCONTENT_DIR environment variable.
            if (string.IsNullOrEmpty(path) || string.IsNullOrWhiteSpace(path))
            {
                path = Path.Combine(install_dir, "Imported Tools");
            }

            // Only immediate subfolders are searched, and the folder name must equal the tool name
            // exactly, case included; within that folder the first .atc file returned by GetFiles
            // is used.
            foreach (DirectoryInfo folder in new DirectoryInfo(path).GetDirectories())
            {
                if (folder.Name == name)
                {
                    foreach (FileInfo file in folder.GetFiles("*.atc"))
                    {
                        atc_path = file.FullName;
                        break;
                    }
                }
            }

            if (atc_path == null)
            {
                Log.Instance.Error($"Load {name} Subassembly first");
                return null;
            }

            XmlDocument all_tools = new XmlDocument();
            all_tools.Load(atc_path);

            // Takes the idValue of the first ItemID inside the first Tool element that has one;
            // braces are stripped, so an id written as {X} comes back as X.
            foreach (XmlElement tool in all_tools.GetElementsByTagName("Tool"))
            {
                foreach (XmlElement item in tool.GetElementsByTagName("ItemID"))
                {
                    itemid = item.GetAttribute("idValue").Replace("{", "").Replace("}", "");
                    break;
                }

                if (itemid != null)
                {
                    break;
                }
            }

            return new Tuple<string, string>(atc_path, itemid);
        }

        /// <summary>
        /// Reads parameter definitions for the tool whose ItemID contains itemid, returning four
        /// lists in the order bool, double, long, string. ImportSubassembly relies on this order
        /// for its indexes 0 to 3. Each entry is a five-item list: element name, TypeInfo,
        /// DisplayName, Description and the raw inner XML used as the default.
        /// </summary>
        internal static List<List<List<string>>> GetParams(string atcpath, string itemid)
        {
            XmlDocument all_tools = new XmlDocument();
            all_tools.Load(atcpath);

            List<List<string>> params_str = new List<List<string>>();
            List<List<string>> params_bool = new List<List<string>>();
            List<List<string>> params_dbl = new List<List<string>>();
            List<List<string>> params_lng = new List<List<string>>();

            foreach (XmlElement tool in all_tools.GetElementsByTagName("Tool"))
            {
                bool found = false;
                foreach (XmlElement item in tool.GetElementsByTagName("ItemID"))
                {
                    // A substring test, so a braced id in the file still matches the brace-free id
                    // produced by GetAtcItemId.
                    if (item.GetAttribute("idValue").Contains(itemid))
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    continue;
                }

                // Only the first Params element of a matching tool is read; every child element of
                // it is one parameter definition.
                var paramsNode = tool.GetElementsByTagName("Params")[0];

                foreach (XmlElement param in paramsNode.ChildNodes)
                {
                    try
                    {
                        var namep = param.Name;

                        var datatype = param.GetAttribute("DataType");
                        var typeinfo = param.GetAttribute("TypeInfo");
                        var displayName = param.GetAttribute("DisplayName");
                        var description = param.GetAttribute("Description");
                        var defaultvalue = param.InnerXml;

                        // The DataType is matched case-insensitively by substring, checked in this
                        // order; "bo" catches bool-like names, and a type matching none of the
                        // four tests is dropped silently.
                        if (datatype.ToLower().Contains("string"))
                        {
                            params_str.Add(new List<string>() { namep, typeinfo, displayName, description, defaultvalue });
                        }
                        else if (datatype.ToLower().Contains("double"))
                        {
                            params_dbl.Add(new List<string>() { namep, typeinfo, displayName, description, defaultvalue });
                        }
                        else if (datatype.ToLower().Contains("long"))
                        {
                            params_lng.Add(new List<string>() { namep, typeinfo, displayName, description, defaultvalue });
                        }
                        else if (datatype.ToLower().Contains("bo"))
                        {
                            params_bool.Add(new List<string>() { namep, typeinfo, displayName, description, defaultvalue });
                        }
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }
                }
            }

            // When no tool matches the id, all four lists come back empty and no parameters are
            // applied.
            return new List<List<List<string>>>() { params_bool, params_dbl, params_lng, params_str };
        }

        /// <summary>
        /// Splits a long parameter's default text at its first '&lt;' into a leading value and an
        /// optional enumeration. Returns a two-item list: the leading text as a string and a List
        /// of EnumItem. For example "2&lt;Enum&gt;&lt;A
        /// DisplayName=\"a\"&gt;0&lt;/A&gt;&lt;/Enum&gt;" gives "2" and one item named A with value
        /// "0". Text without '&lt;' returns whole as the value with an empty item list.
        /// </summary>
        internal static IList<object> GetEnum(string content)
        {
            string contains_enum = default;

            bool is_bool = false;
            string value = "";

            for (int i = 0; i < content.Length; i++)
            {
                if (content[i] == '<')
                {
                    is_bool = true;
                    break;
                }

                value += content[i].ToString();
            }

            contains_enum = value;

            List<EnumItem> enums = new List<EnumItem>();

            // The flag is set only when markup follows the value; the value prefix is cut off so
            // the remainder parses as an XML document whose Enum children become items.
            if (is_bool)
            {
                content = content.Remove(0, contains_enum.Length);

                XmlDocument content_doc = new XmlDocument();

                content_doc.LoadXml(content);
                foreach (XmlElement tool in content_doc.GetElementsByTagName("Enum"))
                {
                    foreach (XmlElement node in tool.ChildNodes)
                    {
                        var enumitem = new EnumItem(node.Name, node.GetAttribute("DisplayName"), node.InnerText);
                        enums.Add(enumitem);
                    }
                }
            }

            return new List<object>() { contains_enum, enums };
        }

        /// <summary>
        /// Returns the text before the first "&lt;Enum&gt;" marker, so
        /// "3&lt;Enum&gt;...&lt;/Enum&gt;" yields "3"; content without the marker is returned
        /// unchanged.
        /// </summary>
        internal static string GetDefaultValue(string content)
        {
            if (content.Contains("<Enum>"))
            {
                var value = content.Split(new string[] { "<Enum>" }, StringSplitOptions.None)[0];
                return value;
            }
            else
            {
                return content;
            }
        }

        /// <summary>
        /// Opens every subassembly of the active Civil document for read and wraps each one; a
        /// document with none returns an empty list.
        /// </summary>
        public static List<Subassembly> GetSubassemblies()
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            var list = new List<Subassembly>();

            using (var docContext = new DocumentContext(Document.Current.AcDocument))
            {
                foreach (ObjectId objId in civilDoc.SubassemblyCollection)
                {
                    var dbObj = docContext.Transaction.GetObject(objId, OpenMode.ForRead);

                    if (dbObj is Autodesk.Civil.DatabaseServices.Subassembly dbSub && dbSub != null)
                        list.Add(new Subassembly(dbSub, false));
                }
            }
            return list;
        }

        /// <summary>
        /// Same as GetSubassemblies but limited to the ids the collection returns for the given
        /// name, so several objects sharing a name all appear.
        /// </summary>
        public static List<Subassembly> GetSubassembliesByName(string name)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            var list = new List<Subassembly>();

            using (var docContext = new DocumentContext(Document.Current.AcDocument))
            {
                foreach (ObjectId objId in civilDoc.SubassemblyCollection.GetSubassemblyIdsByName(name))
                {
                    var dbObj = docContext.Transaction.GetObject(objId, OpenMode.ForRead);

                    if (dbObj is Autodesk.Civil.DatabaseServices.Subassembly dbSub && dbSub != null)
                        list.Add(new Subassembly(dbSub, false));
                }
            }

            return list;
        }

        /// <summary>
        /// Imports a built-in subassembly by tool and class name, renames it and applies database
        /// defaults. A null location becomes the origin. Any exception is logged and null is
        /// returned, as it is when the import yields a null id.
        /// </summary>
        public static Subassembly ImportStockSubassembly(string toolName, string className, string name, [DefaultArgument("null")] Point location)
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;
            Subassembly layout = null;

            if (location == null)
            {
                location = Point.Origin();
            }
            
            using (var docContext = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    ObjectId objid = civilDoc.SubassemblyCollection.ImportStockSubassembly(toolName, className, location.ToPoint3d());

                    if (objid != ObjectId.Null)
                    {
                        Autodesk.Civil.DatabaseServices.Subassembly dbsubass = docContext.Transaction.GetObject(objid, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Subassembly;
                        dbsubass.Name = name;
                        dbsubass.SetDatabaseDefaults(docContext.Database);

                        layout = new Subassembly(dbsubass, false);

                        // Writes each parameter's current value back through the wrapper's
                        // SetValue without rebuild; each call re-reads the whole Parameters list
                        // to find the name.
                        foreach (var p in layout.Parameters)
                        {
                            layout.SetParameterValueByName(p.Name, p.Value);
                        }
                    }

                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return layout;
        }
        /// <summary>
        /// Imports a subassembly from a catalog .atc file, then applies the catalog's parameter
        /// definitions and defaults to it. Returns null when the import fails or throws.
        /// </summary>
        public static Subassembly ImportSubassembly(string toolName, string name, [DefaultArgument("null")] Point location, string path = "")
        {
            CivilDocument civilDoc = CivilApplication.ActiveDocument;

            Subassembly layout = null;

            string atc_path = null;
            string itemId = null;

            var vs = GetAtcItemId(toolName, path);

            if (vs != null)
            {
                atc_path = vs.Item1;
                itemId = vs.Item2;
            }

            // A missing path or id is only logged; execution continues into the import with
            // whatever values were found.
            if (atc_path == null || itemId == null)
            {
                Log.Instance.Error($"Could not find the ATC file and ItemID, Load the '{toolName}' subassembly manually");
            }

            if (location == null)
            {
                location = Point.Origin();
            }

            using (var docContext = new DocumentContext(Document.Current.AcDocument))
            {

                try
                {
                    ObjectId objid = civilDoc.SubassemblyCollection.ImportSubassembly(toolName, atc_path, itemId, location.ToPoint3d());
                    
                    if (objid != ObjectId.Null)
                    {
                        Autodesk.Civil.DatabaseServices.Subassembly dbsubass = docContext.Transaction.GetObject(objid, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Subassembly;
                        dbsubass.Name = name;
                        dbsubass.SetDatabaseDefaults(docContext.Database);

                        // The definitions are re-read from the same .atc file so parameters that
                        // the import left out are added and existing ones take the catalog
                        // default, display name and description.
                        var paranmes = GetParams(atc_path, itemId);

                        for (int i = 0; i < paranmes.Count; i++)
                        {
                            var p_list = paranmes[i];
                            if (i == 0) // bool
                            {
                                foreach (var p in p_list)
                                {
                                    var namep = p[0];
                                    // Looked up by key, the catalog element name that Add and the
                                    // indexer take.
                                    if (!dbsubass.ParamsBool.ToDictionary(x => x.Key).ContainsKey(namep))
                                    {
                                        // Convert.ToBoolean accepts the texts "True" and "False"
                                        // in any letter case and throws on anything else, which
                                        // the outer catch logs.
                                        dbsubass.ParamsBool.Add(namep, Convert.ToBoolean(p[4]));
                                    }
                                    else
                                    {
                                        dbsubass.ParamsBool[namep].Value = Convert.ToBoolean(p[4]);
                                    }
                                    dbsubass.ParamsBool[namep].DisplayName = p[2];
                                    dbsubass.ParamsBool[namep].Description = p[3];
                                }
                            }
                            else if (i == 1) // double
                            {
                                foreach (var p in p_list)
                                {
                                    var namep = p[0];
                                    if (!dbsubass.ParamsDouble.ToDictionary(x => x.Key).ContainsKey(namep))
                                    {
                                        // The invariant culture makes a default such as "0.5"
                                        // parse the same way whatever the machine's locale is.
                                        dbsubass.ParamsDouble.Add(namep, Convert.ToDouble(p[4], System.Globalization.CultureInfo.InvariantCulture));
                                    }
                                    else
                                    {
                                        dbsubass.ParamsDouble[namep].Value = Convert.ToDouble(p[4], System.Globalization.CultureInfo.InvariantCulture);
                                    }

                                    dbsubass.ParamsDouble[namep].DisplayName = p[2];
                                    dbsubass.ParamsDouble[namep].Description = p[3];
                                }
                            }
                            else if (i == 2) // long
                            {
                                foreach (var p in p_list)
                                {
                                    var namep = p[0];
                                    if (!dbsubass.ParamsLong.ToDictionary(x => x.Key).ContainsKey(namep))
                                    {
                                        // The default may carry an enumeration after the number,
                                        // so GetEnum splits it first; for "2<Enum>...</Enum>" the
                                        // parameter is created with value 2.
                                        var enums = GetEnum(p[4]);
                                        var value = dbsubass.ParamsLong.Add(namep, Convert.ToInt32(enums[0]));

                                        // Enum entries are attached only when the parameter is
                                        // newly added; an existing long parameter gets just its
                                        // value updated.
                                        if (enums[1] is List<EnumItem> enum_items)
                                        {
                                            if (enum_items.Count > 0)
                                            {
                                                foreach (var enum_item in enum_items)
                                                {
                                                    value.AddEnumData(enum_item.Name, enum_item.DisplayName,
                                                        Convert.ToInt32(enum_item.Value));
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        var enums_ = GetEnum(p[4]);
                                        dbsubass.ParamsLong[namep].Value = Convert.ToInt32(enums_[0]);
                                    }

                                    dbsubass.ParamsLong[namep].DisplayName = p[2];
                                    dbsubass.ParamsLong[namep].Description = p[3];
                                }
                            }
                            else if (i == 3) // string
                            {
                                foreach (var p in p_list)
                                {
                                    var namep = p[0];
                                    if (!dbsubass.ParamsString.ToDictionary(x => x.Key).ContainsKey(namep))
                                    {
                                        dbsubass.ParamsString.Add(namep, p[4]);
                                    }
                                    else
                                    {
                                        // String defaults are stored as the raw inner XML, so any
                                        // markup inside the element is kept verbatim.
                                        dbsubass.ParamsString[namep].Value = p[4];
                                    }
                                    dbsubass.ParamsString[namep].DisplayName = p[2];
                                    dbsubass.ParamsString[namep].Description = p[3];
                                }
                            }
                        }

                        // The wrapper is built only after all catalog parameters are written, so
                        // its Parameters list includes the added ones.
                        layout = new Subassembly(dbsubass, false);

                        foreach (var p in layout.Parameters)
                        {
                            layout.SetParameterValueByName(p.Name, p.Value);
                        }
                    }

                }
                catch (Exception e)
                {
                    Log.Instance.Exception(e);
                }
            }

            return layout;
        }

        /// <summary>
        /// Looks through Parameters for the first one with a matching name and returns its value.
        /// If reading that value throws, the error is logged and the search goes on. When nothing
        /// matches, the subassembly itself is returned rather than null.
        /// </summary>
        public object GetParameterValueByName(string parameter)
        {
            foreach (var p in Parameters)
            {
                if (p.Name == parameter)
                {
                    try
                    {
                        return p.Value;
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }
                }
            }

            return this;
        }
        /// <summary>
        /// Sets the value on every parameter whose name matches, not just the first, passing
        /// rebuild through to each. Failures are logged per parameter. Returns this subassembly so
        /// calls can be chained.
        /// </summary>
        public Subassembly SetParameterValueByName(string parameter, object value, bool rebuild = false)
        {
            foreach (var p in Parameters)
            {
                if (p.Name == parameter)
                {
                    try
                    {
                        p.SetValue(value, rebuild);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }
                }
            }

            return this;
        }

        public override string ToString()
        {
            return $"Subassembly(Name={Name})";
        }
    }
}
