// Stand-in for the annotation and layout objects of Autodesk.AutoCAD.DatabaseServices that the
// node library reads and makes (hatches, multi-line and single-line text, attributes,
// multileaders, linetypes, layouts, viewports): they hold what is set on them; a hatch keeps its
// loops, a multileader its leader lines and attributes. Nothing is drawn.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class MText : Entity
    {
        public string Contents { get; set; } = "";
        public Point3d Location { get; set; }
        public double TextHeight { get; set; } = 2.5;
        public double Rotation { get; set; }
        /// <summary>
        /// The extents here are a zero-size box at the insertion point. In AutoCAD, an MText's
        /// geometric extents enclose its text.
        /// </summary>
        public override Extents3d GeometricExtents => new Extents3d(Location, Location);
        public bool BackgroundFill { get; set; }
        public bool UseBackgroundColor { get; set; }
        public Colors.Color BackgroundFillColor { get; set; }
        /// <summary>
        /// Empty in this stub, so nothing is taken from the database. AutoCAD sets the current
        /// database's default layer, color, linetype and similar settings on the entity.
        /// </summary>
        public void SetDatabaseDefaults() { }
        /// <summary>Rich text is kept as it is given.</summary>
        public void SetContentsRtf(string rtfString) => Contents = rtfString;
    }

    public class DBText : Entity
    {
        public string TextString { get; set; } = "";
        public Point3d Position { get; set; }
        public double Height { get; set; } = 2.5;
        public double Rotation { get; set; }
    }

    public class AttributeDefinition : DBText
    {
        public string Tag { get; set; } = "";
        public bool Constant { get; set; }
    }

    public class AttributeReference : DBText
    {
        public string Tag { get; set; } = "";

        /// <summary>Takes the definition's tag and text, its position moved by the block's transformation.</summary>
        public void SetAttributeFromBlock(AttributeDefinition attributeDefinition, Matrix3d blockTransform)
        {
            Tag = attributeDefinition.Tag;
            TextString = attributeDefinition.TextString;
            Position = attributeDefinition.Position.TransformBy(blockTransform);
            // Height and rotation are copied unchanged, and only the position goes through the
            // block's transformation. AutoCAD applies the whole transformation, so a rotated or
            // scaled block also turns or scales the attribute text.
            Height = attributeDefinition.Height;
            Rotation = attributeDefinition.Rotation;
        }
    }

    public class LinetypeTableRecord : SymbolTableRecord { }

    public enum HatchPatternType { UserDefined = 0, PreDefined = 1, CustomDefined = 2 }

    [Flags]
    public enum HatchLoopTypes { Default = 0, External = 1, Polyline = 2, Derived = 4, Textbox = 8, Outermost = 16 }

    public class BulgeVertex
    {
        public BulgeVertex(Point2d vertex, double bulge) { Vertex = vertex; Bulge = bulge; }
        public Point2d Vertex { get; }
        public double Bulge { get; }
    }

    public class BulgeVertexCollection : List<BulgeVertex> { }

    public class Curve2dCollection : List<Curve2d> { }

    public class HatchLoop
    {
        public HatchLoop(HatchLoopTypes loopType) { LoopType = loopType; }
        public HatchLoopTypes LoopType { get; }
        public bool IsPolyline => Polyline.Count > 0;
        public BulgeVertexCollection Polyline { get; } = new BulgeVertexCollection();
        public Curve2dCollection Curves { get; } = new Curve2dCollection();
    }

    public class Hatch : Entity
    {
        private readonly List<HatchLoop> loops = new List<HatchLoop>();
        public string PatternName { get; private set; } = "SOLID";
        public HatchPatternType PatternType { get; private set; } = HatchPatternType.PreDefined;
        public double PatternScale { get; set; } = 1;
        public double PatternAngle { get; set; }
        public int NumberOfLoops => loops.Count;
        public HatchLoop GetLoopAt(int loopIndex) => loops[loopIndex];
        public void RemoveLoopAt(int loopIndex) => loops.RemoveAt(loopIndex);
        public void SetHatchPattern(HatchPatternType patternType, string patternName) { PatternType = patternType; PatternName = patternName; }

        /// <summary>A polyline loop: its vertices with the bulges of the segments they start.</summary>
        public void AppendLoop(HatchLoopTypes loopType, Point2dCollection vertices, DoubleCollection bulges)
        {
            var loop = new HatchLoop(loopType | HatchLoopTypes.Polyline);
            for (int i = 0; i < vertices.Count; i++)
                loop.Polyline.Add(new BulgeVertex(vertices[i], i < bulges.Count ? bulges[i] : 0));
            loops.Add(loop);
        }

        /// <summary>
        /// Empty in this stub, so no pattern lines or solid fill are computed. In AutoCAD this
        /// evaluates the hatch from its loops and pattern.
        /// </summary>
        public void EvaluateHatch(bool underEstimateNumLines) { }
        public void Draw() { }
    }

    public enum ContentType { NoneContent = 0, BlockContent = 1, MTextContent = 2, ToleranceContent = 3 }

    public enum BlockConnectionType { ConnectExtents = 0, ConnectBase = 1 }

    /// <summary>A multileader: its content (text or block with attributes) and its leaders, each a list of lines of vertices.</summary>
    public class MLeader : Entity
    {
        private readonly List<List<List<Point3d>>> leaders = new List<List<List<Point3d>>>();
        private readonly Dictionary<ObjectId, AttributeReference> attributes = new Dictionary<ObjectId, AttributeReference>();

        public ContentType ContentType { get; set; }
        public MText MText { get; set; }
        public Point3d TextLocation { get => MText?.Location ?? default(Point3d); set { if (MText != null) MText.Location = value; } }
        public ObjectId BlockContentId { get; set; }
        public Point3d BlockPosition { get; set; }
        public BlockConnectionType BlockConnectionType { get; set; }
        /// <summary>
        /// Empty here. AutoCAD applies the current database's default layer, color and other
        /// settings to the multileader.
        /// </summary>
        public void SetDatabaseDefaults() { }

        /// <summary>A new leader; its index.</summary>
        public int AddLeader()
        {
            leaders.Add(new List<List<Point3d>>());
            return leaders.Count - 1;
        }

        public void RemoveLeader(int leaderIndex) => leaders[leaderIndex] = null;

        /// <summary>A new line on the leader; its index among all leader lines.</summary>
        public int AddLeaderLine(int leaderIndex)
        {
            leaders[leaderIndex].Add(new List<Point3d>());
            return leaders.Where(l => l != null).Sum(l => l.Count) - 1;
        }

        /// <summary>A new leader with a line from the point; the line's index.</summary>
        public int AddLeaderLine(Point3d point)
        {
            int line = AddLeaderLine(AddLeader());
            Line(line).Add(point);
            return line;
        }

        private List<Point3d> Line(int index) => leaders.Where(l => l != null).SelectMany(l => l).ElementAt(index);
        public void AddFirstVertex(int leaderLineIndex, Point3d point) => Line(leaderLineIndex).Insert(0, point);
        public void SetFirstVertex(int leaderLineIndex, Point3d point) { var l = Line(leaderLineIndex); if (l.Count == 0) l.Add(point); else l[0] = point; }
        public void SetLastVertex(int leaderLineIndex, Point3d point) { var l = Line(leaderLineIndex); if (l.Count < 2) l.Add(point); else l[l.Count - 1] = point; }
        public Vector3d Dogleg { get; private set; }
        /// <summary>
        /// The leader index is ignored, and one dogleg vector is kept for the whole multileader.
        /// AutoCAD sets the dogleg of the leader given by the index.
        /// </summary>
        public void SetDogleg(int leaderIndex, Vector3d vector) => Dogleg = vector;
        public void SetBlockAttribute(ObjectId attdefId, AttributeReference att) => attributes[attdefId] = att;
        public AttributeReference GetBlockAttribute(ObjectId attdefId) => attributes.TryGetValue(attdefId, out AttributeReference a) ? a : null;
        internal IEnumerable<List<Point3d>> LeaderLines => leaders.Where(l => l != null).SelectMany(l => l);
        internal IEnumerable<AttributeReference> Attributes => attributes.Values;
    }

    /// <summary>A layout: its plot settings, set through the validator or copied from other settings.</summary>
    public class Layout : PlotSettings
    {
        public Layout() : base(false) { }
        private string layoutName;

        /// <summary>The layout's name: "Model" keeps its own, and no two layouts of a drawing share one (whatever the case).</summary>
        public string LayoutName
        {
            get => layoutName;
            set
            {
                if (Database != null && layoutName == "Model")
                    throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "eInvalidInput: the layout Model cannot be renamed");
                if (Database != null && Database.OwnedBy(OwnerId.Object).OfType<Layout>().Any(l => l != this && string.Equals(l.LayoutName, value, StringComparison.OrdinalIgnoreCase)))
                    throw new Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName, "eDuplicateRecordName: " + value);
                layoutName = value;
            }
        }
        public ObjectId BlockTableRecordId { get; set; }
        public Extents2d PlotPaperMargins { get; set; }
        public ObjectIdCollection GetViewports() => new ObjectIdCollection(Database.OwnedBy(BlockTableRecordId.Object).OfType<Viewport>().Select(v => v.ObjectId).ToArray());
    }

    public class Viewport : Entity
    {
        public int Number { get; set; }
        public Point3d CenterPoint { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        public Point2d ViewCenter { get; set; }
        public Point3d ViewTarget { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewHeight { get; set; } = 1;
        public double TwistAngle { get; set; }
        public double CustomScale { get => ViewHeight == 0 ? 0 : Height / ViewHeight; set => ViewHeight = value == 0 ? ViewHeight : Height / value; }
        public double LensLength { get; set; } = 50;
        public double FrontClipDistance { get; set; }
        public double Elevation { get; set; }
        public bool PerspectiveOn { get; set; }
        public bool NonRectClipOn { get; set; }
        public ObjectId NonRectClipEntityId { get; set; }
        public override Extents3d GeometricExtents => new Extents3d(CenterPoint - new Vector3d(Width / 2, Height / 2, 0), CenterPoint + new Vector3d(Width / 2, Height / 2, 0));
    }

    public struct Extents2d
    {
        public Extents2d(double minX, double minY, double maxX, double maxY) { MinPoint = new Point2d(minX, minY); MaxPoint = new Point2d(maxX, maxY); }
        public Extents2d(Point2d min, Point2d max) { MinPoint = min; MaxPoint = max; }
        public Point2d MinPoint { get; }
        public Point2d MaxPoint { get; }
    }

    public struct Extents3d
    {
        public Extents3d(Point3d min, Point3d max) { MinPoint = min; MaxPoint = max; }
        public Point3d MinPoint { get; }
        public Point3d MaxPoint { get; }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum PlotPaperUnit { Inches = 0, Millimeters = 1, Pixels = 2 }
    public enum PlotRotation { Degrees000 = 0, Degrees090 = 1, Degrees180 = 2, Degrees270 = 3 }
    public enum PlotType { Display = 0, Extents = 1, Limits = 2, View = 3, Window = 4, Layout = 5 }

    public struct CustomScale
    {
        public CustomScale(double numerator, double denominator) { Numerator = numerator; Denominator = denominator; }
        public double Numerator { get; }
        public double Denominator { get; }
    }

    /// <summary>Plot settings: what the validator set on them.</summary>
    public class PlotSettings : DBObject
    {
        public PlotSettings(bool modelType) { ModelType = modelType; }
        public bool ModelType { get; }
        public string PlotConfigurationName { get; internal set; }
        public string CanonicalMediaName { get; internal set; }
        public string CurrentStyleSheet { get; internal set; }
        public CustomScale CustomPrintScale { get; internal set; }
        public bool PlotCentered { get; internal set; }
        public Point2d PlotOrigin { get; internal set; }
        public PlotPaperUnit PlotPaperUnits { get; internal set; }
        public PlotRotation PlotRotation { get; internal set; }
        public PlotType PlotType { get; internal set; }
        public string PlotViewName { get; internal set; }
        public Extents2d PlotWindowArea { get; internal set; }

        public void CopyFrom(PlotSettings other)
        {
            PlotConfigurationName = other.PlotConfigurationName; CanonicalMediaName = other.CanonicalMediaName; CurrentStyleSheet = other.CurrentStyleSheet;
            CustomPrintScale = other.CustomPrintScale; PlotCentered = other.PlotCentered; PlotOrigin = other.PlotOrigin; PlotPaperUnits = other.PlotPaperUnits;
            PlotRotation = other.PlotRotation; PlotType = other.PlotType; PlotViewName = other.PlotViewName; PlotWindowArea = other.PlotWindowArea;
        }
    }

    /// <summary>The layouts of the working drawing: the current one is the model's until another is named.</summary>
    public class LayoutManager
    {
        public static LayoutManager Current { get; } = new LayoutManager();
        /// <summary>
        /// Setting this only stores the string: no layout is looked up or made active. In AutoCAD,
        /// setting the current layout switches the drawing to that layout.
        /// </summary>
        public string CurrentLayout { get; set; } = "Model";
        public ObjectId GetLayoutId(string name) => ((DBDictionary)HostApplicationServices.WorkingDatabase.LayoutDictionaryId.Object).GetAt(name);
    }

    /// <summary>A named plot style of the drawing: an entry of its plot style name dictionary.</summary>
    public class PlaceHolder : DBObject
    {
        internal string Name { get; set; }
    }

    /// <summary>
    /// Sets plot settings. The host's plot devices with their paper sizes (canonical media names)
    /// and its plot style tables are the host program's data file Data/Plotters.json; a device,
    /// paper size or table that it does not list is refused.
    /// </summary>
    public class PlotSettingsValidator
    {
        public static PlotSettingsValidator Current { get; } = new PlotSettingsValidator();
        private static Newtonsoft.Json.Linq.JObject plotters;
        private static Newtonsoft.Json.Linq.JObject Plotters => plotters ?? (plotters = Newtonsoft.Json.Linq.JObject.Parse(System.IO.File.ReadAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Plotters.json"))));
        private static IEnumerable<string> Devices => ((Newtonsoft.Json.Linq.JObject)Plotters["devices"]).Properties().Select(p => p.Name);
        private static IEnumerable<string> StyleTables => Plotters["plotStyleTables"].Values<string>();
        private static IEnumerable<string> Media(string device) => device == null ? Enumerable.Empty<string>() : Plotters["devices"][device].Values<string>();
        private static string Known(IEnumerable<string> names, string name) => names.Contains(name) ? name : throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "eInvalidInput: " + name);

        private static System.Collections.Specialized.StringCollection List(IEnumerable<string> names)
        {
            var list = new System.Collections.Specialized.StringCollection();
            list.AddRange(names.ToArray());
            return list;
        }

        public System.Collections.Specialized.StringCollection GetPlotDeviceList() => List(Devices);
        public System.Collections.Specialized.StringCollection GetPlotStyleSheetList() => List(StyleTables);
        public System.Collections.Specialized.StringCollection GetCanonicalMediaNameList(PlotSettings plotSet) => List(Media(plotSet.PlotConfigurationName));
        public void SetDefaultPlotConfig(PlotSettings plotSet) { plotSet.PlotConfigurationName = "None"; plotSet.PlotType = plotSet.ModelType ? PlotType.Display : PlotType.Layout; }
        public void SetPlotConfigurationName(PlotSettings plotSet, string plotDeviceName, string mediaName)
        {
            Known(Devices, plotDeviceName);
            plotSet.CanonicalMediaName = mediaName == null ? null : Known(Media(plotDeviceName), mediaName);
            plotSet.PlotConfigurationName = plotDeviceName;
        }
        public void SetCanonicalMediaName(PlotSettings plotSet, string mediaName) => plotSet.CanonicalMediaName = Known(Media(plotSet.PlotConfigurationName), mediaName);
        public void SetCurrentStyleSheet(PlotSettings plotSet, string styleSheetName) => plotSet.CurrentStyleSheet = Known(StyleTables, styleSheetName);
        public void SetCustomPrintScale(PlotSettings plotSet, CustomScale scale) => plotSet.CustomPrintScale = scale;
        public void SetPlotCentered(PlotSettings plotSet, bool isCentered) => plotSet.PlotCentered = isCentered;
        public void SetPlotOrigin(PlotSettings plotSet, Point2d origin) => plotSet.PlotOrigin = origin;
        public void SetPlotPaperUnits(PlotSettings plotSet, PlotPaperUnit paperUnits) => plotSet.PlotPaperUnits = paperUnits;
        public void SetPlotRotation(PlotSettings plotSet, PlotRotation plotRotation) => plotSet.PlotRotation = plotRotation;
        public void SetPlotType(PlotSettings plotSet, PlotType plotType) => plotSet.PlotType = plotType;
        public void SetPlotViewName(PlotSettings plotSet, string viewName) => plotSet.PlotViewName = viewName;
        public void SetPlotWindowArea(PlotSettings plotSet, Extents2d window) => plotSet.PlotWindowArea = window;
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DataType { Unknown = 0, Long = 1, Double = 2, String = 4, Date = 8, Point = 16, Point3d = 32, ObjectId = 64, Buffer = 128, ResultBuffer = 256, General = 512 }
    public enum UnitType { Unitless = 0, Distance = 1, Angle = 2, Area = 4, Volume = 8 }
    public enum ParseOption { ParseOptionNone = 0, SetDefaultFormat = 1, PreserveMtextFormat = 2 }
    public enum LineWeight
    {
        LineWeight000 = 0, LineWeight005 = 5, LineWeight009 = 9, LineWeight013 = 13, LineWeight015 = 15, LineWeight018 = 18, LineWeight020 = 20, LineWeight025 = 25,
        LineWeight030 = 30, LineWeight035 = 35, LineWeight040 = 40, LineWeight050 = 50, LineWeight053 = 53, LineWeight060 = 60, LineWeight070 = 70, LineWeight080 = 80,
        LineWeight090 = 90, LineWeight100 = 100, LineWeight106 = 106, LineWeight120 = 120, LineWeight140 = 140, LineWeight158 = 158, LineWeight200 = 200, LineWeight211 = 211,
        ByLineWeightDefault = -3, ByBlock = -2, ByLayer = -1
    }
    public enum GridLineStyle { Single = 1, Double = 2 }

    public struct DataTypeParameter
    {
        public DataTypeParameter(DataType dataType, UnitType unitType) { DataType = dataType; UnitType = unitType; }
        public DataType DataType { get; }
        public UnitType UnitType { get; }
    }

    public class CellBorder
    {
        public Colors.Color Color { get; set; }
        public bool IsVisible { get; set; } = true;
        public double DoubleLineSpacing { get; set; }
        public double Margin { get; set; }
        public LineWeight LineWeight { get; set; } = LineWeight.ByBlock;
        public GridLineStyle LineStyle { get; set; } = GridLineStyle.Single;
        public ObjectId Linetype { get; set; }
    }

    public class CellBorders
    {
        public CellBorder Top { get; } = new CellBorder();
        public CellBorder Bottom { get; } = new CellBorder();
        public CellBorder Left { get; } = new CellBorder();
        public CellBorder Right { get; } = new CellBorder();
    }

    public class LinetypeTable : SymbolTable { }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>A block placed at a position: its record, and the transformation from the block's space.</summary>
    public class BlockReference : Entity
    {
        public BlockReference(Point3d position, ObjectId blockTableRecord) { Position = position; BlockTableRecord = blockTableRecord; }
        public Point3d Position { get; set; }
        public ObjectId BlockTableRecord { get; set; }
        public double Rotation { get; set; }
        public double Scale { get; set; } = 1;
        /// <summary>
        /// This stub's transformation uses one uniform Scale and a rotation about world Z through
        /// the position. AutoCAD's block transformation also takes the reference's three separate
        /// scale factors and its normal.
        /// </summary>
        public Matrix3d BlockTransform => Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Scaling(Scale, Point3d.Origin);
    }
}
