/*
 * Builds a Navisworks exchange document for the current drawing and writes it out as XML. The
 * factory methods fill the serializable exchange object inside the wrapper with the drawing's
 * name, the path the host application finds for it, and a unit. They then put the given views,
 * sorted into view folders, under a single viewpoints element. WriteToXML serializes that inner
 * object, so whatever a factory places under Internalexchange is exactly what reaches the file.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Settings;
using Autodesk.DesignScript.Runtime;
using Collaboration.Navisworks.Xsd;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Autodesk.AutoCAD.DynamoApp.Services;

namespace Collaboration.Navisworks
{
    public class Exchange
    {
        /// <summary>
        /// This serializable root is what WriteToXML passes to XmlSerializer; the wrapper itself is
        /// never serialized.
        /// </summary>
        internal exchange Internalexchange { get; set; }

        [XmlAttribute("noNamespaceSchemaLocation", Namespace = "http://www.w3.org/2001/XMLSchema-instance")]
        public string attr = "http://download.autodesk.com/us/navisworks/schemas/nw-exchange-12.0.xsd";

        internal Exchange()
        {
        }

        /// <summary>
        /// Takes a mixed list and keeps only View and Viewfolder objects, in input order, as direct
        /// children of viewpoints; any other object is dropped. Units are fixed to metres here,
        /// unlike ByViews, which reads them from the Civil document.
        /// </summary>
        private static Exchange ByParameters2(object[] items)
        {
            var hApp = HostApplicationServices.Current;

            var path = string.Empty;
            // If FindFile throws, the error is swallowed and filepath is written as an empty
            // string.
            try
            {
                path = hApp.FindFile(Document.Current.AcDocument.Name, Document.Current.AcDocument.Database, FindFileHint.Default);
            }
            catch
            {
            }

            // unitsSpecified must be true, because XmlSerializer writes an optional value like
            // units only when its Specified flag is set.
            var exchange = new Exchange
            {
                Internalexchange = new exchange
                {
                    filename = Document.Current.AcDocument.Name,
                    filepath = path,
                    units = modelunitsType.m,
                    unitsSpecified = true
                }
            };

            var itms = new List<object>();
            foreach (var item in items)
            {
                switch (item)
                {
                    case View v:
                        itms.Add(v.Internalview);
                        break;
                    case Viewfolder f:
                        itms.Add(f.Internalviewfolder);
                        break;
                }
            }

            var viewpoints = new viewpoints {Items = itms.ToArray()};

            exchange.Internalexchange.Items = new object[] {viewpoints};

            return exchange;
        }

        /// <summary>
        /// Sorts views by ViewType into a fixed folder tree. Stations gets position-target views,
        /// and Sections holds "Civil3D Sections" for plane and box section views and "Other
        /// Sections" for Plane and Box views. Views of any other type are left out, and order
        /// inside each folder follows the input list.
        /// </summary>
        public static Exchange ByViews(List<View> views)
        {
            var hApp = HostApplicationServices.Current;

            var path = string.Empty;
            try
            {
                path = hApp.FindFile(Document.Current.AcDocument.Name, Document.Current.AcDocument.Database, FindFileHint.Default);
            }
            catch
            {
            }

            // Meters is only the starting value; it is replaced by the Civil document's drawing
            // unit, and any unit other than meters is written as feet.
            var drawingUnits = DrawingUnitType.Meters;
            var doc = Document.Current.AcDocument;
            // The Civil document settings are read inside a DocumentContext for the active
            // drawing, which is disposed as soon as the unit has been read.
            using (new DocumentContext(doc))
            {
                var civilDoc = CivilDocument.GetCivilDocument(doc.Database);
                drawingUnits = civilDoc.Settings.DrawingSettings.UnitZoneSettings.DrawingUnits;
            }

            var exchange = new Exchange
            {
                Internalexchange = new exchange
                {
                    filename = Document.Current.AcDocument.Name, filepath = path,
                    units = drawingUnits == DrawingUnitType.Meters
                        ? modelunitsType.m
                        : modelunitsType.ft,
                    unitsSpecified = true
                }
            };

            var stationsFolder = Viewfolder.ByName("Stations");
            var positionTargetViews = new List<object>();

            var sectionsFolder = Viewfolder.ByName("Sections");
            var civil3DFolder = Viewfolder.ByName("Civil3D Sections");
            var civil3DViews = new List<object>();
            var otherFolder = Viewfolder.ByName("Other Sections");
            var otherViews = new List<object>();

            foreach (var view in views)
            {
                switch (view.ViewType)
                {
                    case ViewType.PositionTarget:
                        positionTargetViews.Add(view.Internalview);
                        break;
                    case ViewType.SectionViewPlane:
                        civil3DViews.Add(view.Internalview);
                        break;
                    case ViewType.SectionViewBox:
                        civil3DViews.Add(view.Internalview);
                        break;
                    case ViewType.Plane:
                        otherViews.Add(view.Internalview);
                        break;
                    case ViewType.Box:
                        otherViews.Add(view.Internalview);
                        break;
                }
            }

            // Items are assigned straight onto the inner folders rather than through
            // Viewfolder.AddItems. As a result, these folders' ListItems stay empty and no name or
            // guid replacement takes place.
            stationsFolder.Internalviewfolder.Items = positionTargetViews.ToArray();
            civil3DFolder.Internalviewfolder.Items = civil3DViews.ToArray();
            otherFolder.Internalviewfolder.Items = otherViews.ToArray();
            sectionsFolder.Internalviewfolder.Items = new object[] {civil3DFolder.Internalviewfolder, otherFolder.Internalviewfolder};

            // Stations is written before Sections, and all four folders are emitted even when they
            // end up empty.
            var viewpoints = new viewpoints {Items = new object[] {stationsFolder.Internalviewfolder, sectionsFolder.Internalviewfolder}};

            exchange.Internalexchange.Items = new object[] {viewpoints};

            return exchange;
        }

        /// <summary>
        /// Serializes Internalexchange with an xsi prefix, reparses the text into an XmlDocument
        /// and saves that to path, replacing any file already there. It then returns the same text.
        /// Serializer, parse and I/O errors are not caught here and reach the caller.
        /// </summary>
        public static string WriteToXML(Exchange exchange, string path)
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");

            XmlSerializer serializer = new XmlSerializer(typeof(exchange));
            var str = "";
            using (StringWriter textWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter))
                {
                    serializer.Serialize(xmlWriter, exchange.Internalexchange, ns);
                    str = textWriter.ToString();
                    var xmlDocument = new XmlDocument();
                    xmlDocument.LoadXml(str);
                    xmlDocument.Save(path);
                }
            }

            return str;
        }
    }
}
