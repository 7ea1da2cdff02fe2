// Stand-in for Civil 3D's style collections (Autodesk.Civil.DatabaseServices.Styles): the
// drawing's styles, grouped as the host groups them; each collection holds the styles of one
// kind, by name, as objects of the drawing (empty until styles are added).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    /// <summary>
    /// Models the drawing's styles as a tree of groups with dotted paths starting at "Styles": each
    /// group property appends its name to its parent's path, and each collection property builds a
    /// collection for that path. A collection looks up the drawing object holding its path and adds
    /// one if none is found, so the new collection made on every property read still sees styles
    /// added through earlier reads. Its styles are the style objects that holder owns. Add returns
    /// the existing style when the name is taken, otherwise it builds one through Make, which the
    /// point, profile data band and profile label set collections replace.
    /// </summary>
    public class StyleBase : DBObject
    {
        public string Name { get; set; }
    }

    /// <summary>The styles of one collection: the style objects owned by the collection's holder in the drawing.</summary>
    public class StyleCollectionBase : IEnumerable<ObjectId>
    {
        private readonly DBObject holder;

        internal StyleCollectionBase(Database database, string path)
        {
            holder = database.Objects.OfType<StyleHolder>().FirstOrDefault(h => h.Path == path) ?? database.Add(new StyleHolder { Path = path }, null);
        }

        private IEnumerable<StyleBase> Styles => holder.Database.OwnedBy(holder).OfType<StyleBase>();
        public int Count => Styles.Count();
        public bool Contains(string name) => Styles.Any(s => s.Name == name);
        public ObjectId this[int index] => Styles.ElementAt(index).ObjectId;
        public ObjectId this[string name] => Styles.FirstOrDefault(s => s.Name == name)?.ObjectId
            ?? throw new System.ArgumentException("No style " + name);
        public ObjectId Add(string name) { if (Contains(name)) return this[name]; StyleBase style = Make(); style.Name = name; return holder.Database.Add(style, holder).ObjectId; }

        /// <summary>Makes a style of the collection's kind.</summary>
        internal System.Func<StyleBase> Make = () => new StyleBase();
        public IEnumerator<ObjectId> GetEnumerator() => Styles.Select(s => s.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    internal class StyleHolder : DBObject
    {
        internal string Path;
    }

    /// <summary>A group of style collections (or of further groups) under its path.</summary>
    public abstract class StylesGroup
    {
        internal Database Database;
        internal string Path;
        internal StyleCollectionBase Collection(string name) => new StyleCollectionBase(Database, Path + "." + name);
        internal T Group<T>(string name) where T : StylesGroup, new() => new T { Database = Database, Path = Path + "." + name };
    }

    public class StylesRoot : StylesGroup
    {
        internal static StylesRoot Of(Database database) => new StylesRoot { Database = database, Path = "Styles" };
        public StyleCollectionBase AlignmentStyles => Collection("AlignmentStyles");
        public StyleCollectionBase AssemblyStyles => Collection("AssemblyStyles");
        public BandStylesRoot BandStyles => Group<BandStylesRoot>("BandStyles");
        public StyleCollectionBase BuildingSiteStyles => Collection("BuildingSiteStyles");
        public StyleCollectionBase CantViewStyles => Collection("CantViewStyles");
        public StyleCollectionBase CatchmentStyles => Collection("CatchmentStyles");
        public StyleCollectionBase CodeSetStyles => Collection("CodeSetStyles");
        public StyleCollectionBase CorridorStyles => Collection("CorridorStyles");
        public StyleCollectionBase FeatureLineStyles => Collection("FeatureLineStyles");
        public StyleCollectionBase GetPressureAppurtenanceStyles() => Collection("GetPressureAppurtenanceStyles");
        public StyleCollectionBase GetPressureFittingStyles() => Collection("GetPressureFittingStyles");
        public StyleCollectionBase GetPressurePipeStyles() => Collection("GetPressurePipeStyles");
        public StyleCollectionBase GradingCriteriaSets => Collection("GradingCriteriaSets");
        public StyleCollectionBase GradingStyles => Collection("GradingStyles");
        public StyleCollectionBase GroupPlotStyles => Collection("GroupPlotStyles");
        public StyleCollectionBase InterferenceStyles => Collection("InterferenceStyles");
        public StyleCollectionBase IntersectionStyles => Collection("IntersectionStyles");
        public LabelSetStylesRoot LabelSetStyles => Group<LabelSetStylesRoot>("LabelSetStyles");
        public LabelStylesRoot LabelStyles => Group<LabelStylesRoot>("LabelStyles");
        public StyleCollectionBase LinkStyles => Collection("LinkStyles");
        public StyleCollectionBase MarkerStyles => Collection("MarkerStyles");
        public StyleCollectionBase MassHaulLineStyles => Collection("MassHaulLineStyles");
        public StyleCollectionBase MassHaulViewStyles => Collection("MassHaulViewStyles");
        public StyleCollectionBase MatchLineStyles => Collection("MatchLineStyles");
        public StyleCollectionBase ParcelStyles => Collection("ParcelStyles");
        public StyleCollectionBase PipeRuleSetStyles => Collection("PipeRuleSetStyles");
        public StyleCollectionBase PartsListSet => Collection("PartsListSet");
        public StyleCollectionBase PipeStyles => Collection("PipeStyles");
        public StyleCollectionBase PointCloudStyles => Collection("PointCloudStyles");
        public StyleCollectionBase PointStyles => new StyleCollectionBase(Database, Path + ".PointStyles") { Make = () => new PointStyle() };
        public ProfileStyleCollection ProfileStyles => new ProfileStyleCollection(Database, Path + ".ProfileStyles");
        public ProfileViewBandSetStyleCollection ProfileViewBandSetStyles => new ProfileViewBandSetStyleCollection(Database, Path + ".ProfileViewBandSetStyles");
        public ProfileViewStyleCollection ProfileViewStyles => new ProfileViewStyleCollection(Database, Path + ".ProfileViewStyles");
        public StyleCollectionBase ProjectionStyles => Collection("ProjectionStyles");
        public StyleCollectionBase SampleLineStyles => Collection("SampleLineStyles");
        public StyleCollectionBase SectionStyles => Collection("SectionStyles");
        public StyleCollectionBase SectionViewBandSetStyles => Collection("SectionViewBandSetStyles");
        public StyleCollectionBase SectionViewStyles => Collection("SectionViewStyles");
        public StyleCollectionBase ShapeStyles => Collection("ShapeStyles");
        public StyleCollectionBase SheetStyles => Collection("SheetStyles");
        public StyleCollectionBase SlopePatternStyles => Collection("SlopePatternStyles");
        public StyleCollectionBase StructureRuleSetStyles => Collection("StructureRuleSetStyles");
        public StyleCollectionBase StructureStyles => Collection("StructureStyles");
        public StyleCollectionBase SuperelevationViewStyles => Collection("SuperelevationViewStyles");
        public StyleCollectionBase SurfaceStyles => Collection("SurfaceStyles");
        public StyleCollectionBase SurveyFigureStyles => Collection("SurveyFigureStyles");
        public StyleCollectionBase SurveyNetworkStyles => Collection("SurveyNetworkStyles");
        public TableStylesRoot TableStyles => Group<TableStylesRoot>("TableStyles");
        public StyleCollectionBase ViewFrameStyles => Collection("ViewFrameStyles");
    }

    public class AlignmentLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase CantCriticalPointsLabelStyles => Collection("CantCriticalPointsLabelStyles");
        public StyleCollectionBase CurveLabelStyles => Collection("CurveLabelStyles");
        public StyleCollectionBase DesignSpeedLabelStyles => Collection("DesignSpeedLabelStyles");
        public StyleCollectionBase GeometryPointLabelStyles => Collection("GeometryPointLabelStyles");
        public StyleCollectionBase LineLabelStyles => Collection("LineLabelStyles");
        public StyleCollectionBase MajorStationLabelStyles => Collection("MajorStationLabelStyles");
        public StyleCollectionBase MinorStationLabelStyles => Collection("MinorStationLabelStyles");
        public StyleCollectionBase PointOfIntersectionLabelStyles => Collection("PointOfIntersectionLabelStyles");
        public StyleCollectionBase SpiralLabelStyles => Collection("SpiralLabelStyles");
        public StyleCollectionBase StationEquationLabelStyles => Collection("StationEquationLabelStyles");
        public StyleCollectionBase StationOffsetLabelStyles => Collection("StationOffsetLabelStyles");
        public StyleCollectionBase SuperelevationCriticalPointsLabelStyles => Collection("SuperelevationCriticalPointsLabelStyles");
        public StyleCollectionBase TangentIntersectionLabelStyles => Collection("TangentIntersectionLabelStyles");
        public StyleCollectionBase VerticalGeometryPointLabelStyles => Collection("VerticalGeometryPointLabelStyles");
    }

    public class BandStylesRoot : StylesGroup
    {
        public StyleCollectionBase ProfileViewHorizontalGeometryBandStyles => Collection("ProfileViewHorizontalGeometryBandStyles");
        public StyleCollectionBase ProfileViewPipeNetworkBandStyles => Collection("ProfileViewPipeNetworkBandStyles");
        public StyleCollectionBase ProfileViewProfileDataBandStyles => new StyleCollectionBase(Database, Path + ".ProfileViewProfileDataBandStyles") { Make = () => new ProfileDataBandStyle() };
        public StyleCollectionBase ProfileViewSectionalDataBandStyles => Collection("ProfileViewSectionalDataBandStyles");
        public StyleCollectionBase ProfileViewSuperElevationBandStyles => Collection("ProfileViewSuperElevationBandStyles");
        public StyleCollectionBase ProfileViewVerticalGeometryBandStyles => Collection("ProfileViewVerticalGeometryBandStyles");
        public StyleCollectionBase SectionViewSectionDataBandStyles => Collection("SectionViewSectionDataBandStyles");
        public StyleCollectionBase SectionViewSegmentsBandStyles => Collection("SectionViewSegmentsBandStyles");
    }

    public class CatchmentLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase AreaLabelStyles => Collection("AreaLabelStyles");
        public StyleCollectionBase FlowSegmentLabelStyles => Collection("FlowSegmentLabelStyles");
    }

    public class IntersectionLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LocationLabelStyles => Collection("LocationLabelStyles");
    }

    public class LabelSetStylesRoot : StylesGroup
    {
        public StyleCollectionBase AlignmentLabelSetStyles => Collection("AlignmentLabelSetStyles");
        public LabelSetStyleCollection ProfileLabelSetStyles => new LabelSetStyleCollection(Database, Path + ".ProfileLabelSetStyles") { Make = () => new ProfileLabelSetStyle() };
        public StyleCollectionBase SectionLabelSetStyles => Collection("SectionLabelSetStyles");
    }

    public class LabelStylesRoot : StylesGroup
    {
        public AlignmentLabelStylesRoot AlignmentLabelStyles => Group<AlignmentLabelStylesRoot>("AlignmentLabelStyles");
        public CatchmentLabelStylesRoot CatchmentLabelStyles => Group<CatchmentLabelStylesRoot>("CatchmentLabelStyles");
        public StyleCollectionBase GeneralCurveLabelStyles => Collection("GeneralCurveLabelStyles");
        public StyleCollectionBase GeneralLineLabelStyles => Collection("GeneralLineLabelStyles");
        public StyleCollectionBase GeneralLinkLabelStyles => Collection("GeneralLinkLabelStyles");
        public StyleCollectionBase GeneralMarkerLabelStyles => Collection("GeneralMarkerLabelStyles");
        public StyleCollectionBase GeneralNoteLabelStyles => Collection("GeneralNoteLabelStyles");
        public StyleCollectionBase GeneralShapeLabelStyles => Collection("GeneralShapeLabelStyles");
        public PressureAppurtenanceLabelStylesRoot GetPressureAppurtenanceLabelStyles() => Group<PressureAppurtenanceLabelStylesRoot>("GetPressureAppurtenanceLabelStyles");
        public PressureFittingLabelStylesRoot GetPressureFittingLabelStyles() => Group<PressureFittingLabelStylesRoot>("GetPressureFittingLabelStyles");
        public PressurePipeLabelStylesRoot GetPressurePipeLabelStyles() => Group<PressurePipeLabelStylesRoot>("GetPressurePipeLabelStyles");
        public SurveyLabelStylesRoot GetSurveyLabelStyles() => Group<SurveyLabelStylesRoot>("GetSurveyLabelStyles");
        public IntersectionLabelStylesRoot IntersectionLabelStyles => Group<IntersectionLabelStylesRoot>("IntersectionLabelStyles");
        public MatchLineLabelStylesRoot MatchLineLabelStyles => Group<MatchLineLabelStylesRoot>("MatchLineLabelStyles");
        public ParcelLabelStylesRoot ParcelLabelStyles => Group<ParcelLabelStylesRoot>("ParcelLabelStyles");
        public PipeLabelStylesRoot PipeLabelStyles => Group<PipeLabelStylesRoot>("PipeLabelStyles");
        public PointLabelStylesRoot PointLabelStyles => Group<PointLabelStylesRoot>("PointLabelStyles");
        public ProfileLabelStylesRoot ProfileLabelStyles => Group<ProfileLabelStylesRoot>("ProfileLabelStyles");
        public ProfileViewLabelStylesRoot ProfileViewLabelStyles => Group<ProfileViewLabelStylesRoot>("ProfileViewLabelStyles");
        public ProjectionLabelStylesRoot ProjectionLabelStyles => Group<ProjectionLabelStylesRoot>("ProjectionLabelStyles");
        public SampleLineLabelStylesRoot SampleLineLabelStyles => Group<SampleLineLabelStylesRoot>("SampleLineLabelStyles");
        public SectionLabelStylesRoot SectionLabelStyles => Group<SectionLabelStylesRoot>("SectionLabelStyles");
        public SectionViewLabelStylesRoot SectionViewLabelStyles => Group<SectionViewLabelStylesRoot>("SectionViewLabelStyles");
        public StructureLabelStylesRoot StructureLabelStyles => Group<StructureLabelStylesRoot>("StructureLabelStyles");
        public SurfaceLabelStylesRoot SurfaceLabelStyles => Group<SurfaceLabelStylesRoot>("SurfaceLabelStyles");
        public ViewFrameLabelStylesRoot ViewFrameLabelStyles => Group<ViewFrameLabelStylesRoot>("ViewFrameLabelStyles");
    }

    public class MatchLineLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LeftLabelStyles => Collection("LeftLabelStyles");
        public StyleCollectionBase RightLabelStyles => Collection("RightLabelStyles");
    }

    public class ParcelLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase AreaLabelStyles => Collection("AreaLabelStyles");
        public StyleCollectionBase CurveLabelStyles => Collection("CurveLabelStyles");
        public StyleCollectionBase LineLabelStyles => Collection("LineLabelStyles");
    }

    public class PipeLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase CrossProfileLabelStyles => Collection("CrossProfileLabelStyles");
        public StyleCollectionBase CrossSectionLabelStyles => Collection("CrossSectionLabelStyles");
        public StyleCollectionBase PlanProfileLabelStyles => Collection("PlanProfileLabelStyles");
    }

    public class PointLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

    public class PressureAppurtenanceLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

    public class PressureFittingLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

    public class PressurePipeLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase CrossingProfileLabelStyles => Collection("CrossingProfileLabelStyles");
        public StyleCollectionBase CrossingSectionLabelStyles => Collection("CrossingSectionLabelStyles");
        public StyleCollectionBase PlanProfileLabelStyles => Collection("PlanProfileLabelStyles");
    }

    public class ProfileLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase CurveLabelStyles => Collection("CurveLabelStyles");
        public StyleCollectionBase GradeBreakLabelStyles => Collection("GradeBreakLabelStyles");
        public StyleCollectionBase HorizontalGeometryPointLabelStyles => Collection("HorizontalGeometryPointLabelStyles");
        public StyleCollectionBase LineLabelStyles => Collection("LineLabelStyles");
        public StyleCollectionBase MajorStationLabelStyles => Collection("MajorStationLabelStyles");
        public StyleCollectionBase MinorStationLabelStyles => Collection("MinorStationLabelStyles");
    }

    public class ProfileViewLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase DepthLabelStyles => Collection("DepthLabelStyles");
        public StyleCollectionBase StationElevationLabelStyles => Collection("StationElevationLabelStyles");
    }

    public class ProjectionLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase ProfileViewProjectionLabelStyles => Collection("ProfileViewProjectionLabelStyles");
        public StyleCollectionBase SectionViewProjectionLabelStyles => Collection("SectionViewProjectionLabelStyles");
    }

    public class SampleLineLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

    public class SectionLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase GradeBreakLabelStyles => Collection("GradeBreakLabelStyles");
        public StyleCollectionBase MajorOffsetLabelStyles => Collection("MajorOffsetLabelStyles");
        public StyleCollectionBase MinorOffsetLabelStyles => Collection("MinorOffsetLabelStyles");
        public StyleCollectionBase SegmentLabelStyles => Collection("SegmentLabelStyles");
    }

    public class SectionViewLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase GradeLabelStyles => Collection("GradeLabelStyles");
        public StyleCollectionBase OffsetElevationLabelStyles => Collection("OffsetElevationLabelStyles");
    }

    public class StructureLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

    public class SurfaceLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase ContourLabelStyles => Collection("ContourLabelStyles");
        public StyleCollectionBase SlopeLabelStyles => Collection("SlopeLabelStyles");
        public StyleCollectionBase SpotElevationLabelStyles => Collection("SpotElevationLabelStyles");
        public StyleCollectionBase WatershedLabelStyles => Collection("WatershedLabelStyles");
    }

    public class SurveyLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase CurveLabelStyles => Collection("CurveLabelStyles");
        public StyleCollectionBase FigureLabelStyles => Collection("FigureLabelStyles");
        public StyleCollectionBase LineLabelStyles => Collection("LineLabelStyles");
    }

    public class TableStylesRoot : StylesGroup
    {
        public StyleCollectionBase AlignmentCurveTableStyles => Collection("AlignmentCurveTableStyles");
        public StyleCollectionBase AlignmentLineTableStyles => Collection("AlignmentLineTableStyles");
        public StyleCollectionBase AlignmentSegmentTableStyles => Collection("AlignmentSegmentTableStyles");
        public StyleCollectionBase AlignmentSpiralTableStyles => Collection("AlignmentSpiralTableStyles");
        public StyleCollectionBase ParcelAreaTableStyles => Collection("ParcelAreaTableStyles");
        public StyleCollectionBase ParcelCurveTableStyles => Collection("ParcelCurveTableStyles");
        public StyleCollectionBase ParcelLineTableStyles => Collection("ParcelLineTableStyles");
        public StyleCollectionBase ParcelSegmentTableStyles => Collection("ParcelSegmentTableStyles");
        public StyleCollectionBase PipeTableStyles => Collection("PipeTableStyles");
        public StyleCollectionBase PointTableStyles => Collection("PointTableStyles");
        public StyleCollectionBase QuantityTakeoffMaterialTableStyles => Collection("QuantityTakeoffMaterialTableStyles");
        public StyleCollectionBase QuantityTakeoffTotalVolumeTableStyles => Collection("QuantityTakeoffTotalVolumeTableStyles");
        public StyleCollectionBase SectionViewMaterialTableStyles => Collection("SectionViewMaterialTableStyles");
        public StyleCollectionBase SectionViewTotalVolumeTableStyles => Collection("SectionViewTotalVolumeTableStyles");
        public StyleCollectionBase StructureTableStyles => Collection("StructureTableStyles");
        public StyleCollectionBase SurfaceContourTableStyles => Collection("SurfaceContourTableStyles");
        public StyleCollectionBase SurfaceDirectionTableStyles => Collection("SurfaceDirectionTableStyles");
        public StyleCollectionBase SurfaceElevationTableStyles => Collection("SurfaceElevationTableStyles");
        public StyleCollectionBase SurfaceSlopeArrowContourTableStyles => Collection("SurfaceSlopeArrowContourTableStyles");
        public StyleCollectionBase SurfaceSlopeTableStyles => Collection("SurfaceSlopeTableStyles");
        public StyleCollectionBase SurfaceUserDefinedContourTableStyles => Collection("SurfaceUserDefinedContourTableStyles");
        public StyleCollectionBase SurfaceWatershedTableStyles => Collection("SurfaceWatershedTableStyles");
    }

    public class ViewFrameLabelStylesRoot : StylesGroup
    {
        public StyleCollectionBase LabelStyles => Collection("LabelStyles");
    }

}
