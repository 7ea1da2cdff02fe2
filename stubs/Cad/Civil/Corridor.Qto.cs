// Stand-in for the quantity take-off of Autodesk.Civil.DatabaseServices: the drawing's pay item list
// (id, description, unit), written as the pay item file that the host reads (a row a pay item:
// id,"description",unit); the pay items that a code set style assigns to corridor codes and those
// assigned to an object; a corridor's code set style and the shapes of its applied assemblies; a TIN
// volume surface (base and comparison surfaces, cut and fill factors) whose volumes are worked out
// over the comparison surface's triangles; and the XML export of the corridors' quantities: for each
// pay item, its quantity along each baseline for each subassembly that builds a code it is assigned
// to, by average end areas between the stations where assemblies are applied (a shape's area gives a
// volume, a link's length an area), written to the temporary folder, its path handed back. The
// report's extent and type are held, not applied: every corridor is reported in detail.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Corridor
    {
        public string CodeSetStyleName { get; set; }
    }

    public partial class AppliedAssembly
    {
        public List<CalculatedShape> Shapes { get; } = new List<CalculatedShape>();
    }

    /// <summary>A shape of an applied assembly: its codes, subassembly and boundary (points as on a link).</summary>
    public class CalculatedShape
    {
        public List<string> CorridorCodes { get; } = new List<string>();
        public AppliedSubassembly SubassemblyBelongedTo { get; set; }
        public List<CalculatedPoint> CalculatedPoints { get; } = new List<CalculatedPoint>();

        /// <summary>The area inside the boundary, in the section's offset and elevation.</summary>
        public double Area => Math.Abs(CalculatedPoints.Select((p, i) => (a: p.StationOffsetElevationToBaseline, b: CalculatedPoints[(i + 1) % CalculatedPoints.Count].StationOffsetElevationToBaseline))
            .Sum(s => s.a.Y * s.b.Z - s.b.Y * s.a.Z) / 2);
    }

    /// <summary>A code set style: the pay item ids assigned to each code.</summary>
    public class CodeSetStyle : Styles.StyleBase
    {
        internal readonly Dictionary<string, List<string>> PayItems = new Dictionary<string, List<string>>();
    }

    /// <summary>A drawing's pay items: its list (id, description, unit) and the ids assigned to its objects.</summary>
    internal class PayItemData : DBObject
    {
        internal readonly List<string[]> Items = new List<string[]>();
        internal readonly Dictionary<ObjectId, List<string>> Assigned = new Dictionary<ObjectId, List<string>>();
        internal static PayItemData Of(Database db) => db.Objects.OfType<PayItemData>().FirstOrDefault() ?? (PayItemData)db.Add(new PayItemData(), null);
    }

    /// <summary>A TIN volume surface between a base and a comparison surface.</summary>
    public class TinVolumeSurface : Surface
    {
        public ObjectId BaseSurfaceId { get; set; }
        public ObjectId ComparisonSurfaceId { get; set; }
        public double CutFactor { get; set; } = 1;
        public double FillFactor { get; set; } = 1;

        /// <summary>Over each triangle of the comparison surface wholly above or below the base, the difference to the base
        /// at its corners, linear between them: fill where the comparison is higher, cut where lower, times the factors.</summary>
        public VolumeSurfaceProperties GetVolumeProperties()
        {
            var bottom = (Surface)BaseSurfaceId.Object;
            double cut = 0, fill = 0;
            foreach (Point3d[] t in ((Surface)ComparisonSurfaceId.Object).Triangles)
            {
                double[] d;
                try { d = t.Select(p => p.Z - bottom.GetIntersectionPoint(new Point3d(p.X, p.Y, 1e6), -Vector3d.ZAxis).Z).ToArray(); }
                catch (Autodesk.AutoCAD.Runtime.Exception) { continue; }
                fill += Above(t, d);
                cut += Above(t, d.Select(v => -v).ToArray());
            }
            return new VolumeSurfaceProperties { AdjustedCutVolume = cut * CutFactor, AdjustedFillVolume = fill * FillFactor };
        }

        /// <summary>The volume under the positive part of the difference over the triangle: the triangle is clipped where it is 0.</summary>
        private static double Above(Point3d[] t, double[] d)
        {
            var kept = new List<(double x, double y, double d)>();
            for (int i = 0, j = 1; i < 3; i++, j = (i + 1) % 3)
            {
                if (d[i] >= 0)
                    kept.Add((t[i].X, t[i].Y, d[i]));
                if ((d[i] < 0) != (d[j] < 0))
                {
                    double f = d[i] / (d[i] - d[j]);
                    kept.Add((t[i].X + f * (t[j].X - t[i].X), t[i].Y + f * (t[j].Y - t[i].Y), 0));
                }
            }
            double volume = 0;
            for (int k = 1; k + 1 < kept.Count; k++)
                volume += Math.Abs((kept[k].x - kept[0].x) * (kept[k + 1].y - kept[0].y) - (kept[k].y - kept[0].y) * (kept[k + 1].x - kept[0].x)) / 2 * (kept[0].d + kept[k].d + kept[k + 1].d) / 3;
            return volume;
        }
    }

    public class VolumeSurfaceProperties
    {
        public double AdjustedCutVolume { get; internal set; }
        public double AdjustedFillVolume { get; internal set; }
    }

    public enum QTOReportExtent { None, Alignment, View }
    public enum QTOReportType { Corridor, Summary }

    /// <summary>What a quantity take-off report covers; held as set.</summary>
    public class QTOGenerateDetail
    {
        public QTOReportExtent ReportExtent { get; set; }
        public QTOReportType ReportType { get; set; }
        public bool ReportSheetOnly { get; set; }
        public bool ReportSelectedPayItemsOnly { get; set; }
        public ObjectId AlignmentId { get; set; }
        public double StartStation { get; set; }
        public double EndStation { get; set; }
    }

    public static class QTOUtility
    {
        private static readonly XNamespace Txl = "http://www.transxml.net/schema/txl/0.3", Dp = "http://www.transxml.net/schema/dp/0.3",
            Ref = "http://www.transxml.net/schema/ref/0.3", Gml = "http://www.opengis.net/gml", Qto = "Civil3D.QTO.Computation";

        private static AutoCAD.ApplicationServices.Document Active => AcadApp.DocumentManager.MdiActiveDocument;

        /// <summary>The active drawing's pay item list, written to the temporary folder when asked for.</summary>
        public static string PayItemFilePath
        {
            get
            {
                string path = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Active.Name) + "_PayItems.csv");
                File.WriteAllLines(path, PayItemData.Of(Active.Database).Items.Select(i => i[0] + ",\"" + i[1] + "\"," + i[2]), new System.Text.UTF8Encoding(false));
                return path;
            }
        }

        public static string[] GetPayItemIds(ObjectId id) => PayItemData.Of(id.Database).Assigned.TryGetValue(id, out List<string> ids) ? ids.ToArray() : new string[0];

        /// <summary>Writes the detailed report of the active drawing's corridors; false, with nothing written, when it has none.</summary>
        public static bool GenerateXMLReport(QTOGenerateDetail detail, ref string resultFile, ref string[] warnings)
        {
            Database db = Active.Database;
            var notes = new List<string>();
            var found = new List<(string payItem, string remarks, ObjectId subassembly, double quantity)>();
            List<Corridor> corridors = db.Objects.OfType<Corridor>().ToList();
            if (corridors.Count == 0)
            {
                warnings = new[] { "The drawing has no corridor" };
                return false;
            }
            var codeSets = ApplicationServices.CivilDocument.GetCivilDocument(db).Styles.CodeSetStyles;
            foreach (Corridor corridor in corridors)
            {
                if (!(codeSets.Contains(corridor.CodeSetStyleName ?? "") && codeSets[corridor.CodeSetStyleName].Object is CodeSetStyle style))
                {
                    notes.Add("The code set style of corridor " + corridor.Name + " assigns no pay items");
                    continue;
                }
                foreach (Baseline baseline in corridor.Baselines)
                {
                    List<AppliedAssembly> applied = baseline.AppliedAssemblies.OrderBy(a => a.Station).ToList();
                    string remarks = corridor.Name + ", baseline " + ((Alignment)baseline.AlignmentId.Object).Name + (applied.Count == 0 ? "" : " " + applied[0].Station.ToString(CultureInfo.InvariantCulture) + " to " + applied.Last().Station.ToString(CultureInfo.InvariantCulture));
                    foreach (KeyValuePair<string, List<string>> code in style.PayItems)
                    {
                        double Measure(AppliedAssembly a, ObjectId sub) =>
                            a.Shapes.Where(s => s.SubassemblyBelongedTo.SubassemblyId == sub && s.CorridorCodes.Contains(code.Key)).Sum(s => s.Area)
                            + a.Links.Where(l => l.SubassemblyBelongedTo.SubassemblyId == sub && l.CorridorCodes.Contains(code.Key)).Sum(l => l.CalculatedPoints.Zip(l.CalculatedPoints.Skip(1),
                                (p, q) => new Point2d(p.StationOffsetElevationToBaseline.Y, p.StationOffsetElevationToBaseline.Z).GetDistanceTo(new Point2d(q.StationOffsetElevationToBaseline.Y, q.StationOffsetElevationToBaseline.Z))).Sum());
                        IEnumerable<ObjectId> subs = applied.SelectMany(a => a.Shapes.Where(s => s.CorridorCodes.Contains(code.Key)).Select(s => s.SubassemblyBelongedTo.SubassemblyId)
                            .Concat(a.Links.Where(l => l.CorridorCodes.Contains(code.Key)).Select(l => l.SubassemblyBelongedTo.SubassemblyId))).Distinct().ToList();
                        foreach (ObjectId sub in subs)
                        {
                            double quantity = applied.Zip(applied.Skip(1), (a, b) => (Measure(a, sub) + Measure(b, sub)) / 2 * (b.Station - a.Station)).Sum();
                            found.AddRange(code.Value.Select(item => (item, remarks, sub, quantity)));
                        }
                    }
                }
            }
            List<string[]> items = PayItemData.Of(db).Items;
            notes.AddRange(found.Select(f => f.payItem).Distinct().Where(id => !items.Any(i => i[0] == id)).Select(id => "The pay item " + id + " is not in the pay item list"));
            var report = new XElement(Txl + "TransXML", new XAttribute(XNamespace.Xmlns + "txl", Txl), new XAttribute(XNamespace.Xmlns + "x", Dp),
                new XAttribute(XNamespace.Xmlns + "r", Ref), new XAttribute(XNamespace.Xmlns + "gml", Gml), new XAttribute(XNamespace.Xmlns + "c", Qto),
                new XElement(Dp + "group", new XElement(Dp + "DesignProjectPayItemGroup", items.Where(i => found.Any(f => f.payItem == i[0])).Select(i =>
                    new XElement(Dp + "item", new XElement(Dp + "DesignProjectPayItem",
                        new XElement(Dp + "referencePayItem", new XElement(Ref + "ReferencePayItem",
                            new XElement(Ref + "referencePayItemID", i[0]), new XElement(Gml + "description", i[1]),
                            new XElement(Ref + "unit", new XElement(Txl + "UnitOfMeasure", new XElement(Txl + "unitOfMeasureID", i[2]))))),
                        new XElement(Qto + "referenceBaseline", found.Where(f => f.payItem == i[0]).Select(f => new XElement(Qto + "item",
                            new XElement(Qto + "quantity", f.quantity.ToString("R", CultureInfo.InvariantCulture)), new XElement(Qto + "remarks", f.remarks),
                            new XElement(Qto + "AutoCADObjectHandle", f.subassembly.Handle.ToString()))))))))));
            resultFile = Path.Combine(Path.GetTempPath(), "Detailed_QTOReport.xml");
            report.Save(resultFile);
            warnings = notes.ToArray();
            return true;
        }
    }
}
