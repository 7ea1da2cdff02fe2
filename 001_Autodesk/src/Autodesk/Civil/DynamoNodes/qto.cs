/*
 * Builds a quantity take-off report for the active Civil 3D drawing from a Dynamo node, returns it
 * as a dictionary and also writes it as indented JSON. GetQTOReport first tries to switch every
 * corridor to one code set style. It then has QTOUtility generate the corridor QTO XML, copies
 * that XML into the working folder and parses it into one record per pay item and WBS value.
 * Records for TIN volume surface cut and fill, described from the pay item CSV, are appended, and
 * the corridors' earlier style names are then restored. Property set values read through
 * GetObjectPropertyByName supply each record's WBS and the keys of its partial quantities.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DynamoNodes;
using Autodesk.Aec.DatabaseServices;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Newtonsoft.Json;
using Autodesk.DesignScript.Runtime;
using AcApp = Autodesk.AutoCAD.ApplicationServices;
using AcNodes = Autodesk.AutoCAD.DynamoNodes;
using CivilApp = Autodesk.Civil.ApplicationServices;
using CivilDB = Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.DynamoNodes
{
    /// <summary>
    /// Static helpers behind one Dynamo node; the class itself is hidden from the Dynamo library
    /// and only GetQTOReport is exposed.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    static public class QTO
    {
        /// <summary>
        /// Returned by GetObjectPropertyByName when the property exists but holds no value. It is
        /// also used as the WBS when a corridor object yields none, and callers treat it like an
        /// empty value when choosing a partial key.
        /// </summary>
        private const string UNKNOWN = "*UNKNOWN*";

        /// <summary>
        /// The returned dictionary has one key, "Rec", whose list holds corridor records followed
        /// by TIN volume surface records, each with ID, Description, Total, Unit, WBS and Partials.
        /// cutCode and fillCode are prefixes of pay item IDs that decide whether a surface
        /// contributes its cut or its fill volume.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        static public Dictionary<string, object> GetQTOReport(
            string workingFolder,
            string codeSetStyle,
            string propertySetName,
            string propertyWBS,
            string propertyName,
            string cutCode,
            string fillCode)
        {
            var ret = new Dictionary<string, object>();

            // A null or empty folder falls back to the user's temp path, so both the XML copy and
            // the JSON land there.
            if (string.IsNullOrEmpty(workingFolder))
            {
                Consulting.Log.Instance.Info("The working folder will be %temp%");
                workingFolder = Path.GetTempPath();
            }

            // CreateDirectory also creates missing parent folders, so a nested path works on first
            // use.
            if (!Directory.Exists(workingFolder))
            {
                Directory.CreateDirectory(workingFolder);
                Consulting.Log.Instance.Info("The working folder has been created");
            }

            var export = true;

            var adoc = AcNodes.Document.Current.AcDocument;
            var cdoc = CivilApp.CivilApplication.ActiveDocument;

            // Named after the drawing: a document "Road.dwg" gives "Road_QTO.JSON", beside the
            // "Road.XML" copy made by GetDetailedReport.
            var jsonFile = Path.Combine(workingFolder, Path.GetFileNameWithoutExtension(adoc.Name) + "_QTO.JSON");

            // Runs before the XML is generated so the report sees the corridors with the requested
            // code set style; the returned map of corridor name to prior style is what
            // ResetCorridorsCodeSetStyles uses to undo it.
            var corridorCodeSetStyles = CaptureCorridorCodeSetStyle(adoc, cdoc, codeSetStyle);
            Consulting.Log.Instance.Info("Corridor Code Set Styles have been acquired");

            string xmlDetailedReport = GetDetailedReport(adoc, cdoc, export, workingFolder); // this routine already copies the report to a custom working folder
            Consulting.Log.Instance.Info("The QTO XML is ready");

            // get the detailed report from the corridors
            var qtoCorridors = GetXMLQuantities(adoc, propertySetName, propertyName, propertyWBS, workingFolder);
            Consulting.Log.Instance.Info("Extracted quantities from XML");

            // get the volume surface (mesh) cut and fill
            int tinCount = 0;
            // Surface records are appended after the corridor records in the same list, so
            // corridor pay items come first in the output.
            foreach (var item in GetTINVolumeSurfaceCutFill(adoc, cdoc, propertySetName, propertyName, propertyWBS, cutCode, fillCode))
            {
                qtoCorridors.Add(item);
                tinCount++;
            }
            if (tinCount > 0)
            {
                Consulting.Log.Instance.Info($"{tinCount} Tin Volume Surfaces have been processed");
            }

            // Restores the captured style names; it is reached only after both extraction steps
            // have returned.
            ResetCorridorsCodeSetStyles(adoc, cdoc, corridorCodeSetStyles);
            Consulting.Log.Instance.Info("Corridor Code Set Styles have been reset");

            ret.Add("Rec", qtoCorridors);

            // create the JSON report too for 'free' download
            var jsonReport = JsonConvert.SerializeObject(ret, Newtonsoft.Json.Formatting.Indented);
            // Passing false for append overwrites any JSON left from an earlier run.
            using (var writer = new StreamWriter(jsonFile, false))
            {
                writer.Write(jsonReport);
            }
            Consulting.Log.Instance.Info("JSON report has been written to " + jsonFile);

            return ret;
        }

        // integrates the sum of partial cut and fill volumes
        static private IList<object> GetXMLQuantities(
            AcApp.Document adoc, 
            string propertySetName, 
            string propertyName, 
            string propertyWBS,
            string folder)
        {
            var ret = new List<object>();
            var wbsReported = new List<string>();

            var reportName = Path.GetFileNameWithoutExtension(adoc.Name);
            var reportFile = Path.Combine(folder, reportName + ".XML");

            // A missing copy, for example after a failed or skipped export, returns no corridor
            // records instead of throwing.
            if (!File.Exists(reportFile))
            {
                Consulting.Log.Instance.Error($"The file '{reportFile}' could not be found");
                return ret;
            }

            var xmlReport = new XmlDocument();
            var txtReport = File.ReadAllText(reportFile, System.Text.Encoding.UTF8);

            xmlReport.LoadXml(txtReport);

            // declare some namespaces to resolve the xPath queries afterwards
            var nsmgr = new XmlNamespaceManager(xmlReport.NameTable);
            // Prefixes used in the XPath queries below; the URIs must match the namespaces in the
            // generated report, or the queries select nothing.
            nsmgr.AddNamespace("txl", "http://www.transxml.net/schema/txl/0.3");
            nsmgr.AddNamespace("x", "http://www.transxml.net/schema/dp/0.3");
            nsmgr.AddNamespace("r", "http://www.transxml.net/schema/ref/0.3");
            nsmgr.AddNamespace("gml", "http://www.opengis.net/gml");
            nsmgr.AddNamespace("c", "Civil3D.QTO.Computation");

            // Objects referenced by handle are opened inside this one transaction for the whole
            // parse.
            using (var trx = new DocumentContext(adoc))
            {
                // Only the first pay item group under the root element is read.
                var nmPayItemGroup = xmlReport.DocumentElement.SelectNodes("./x:group/x:DesignProjectPayItemGroup", nsmgr)[0];

                // Each item is one pay item; its ID, description and unit come from the
                // ReferencePayItem node and are shared by every record built for it.
                foreach (XmlNode item in nmPayItemGroup.SelectNodes("x:item", nsmgr))
                {
                    double total = 0;
                    var refPayItem = item.SelectNodes("x:DesignProjectPayItem/x:referencePayItem/r:ReferencePayItem", nsmgr)[0];
                    var id = refPayItem.SelectNodes("r:referencePayItemID", nsmgr)[0].InnerText;
                    var description = refPayItem.SelectNodes("gml:description", nsmgr)[0].InnerText;
                    var unit = refPayItem.SelectNodes("r:unit/txl:UnitOfMeasure/txl:unitOfMeasureID", nsmgr)[0].InnerText;

                    // building one dict WBS - PartialQuants
                    var wbsPartialQuants = new Dictionary<string, List<Tuple<string, double>>>();
                    // Created per pay item, so an object that appears in several baseline entries
                    // of the same pay item is looked up once; it is not shared across pay items.
                    var dbCache = new Dictionary<string, Tuple<DBObject, string, string>>();

                    // we need to extract directly from the corridors, because QTO report is failing to display the right WBS, that is the parent corridor instead the actual feature line (subassembly side)
                    foreach (XmlNode baseline in item.SelectNodes("x:DesignProjectPayItem/c:referenceBaseline/c:item", nsmgr))
                    {
                        // Quantities are parsed with the invariant culture so "12.5" reads the
                        // same on any locale, and each is rounded to three decimals before any
                        // summing.
                        double cutFill = Math.Round(Convert.ToDouble(baseline.SelectSingleNode("c:quantity", nsmgr).InnerText, System.Globalization.CultureInfo.InvariantCulture), 3);
                        string remarksId = baseline.SelectSingleNode("c:remarks", nsmgr).InnerText;
                        string handle = baseline.SelectSingleNode("c:AutoCADObjectHandle", nsmgr).InnerText;

                        DBObject obj = null;
                        string propVal = "";
                        string wbs = "";
                        if (!dbCache.ContainsKey(handle))
                        {
                            // The handle text is hexadecimal; "1A3" becomes 419 before it is
                            // resolved to an object id in this database.
                            var h = new Handle(Convert.ToInt64(handle, 16));
                            var oid = trx.Database.GetObjectId(false, h, 0);
                            obj = trx.Transaction.GetObject(oid, OpenMode.ForRead);

                            propVal = GetObjectPropertyByName(trx.Transaction, obj, propertySetName, propertyName);
                            // A missing property set or property (null) or an empty value
                            // (UNKNOWN) falls back to the object's name; if the object is not a
                            // Civil entity the cast throws and the handle string is used instead.
                            if (string.IsNullOrEmpty(propVal) || propVal == UNKNOWN)
                            {
                                try
                                {
                                    propVal = ((CivilDB.Entity)obj).Name;
                                }
                                catch
                                {
                                    propVal = handle;
                                }
                            }

                            // null here means the property set or property is missing, and such
                            // objects are grouped under UNKNOWN.
                            wbs = GetObjectPropertyByName(trx.Transaction, obj, propertySetName, propertyWBS) ?? UNKNOWN;
                            dbCache.Add(handle, Tuple.Create(obj, propVal, wbs));
                        }
                        else
                        {
                            (obj, propVal, wbs) = dbCache[handle];
                        }
                        // Pairs of property value and rounded quantity are collected per WBS
                        // value.
                        wbsPartialQuants.SetDefault(wbs, () => new List<Tuple<string, double>>()).Add(Tuple.Create(propVal, cutFill));
                    }

                    // Each WBS value becomes its own record for this pay item, so one pay item can
                    // produce several records.
                    foreach (string wbsKey in wbsPartialQuants.Keys)
                    {
                        var byPropValue = new Dictionary<string, List<double>>(); // quantities for every code (CL, EE, DA, etc.)
                        foreach (var t in wbsPartialQuants[wbsKey])
                        {
                            byPropValue.SetDefault(t.Item1, () => new List<double>()).Add(t.Item2);
                        }

                        var partials = new Dictionary<string, double>();
                        // If byPropValue holds CL [1.235, 2.0] and EE [0.5], partials are CL 3.235
                        // and EE 0.5, and Total becomes 3.735.
                        foreach (string propValueKey in byPropValue.Keys)
                        {
                            partials.Add(propValueKey, Math.Round(byPropValue[propValueKey].Sum(), 3));
                        }
                        // Total is the rounded sum of the already rounded partials, so it agrees
                        // with the partials as reported.
                        total = Math.Round(partials.Values.Sum(), 3);

                        // Partials is wrapped in a one-element list, the same shape
                        // GetTINVolumeSurfaceCutFill gives its records.
                        var detailedReport =
                            new Dictionary<string, object>
                            {
                                { "ID", id },
                                { "Description", description },
                                { "Total", total },
                                { "Unit", unit },
                                { "WBS", wbsKey },
                                {
                                    "Partials",
                                    new List<object>
                                    {
                                        partials
                                    }
                                }
                            };

                        ret.Add(detailedReport);
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Returns the named property of the named property set attached to obj as a string. null
        /// means the set is not used by the object or lacks the property; UNKNOWN means the
        /// property exists but its value is null. Each of these cases logs an error.
        /// </summary>
        static private string GetObjectPropertyByName(
            Transaction t, 
            DBObject obj, 
            string propertySetName,
            string propertyName)
        {
            var psDefinitionId = ObjectId.Null;

            // The first definition whose name matches exactly, case-sensitive, is chosen.
            foreach (ObjectId oid in PropertyDataServices.GetPropertySetDefinitionsUsed(obj)) {
                var psDefinition = t.GetObject(oid, OpenMode.ForRead) as Autodesk.Aec.PropertyData.DatabaseServices.PropertySetDefinition;
                if (psDefinition.Name == propertySetName)
                {
                    psDefinitionId = oid;
                    break;
                }
            }
                    
            if (psDefinitionId == ObjectId.Null) {
                Consulting.Log.Instance.Error($"The object '{obj.Handle}' does not have a property set '{propertySetName}'");
                return null;
            }

            var psId = PropertyDataServices.GetPropertySet(obj, psDefinitionId);
            var ps = t.GetObject(psId, OpenMode.ForRead) as Autodesk.Aec.PropertyData.DatabaseServices.PropertySet;

            var propId = ps.PropertyNameToId(propertyName);
            // PropertyNameToId gives a negative id for a name the set does not contain.
            if (propId < 0) {
                Consulting.Log.Instance.Error($"The object '{obj.Handle}' does not have a property '{propertyName}'");
                return null;
            }

            var ret = ps.GetAt(propId);
            if (ret == null)
            {
                Consulting.Log.Instance.Error($"The object '{obj.Handle}' does not have a property '{propertyName}'");
                return UNKNOWN;
            }
            
            // Non-string values such as numbers are turned into text with Convert.ToString, which
            // uses the current culture.
            return Convert.ToString(ret);
        }

        /// <summary>
        /// Asks QTOUtility for a fresh corridor XML report and copies it into folder as the drawing
        /// name plus ".XML". The target path is returned whether or not generation succeeded, so
        /// GetXMLQuantities may then read an older copy already at that path, or find none.
        /// </summary>
        static private string GetDetailedReport(AcApp.Document adoc, CivilApp.CivilDocument cdoc, bool export = true, string folder = "")
        {
            var reportName = Path.GetFileNameWithoutExtension(adoc.Name);

            var ret = "";

            using (var trx = new DocumentContext(adoc))
            {
                // Default options: a corridor report with no extent limit, all pay items and no
                // alignment lookup.
                var qtoDetail = CreateQTODetail("", false, 0, false, false);
                ret = Path.Combine(folder, reportName + ".XML");

                var resultFile = "";
                var warnings = new string[0];

                var success = false;
                // With export false nothing is generated and only the warning below is logged.
                if (export)
                {
                    // QTOUtility sets resultFile to the path of the report it wrote; warnings are
                    // not inspected.
                    success = CivilDB.QTOUtility.GenerateXMLReport(qtoDetail, ref resultFile, ref warnings);
                }

                if (success)
                {
                    // copy the file to the destination after QTO is done
                    if (File.Exists(ret)) 
                    {
                        // Any earlier copy is removed before the new report takes its place.
                        File.Delete(ret);
                    }

                    File.Copy(resultFile, ret, true);
                }
                else
                {
                    Consulting.Log.Instance.Warning("Unable to get a fresh QTO XML report");
                }
            }
            return ret;
        }

        /// <summary>
        /// Maps the flags onto a QTOGenerateDetail. extents 1 limits the report to an alignment and
        /// 2 to the view; any other value, including 0, leaves the extent at None.
        /// </summary>
        static private CivilDB.QTOGenerateDetail CreateQTODetail(
            string alignmentName = "",
            bool summary = false,
            int extents = 0, // 0:None 1:Alignment 2:View
            bool onlySelectedPayItems = false,
            bool sheetOnly = false)
        {
            var ret = new CivilDB.QTOGenerateDetail
            {
                ReportExtent = CivilDB.QTOReportExtent.None,
                ReportSheetOnly = false,
                ReportSelectedPayItemsOnly = false,
                ReportType = CivilDB.QTOReportType.Corridor,
            };

            if (summary)
            {
                ret.ReportType = CivilDB.QTOReportType.Summary;
            }

            if (onlySelectedPayItems)
            {
                ret.ReportSelectedPayItemsOnly = true;
            }

            if (sheetOnly)
            {
                ret.ReportSheetOnly = true;
            }

            if (extents == 1)
            {
                ret.ReportExtent = CivilDB.QTOReportExtent.Alignment;
            }
            else if (extents == 2)
            {
                ret.ReportExtent = CivilDB.QTOReportExtent.View;
            }

            // With a name given, the alignment's id and station range are copied in. The loop does
            // not stop at a match, so if several alignments share the name the last one in the
            // collection wins; an unmatched name leaves these fields unset.
            if (!string.IsNullOrEmpty(alignmentName))
            {
                using (var trx = new DocumentContext(AcNodes.Document.Current.AcDocument))
                {
                    foreach (ObjectId id in CivilApp.CivilApplication.ActiveDocument.GetAlignmentIds())
                    {
                        var al = trx.Transaction.GetObject(id, OpenMode.ForRead) as CivilDB.Alignment;
                        if (al.Name == alignmentName)
                        {
                            ret.AlignmentId = id;
                            ret.EndStation = al.EndingStation;
                            ret.StartStation = al.StartingStation;
                        }
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Sets every corridor's code set style to code and returns each corridor's previous style
        /// name keyed by corridor name. If the style does not exist in the drawing, no corridor is
        /// changed and the map is empty.
        /// </summary>
        static private Dictionary<string, string> CaptureCorridorCodeSetStyle(AcApp.Document adoc, CivilApp.CivilDocument cdoc, string code)
        {
            var ret = new Dictionary<string, string>();
            if (!cdoc.Styles.CodeSetStyles.Contains(code))
            {
                Consulting.Log.Instance.Error($"Could not find the Code Set Style '{code}'");
                return ret;
            }

            using (var trx = new DocumentContext(adoc))
            {
                foreach (ObjectId id in cdoc.CorridorCollection)
                {
                    // Opened for write because the style may change; the prior name is recorded
                    // even when it already equals code, so the reset step finds an entry for every
                    // corridor.
                    var corridor = trx.Transaction.GetObject(id, OpenMode.ForWrite) as CivilDB.Corridor;
                    ret.Add(corridor.Name, corridor.CodeSetStyleName);
                    
                    if (corridor.CodeSetStyleName != code)
                    {
                        corridor.CodeSetStyleName = code;
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Puts back the style names recorded by CaptureCorridorCodeSetStyle. A corridor missing
        /// from previous, as with every corridor when the capture found no style, makes the indexer
        /// throw KeyNotFoundException, which is logged, and the loop goes on with that corridor
        /// unchanged.
        /// </summary>
        static private void ResetCorridorsCodeSetStyles(AcApp.Document adoc, CivilApp.CivilDocument cdoc, Dictionary<string, string> previous)
        {
            using (var trx = new DocumentContext(adoc))
            {
                foreach (ObjectId id in cdoc.CorridorCollection)
                {
                    var corridor = trx.Transaction.GetObject(id, OpenMode.ForWrite) as CivilDB.Corridor;
                    var name = corridor.Name;
                    try
                    {
                        if (corridor.CodeSetStyleName != previous[name])
                        {
                            corridor.CodeSetStyleName = previous[name];
                        }
                    }
                    catch (Exception e)
                    {
                        Consulting.Log.Instance.Exception(e);
                    }
                }
            }
        }

        /// <summary>
        /// Builds records for TIN volume surfaces from the pay item IDs assigned to each surface,
        /// taking description and unit from the pay item CSV. Records are keyed by pay item ID
        /// joined with the WBS value; placeholders are created in first-seen order, volumes are
        /// gathered as surfaces are visited, and partials and totals are filled in at the end.
        /// </summary>
        static private List<object> GetTINVolumeSurfaceCutFill(
            AcApp.Document adoc, 
            CivilApp.CivilDocument cdoc,
            string propertySetName,
            string propertyName,
            string propertyWBS,
            string cutCode,
            string fillCode)
        {
            var ret = new List<object>();

            var csv = CivilDB.QTOUtility.PayItemFilePath;
            // Each CSV row is split on the commas outside quotes. Column 0 is the pay item ID,
            // column 1 the description and column 2 the unit.
            var payItems = File.ReadAllLines(csv, System.Text.Encoding.UTF8).Select(r => System.Text.RegularExpressions.Regex.Split(r, ",(?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)")).ToList();

            var wbsCutFillData = new Dictionary<string, List<Tuple<string,double>>>();
            var wbsReported = new List<string>();

            using ( var trx = new DocumentContext(adoc))
            {
                // Property values are read for every surface, so surfaces of other types also log
                // errors when they lack the property set.
                foreach (ObjectId id in cdoc.GetSurfaceIds())
                {
                    var obj = trx.Transaction.GetObject(id, OpenMode.ForRead);
                    var propVal = GetObjectPropertyByName(trx.Transaction, obj, propertySetName, propertyName);
                    // wbs stays null when the set or property is missing; it then adds nothing to
                    // the key and appears as null in the record.
                    var wbs = GetObjectPropertyByName(trx.Transaction, obj, propertySetName, propertyWBS);

                    if (string.IsNullOrEmpty(propVal) || propVal == UNKNOWN)
                    {
                        // Empty or UNKNOWN values fall back to the surface name, with no handle
                        // fallback as on the corridor side.
                        propVal = ((CivilDB.Entity)obj).Name;
                    }

                    if (obj is CivilDB.TinVolumeSurface)
                    {
                        var tvs = (CivilDB.TinVolumeSurface)obj;
                        var tvsVolProps = tvs.GetVolumeProperties();

                        foreach (string tvsPayItem in CivilDB.QTOUtility.GetPayItemIds(id))
                        {
                            // Matching is by prefix on the CSV's first column, and only the first
                            // matching row in file order is used, so an ID that is a prefix of a
                            // longer ID can pick up that longer ID's row.
                            var found = payItems.Where(r => r[0].StartsWith(tvsPayItem)).ToList();

                            if (found.Count > 0)
                            {
                                var refPayItem = found[0][0];
                                // Double quotes are stripped from the description, since the split
                                // leaves them around quoted fields.
                                var description = System.Text.RegularExpressions.Regex.Replace(found[0][1], "\"", string.Empty);
                                var unit = found[0][2];

                                // Keys are plain concatenations: pay item "P1" with WBS "W2" gives
                                // "P1W2".
                                var key = refPayItem + wbs;
                                // ret and wbsReported grow together, so index i in both refers to
                                // the same record; the final loop relies on this.
                                if (!wbsReported.Contains(key))
                                {
                                    var detailedReport =
                                        new Dictionary<string, object>
                                        {
                                            { "ID", refPayItem },
                                            { "Description", description },
                                            { "Total", 0 }, // Total = Partials.Sum()
                                            { "Unit", unit },
                                            { "WBS", wbs },
                                            {
                                                "Partials",
                                                new Dictionary<string, double>
                                                {
                                                    // <PROPERTYSET_PROPERTY_VALUE, TINVOLUMESURFACE_QUANTITY>
                                                }
                                            }
                                        };

                                    ret.Add(detailedReport);

                                    wbsReported.Add(key);
                                }

                                // fillCode is tested first, so an ID matching both prefixes counts
                                // as fill, and an empty fillCode matches every ID. An ID matching
                                // neither still keeps its record, which ends with Total 0.
                                if (tvsPayItem.StartsWith(fillCode))
                                {
                                    // The adjusted volume from the surface's volume properties is
                                    // paired with the property value, which becomes the partial
                                    // key.
                                    wbsCutFillData.SetDefault(key, () => new List<Tuple<string, double>>()).Add(Tuple.Create(propVal, tvsVolProps.AdjustedFillVolume));
                                }
                                else if (tvsPayItem.StartsWith(cutCode))
                                {
                                    wbsCutFillData.SetDefault(key, () => new List<Tuple<string, double>>()).Add(Tuple.Create(propVal, tvsVolProps.AdjustedCutVolume));
                                }
                                else
                                {
                                    Consulting.Log.Instance.Error($"The PayItemId '{tvsPayItem}' has no clear type assigned (Cut/Fill)");
                                }
                            }
                            else
                            {
                                Consulting.Log.Instance.Error($"The PayItemId '{tvsPayItem}' was not found");
                            }
                        }
                    }
                }
            }

            // Operations are ordered as they show up in the report. Storing these for later processing was tricky.

            for (var i = 0; i < wbsReported.Count; i++)
            {
                // Each placeholder built above gets its final partials and total here.
                var report = ret[i] as Dictionary<string, object>;
                var partials = new Dictionary<string, double>();
                var total = 0.0;

                if (wbsCutFillData.TryGetValue(wbsReported[i], out var cutFillItems))
                {
                    foreach (var item in cutFillItems)
                    {
                        // Partials are rounded at every addition while Total sums the raw volumes
                        // and rounds once, so they can differ in the last place: fills of 10.0004
                        // and 5.0004 under one value give a partial of 15.0 but a Total of 15.001.
                        partials[item.Item1] = Math.Round((partials.TryGetValue(item.Item1, out var earlier) ? earlier : 0) + item.Item2, 3);
                        total += item.Item2;
                    }
                }

                // Partials becomes a one-element list holding the dictionary, matching the
                // corridor records.
                report["Partials"] = new List<Dictionary<string, double>> { partials };
                report["Total"] = Math.Round(total, 3);
            }

            return ret;
        }
    }
}
