// Stand-in for Civil 3D's pipe network parts (Autodesk.Civil.DatabaseServices): gravity pipes and
// structures, pressure pipes and fittings. They hold what is set on them; lengths, slopes and
// covers are worked out from their points and sizes, and connections are kept by id.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public enum DomainType { Pipe = 1, Structure = 2 }
    public enum ConnectorPositionType { Start = 0, End = 1 }
    public enum PipeSubEntityType { Straight = 0, Curved = 1, Flex = 2, Segmented = 3 }
    public enum PartType { Undefined = 0, Pipe = 1, Structure = 2, Wire = 3, Channel = 4 }
    public enum SweptShapeType { Undefined = 0, Circular = 1, Egg = 2, Elliptical = 3, Rectangular = 4 }
    public enum BoundingShapeType { Undefined = 0, Cylinder = 1, Box = 2, Sphere = 3 }
    public enum PartContextType { Undefined = 0, StructInnerDiameter = 1, StructInnerLength = 2, StructInnerHeight = 3 }

    /// <summary>A part of a network: its name, network, part family and size, material and description, on an optional reference surface and alignment.</summary>
    public class Part : Entity
    {
        public override string Name { get; set; }
        public ObjectId NetworkId { get; set; }
        public string NetworkName => (NetworkId.IsNull ? null : NetworkId.GetObject(OpenMode.ForRead) as Network)?.Name;
        public ObjectId PartFamilyId { get; set; }
        public ObjectId PartSizeId { get; set; }
        public string PartSizeName { get; set; }
        public string PartDescription { get; set; }
        public string PartSubType { get; set; }
        public string Material { get; set; }
        public double WallThickness { get; set; }
        public ObjectId RefSurfaceId { get; set; }
        public ObjectId RefAlignmentId { get; set; }
        public string RefSurfaceName => (RefSurfaceId.IsNull ? null : RefSurfaceId.GetObject(OpenMode.ForRead) as Surface)?.Name;
        public string RefAlignmentName => (RefAlignmentId.IsNull ? null : RefAlignmentId.GetObject(OpenMode.ForRead) as Alignment)?.Name;
        public Solid3d Solid3dBody { get; set; } = new Solid3d();

        public void SwapPartFamilyAndSize(ObjectId partFamilyId, ObjectId partSizeId)
        {
            PartFamilyId = partFamilyId;
            PartSizeId = partSizeId;
            PartSizeName = (partSizeId.GetObject(OpenMode.ForRead) as Styles.PartSize)?.Name;
        }
    }

    /// <summary>A gravity pipe from its start point to its end point (centre line), between its structures.</summary>
    public class Pipe : Part
    {
        public new Point3d StartPoint { get; set; }
        public new Point3d EndPoint { get; set; }
        public PartType PartType => PartType.Pipe;
        public PipeSubEntityType SubEntityType { get; set; }
        public CircularArc2d Curve2d { get; set; }
        public double Radius { get; set; }
        public SweptShapeType CrossSectionalShape { get; set; } = SweptShapeType.Circular;
        public double InnerDiameterOrWidth { get; set; }
        public double InnerHeight { get; set; }
        public double OuterDiameterOrWidth => InnerDiameterOrWidth + 2 * WallThickness;
        public double OuterHeight => InnerHeight + 2 * WallThickness;
        public ObjectId StartStructureId { get; set; }
        public ObjectId EndStructureId { get; set; }
        public double StartStation { get; set; }
        public double EndStation { get; set; }
        public double StartOffset { get; set; }
        public double EndOffset { get; set; }
        public double MinimumCover { get; set; }
        public double MaximumCover { get; set; }
        public double CoverOfStartPoint { get; set; }
        public double CoverOfEndpoint { get; set; }
        public double HydraulicGradeLineUp { get; set; }
        public double HydraulicGradeLineDown { get; set; }

        public double Length2DCenterToCenter => Math.Sqrt(Math.Pow(EndPoint.X - StartPoint.X, 2) + Math.Pow(EndPoint.Y - StartPoint.Y, 2));
        public double Length3DCenterToCenter => StartPoint.DistanceTo(EndPoint);
        public double Length2DToInsideEdge => Math.Max(0, Length2DCenterToCenter - Inside(StartStructureId) - Inside(EndStructureId));
        public double Length3DToInsideEdge => Length2DCenterToCenter == 0 ? 0 : Length2DToInsideEdge * Length3DCenterToCenter / Length2DCenterToCenter;
        public double Slope => Length2DCenterToCenter == 0 ? 0 : (EndPoint.Z - StartPoint.Z) / Length2DCenterToCenter;

        /// <summary>The inner size asked for; the part family's sizes are not kept here, so the closest size is the size asked for.</summary>
        public void ResizeByInnerDiameterOrWidth(double newSize, bool useClosestSize)
        {
            // useClosestSize is ignored here, so the inner size is always the value passed in; in
            // Civil 3D the pipe is resized to a size from its part family.
            InnerDiameterOrWidth = newSize;
            if (CrossSectionalShape == SweptShapeType.Circular)
                InnerHeight = newSize;
        }
        private static double Inside(ObjectId structure) => structure.IsNull ? 0 : ((Structure)structure.GetObject(OpenMode.ForRead)).InnerDiameterOrWidth / 2;

        /// <summary>
        /// applyRules is ignored in this stub, so no design rules run on connecting; in Civil 3D,
        /// passing true applies the network's rules.
        /// </summary>
        public void ConnectToStructure(ConnectorPositionType partConnectorType, ObjectId structureId, bool applyRules)
        {
            if (partConnectorType == ConnectorPositionType.Start) StartStructureId = structureId; else EndStructureId = structureId;
            ((Structure)structureId.GetObject(OpenMode.ForWrite)).Connect(ObjectId);
        }

        /// <summary>Joins this pipe's end to the other pipe's end with a new structure of the family and size at the point they share.</summary>
        public void ConnectToPipe(ConnectorPositionType partConnectorType, ObjectId pipeId, ConnectorPositionType connectorType, ObjectId structureFamilyId, ObjectId structureSizeId, out ObjectId newStructureId, bool applyRules, bool checkOverlap)
        {
            // applyRules and checkOverlap are ignored here, unlike Civil 3D, which applies rules
            // and checks overlap when they are true.
            var other = (Pipe)pipeId.GetObject(OpenMode.ForWrite);
            var structure = new Structure { NetworkId = NetworkId, Location = partConnectorType == ConnectorPositionType.Start ? StartPoint : EndPoint };
            structure.SwapPartFamilyAndSize(structureFamilyId, structureSizeId);
            newStructureId = ((BlockTableRecord)OwnerId.GetObject(OpenMode.ForWrite)).AppendEntity(structure);
            ConnectToStructure(partConnectorType, newStructureId, applyRules);
            other.ConnectToStructure(connectorType, newStructureId, applyRules);
        }
    }

    /// <summary>A structure at its location; its connected pipes are kept by id.</summary>
    public class Structure : Part
    {
        private readonly List<ObjectId> pipes = new List<ObjectId>();
        internal void Connect(ObjectId pipe) { if (!pipes.Contains(pipe)) pipes.Add(pipe); }

        public PartType PartType => PartType.Structure;
        public BoundingShapeType BoundingShape { get; set; } = BoundingShapeType.Cylinder;
        public Point3d Location { get; set; }
        public new Point3d StartPoint => Location;
        public new Point3d EndPoint => new Point3d(Location.X, Location.Y, SumpElevation);
        public double Rotation { get; set; }
        public double RimElevation { get; set; }
        public double SumpDepth { get; set; }
        public double SumpElevation { get; set; }
        public double RimToSumpHeight { get => RimElevation - SumpElevation; set => SumpElevation = RimElevation - value; }
        public double Station { get; set; }
        public double Offset { get; set; }
        public string Cover { get; set; }
        public double Height => RimToSumpHeight;
        public double Length { get; set; }
        public double InnerLength { get; set; }
        public double DiameterOrWidth => InnerDiameterOrWidth + 2 * WallThickness;
        public double InnerDiameterOrWidth { get; set; }
        public double FloorThickness { get; set; }
        public double ConeHeight { get; set; }
        public string Frame { get; set; }
        public double FrameHeight { get; set; }
        public double FrameDiameter { get; set; }
        public string Grate { get; set; }
        public double BarrelPipeClearance { get; set; }
        public bool AutomaticRimSurfaceAdjustment { get; set; }
        public double SurfaceAdjustmentValue { get; set; }
        public double PipeUpperTopDepth { get; set; }
        public double PipeLowestBottomDepth { get; set; }
        public int ConnectedPipesCount => pipes.Count;
        public ObjectId get_ConnectedPipe(int connectorIndex) => pipes[connectorIndex];
        public string[] GetConnectedPipeNames() => pipes.Select(p => ((Pipe)p.GetObject(OpenMode.ForRead)).Name).ToArray();
    }

    public class PressurePart : Part
    {
        public virtual Solid3d Get3dBody() => Solid3dBody;
    }

    public class PressurePipe : PressurePart
    {
        public new Point3d StartPoint { get; set; }
        public new Point3d EndPoint { get; set; }
        public ObjectId StartPartId { get; set; }
        public ObjectId EndPartId { get; set; }
        public double InnerDiameter { get; set; }
        public double OuterDiameter => InnerDiameter + 2 * WallThickness;
        public double Slope => Math.Sqrt(Math.Pow(EndPoint.X - StartPoint.X, 2) + Math.Pow(EndPoint.Y - StartPoint.Y, 2)) is double l && l > 0 ? (EndPoint.Z - StartPoint.Z) / l : 0;

        /// <summary>The points where a bent pipe's centre line turns between its ends.</summary>
        internal List<Point3d> Bends { get; } = new List<Point3d>();

        /// <summary>The body swept along the centre line, of the outer diameter.</summary>
        public override Solid3d Get3dBody()
        {
            var body = new Solid3d { Radius = OuterDiameter / 2 };
            body.Path.Add(StartPoint);
            body.Path.AddRange(Bends);
            body.Path.Add(EndPoint);
            return body;
        }
    }

    public class PressureFitting : PressurePart
    {
        public Point3d Location { get; set; }
    }

    /// <summary>A value of a part size's data record.</summary>
    public class PartDataField
    {
        public PartContextType Context { get; set; }
        public object Value { get; set; }
    }

    public class PartDataRecord
    {
        internal readonly List<PartDataField> Fields = new List<PartDataField>();
        public PartDataField GetDataFieldBy(PartContextType context) => Fields.FirstOrDefault(f => f.Context == context)
            ?? throw new ArgumentException("No data field " + context);
    }

    public enum PressureFittingPlanViewType { Simplified = 0, Detailed = 1 }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PressureFittingPlanOption
    {
        public PressureFittingPlanViewType ViewOptions { get; set; }
    }

    public class PressureFittingStyle : StyleBase
    {
        public PressureFittingPlanOption PlanOption { get; } = new PressureFittingPlanOption();
    }
}
