// Stand-in for the Civil 3D entities whose style a drawing's user sets (Autodesk.Civil.DatabaseServices):
// the base of the Civil entities with its name and style (the id of a style object of the drawing, its name
// read from that object), the labels, the cogo point, and the kinds of object and label that hold
// nothing beyond their style; and the default styles of the drawing's settings (Autodesk.Civil.Settings),
// which hold what is set on them.
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>A Civil 3D entity: its style.</summary>
    public class Entity : Autodesk.AutoCAD.DatabaseServices.Entity
    {
        /// <summary>
        /// Setting StyleName in this stub only keeps the name and clears StyleId, so a set name is
        /// read back as given and selects no style object; in Civil 3D, setting StyleName switches
        /// the entity to the drawing's style of that name.
        /// </summary>
        private string styleName;
        public ObjectId StyleId { get; set; }

        /// <summary>The name of the style at StyleId; where there is none, the name last set.</summary>
        public string StyleName { get => StyleId.Object is StyleBase style ? style.Name : styleName; set { styleName = value; StyleId = ObjectId.Null; } }

        /// <summary>The name; the kinds of entity that list it among their own properties override it.</summary>
        public virtual string Name { get; set; }
    }

    public class LabelBase : Entity { }

    /// <summary>A cogo point: an AutoCAD entity with a point style.</summary>
    public class CogoPoint : Autodesk.AutoCAD.DatabaseServices.Entity
    {
        public ObjectId StyleId { get; set; }
    }

    public class Catchment : Entity { }
    public class Grading : Entity { }
    public class Interference : Entity { }
    public class Intersection : Entity { }
    public class MassHaulLine : Entity { }
    public class MassHaulView : Entity { }
    public class MatchLine : Entity { }
    public class PressureAppurtenance : Entity { }
    public class ProfileProjection : Entity { }
    public class SectionProjection : Entity { }
    public class Sheet : Entity { }
    public class SurveyFigure : Entity { }
    public class SurveyNetworkEntity : Entity { }
    public class ViewFrame : Entity { }

    public class AlignmentCantLabelGroup : LabelBase { }
    public class AlignmentCurveLabel : LabelBase { }
    public class AlignmentDesignSpeedLabelGroup : LabelBase { }
    public class AlignmentGeometryPointLabelGroup : LabelBase { }
    public class AlignmentIndexedPILabel : LabelBase { }
    public class AlignmentMinorStationLabelGroup : LabelBase { }
    public class AlignmentPILabel : LabelBase { }
    public class AlignmentSpiralLabel : LabelBase { }
    public class AlignmentStationEquationLabelGroup : LabelBase { }
    public class AlignmentStationLabelGroup : LabelBase { }
    public class AlignmentSuperelevationLabelGroup : LabelBase { }
    public class AlignmentTangentLabel : LabelBase { }
    public class AlignmentVerticalGeometryPointLabelGroup : LabelBase { }
    public class CatchmentLabel : LabelBase { }
    public class CrossingPressurePipeProfileLabel : LabelBase { }
    public class FlowSegmentLabel : LabelBase { }
    public class GeneralSegmentLabel : LabelBase { }
    public class IntersectionLocationLabel : LabelBase { }
    public class MatchLineLabelGroup : LabelBase { }
    public class NoteLabel : LabelBase { }
    public class ParcelAreaLabel : LabelBase { }
    public class PartProfileLabel : LabelBase { }
    public class PartSectionLabel : LabelBase { }
    public class PipeLabel : LabelBase { }
    public class PipeProfileLabel : LabelBase { }
    public class PipeSectionLabel : LabelBase { }
    public class PressureAppurtenanceLabel : LabelBase { }
    public class PressureAppurtenanceProfileLabel : LabelBase { }
    public class PressureAppurtenanceSectionLabel : LabelBase { }
    public class PressureFittingLabel : LabelBase { }
    public class PressureFittingProfileLabel : LabelBase { }
    public class PressureFittingSectionLabel : LabelBase { }
    public class PressurePipeLabel : LabelBase { }
    public class PressurePipeProfileLabel : LabelBase { }
    public class PressurePipeSectionLabel : LabelBase { }
    public class ProfileCrestCurveLabelGroup : LabelBase { }
    public class ProfileDataBandLabelGroup : LabelBase { }
    public class ProfileHorizontalGeometryPointLabelGroup : LabelBase { }
    public class ProfileMinorStationLabelGroup : LabelBase { }
    public class ProfileProjectionLabel : LabelBase { }
    public class ProfileSagCurveLabelGroup : LabelBase { }
    public class ProfileStationLabelGroup : LabelBase { }
    public class ProfileViewDepthLabel : LabelBase { }
    public class SampleLineLabelGroup : LabelBase { }
    public class SectionDataBandLabelGroup : LabelBase { }
    public class SectionGradeBreakLabelGroup : LabelBase { }
    public class SectionLabelGroup : LabelBase { }
    public class SectionMinorOffsetLabelGroup : LabelBase { }
    public class SectionOffsetLabelGroup : LabelBase { }
    public class SectionProjectionLabel : LabelBase { }
    public class SectionSegmentBandLabelGroup : LabelBase { }
    public class SectionSegmentLabelGroup : LabelBase { }
    public class SectionViewDepthLabel : LabelBase { }
    public class SectionViewOffsetElevationLabel : LabelBase { }
    public class SectionalDataBandLabelGroup : LabelBase { }
    public class SpanningPipeLabel : LabelBase { }
    public class SpanningPipeProfileLabel : LabelBase { }
    public class StationElevationLabel : LabelBase { }
    public class StationOffsetLabel : LabelBase { }
    public class StructureLabel : LabelBase { }
    public class StructureProfileLabel : LabelBase { }
    public class StructureSectionLabel : LabelBase { }
    public class SuperElevationBandLabelGroup : LabelBase { }
    public class SurfaceContourLabelGroup : LabelBase { }
    public class SurfaceElevationLabel : LabelBase { }
    public class SurfaceSlopeLabel : LabelBase { }
    public class VerticalGeometryBandLabelGroup : LabelBase { }
    public class ViewFrameLabelGroup : LabelBase { }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class PointStyle : StyleBase { }
}

namespace Autodesk.Civil.Settings
{
    public class SettingsAssembly { public SettingsAssemblyStyles Styles { get; } = new SettingsAssemblyStyles(); }
    public class SettingsAssemblyStyles { public SettingsValue<ObjectId> AssemblyStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsCatchment { public SettingsCatchmentStyles Styles { get; } = new SettingsCatchmentStyles(); }
    public class SettingsCatchmentStyles { public SettingsValue<ObjectId> CatchmentStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsCmdCreateFeatureLines { public SettingsCmdCreateFeatureLinesStyles Styles { get; } = new SettingsCmdCreateFeatureLinesStyles(); }
    public class SettingsCmdCreateFeatureLinesStyles { public SettingsValue<ObjectId> FeatureLineStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsCmdCreateInterferenceCheck { public SettingsCmdCreateInterferenceCheckStyles Styles { get; } = new SettingsCmdCreateInterferenceCheckStyles(); }
    public class SettingsCmdCreateInterferenceCheckStyles { public SettingsValue<ObjectId> InterferenceStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsCorridor { public SettingsCorridorStyles Styles { get; } = new SettingsCorridorStyles(); }
    public class SettingsCorridorStyles { public SettingsValue<ObjectId> CorridorStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsGrading { public SettingsGradingStyles Styles { get; } = new SettingsGradingStyles(); }
    public class SettingsGradingStyles { public SettingsValue<ObjectId> GradingStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsIntersection { public SettingsIntersectionStyles Styles { get; } = new SettingsIntersectionStyles(); }
    public class SettingsIntersectionStyles { public SettingsValue<ObjectId> IntersectionStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsMassHaulView { public SettingsMassHaulViewStyles Styles { get; } = new SettingsMassHaulViewStyles(); }
    public class SettingsMassHaulViewStyles { public SettingsValue<ObjectId> MassHaulLineStyleId { get; } = new SettingsValue<ObjectId>(); public SettingsValue<ObjectId> MassHaulViewStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsParcel { public SettingsParcelStyles Styles { get; } = new SettingsParcelStyles(); }
    public class SettingsParcelStyles { public SettingsValue<ObjectId> ParcelStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsPipeNetwork { public SettingsPipeNetworkStyles Styles { get; } = new SettingsPipeNetworkStyles(); }
    public class SettingsPipeNetworkStyles { public SettingsValue<ObjectId> PipeStyleId { get; } = new SettingsValue<ObjectId>(); public SettingsValue<ObjectId> StructureStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsPoint { public SettingsPointStyles Styles { get; } = new SettingsPointStyles(); }
    public class SettingsPointStyles { public SettingsValue<ObjectId> PointStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsSampleLine { public SettingsSampleLineStyles Styles { get; } = new SettingsSampleLineStyles(); }
    public class SettingsSampleLineStyles { public SettingsValue<ObjectId> SampleLineStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsSection { public SettingsSectionStyles Styles { get; } = new SettingsSectionStyles(); }
    public class SettingsSectionStyles { public SettingsValue<ObjectId> SectionStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsSectionView { public SettingsSectionViewStyles Styles { get; } = new SettingsSectionViewStyles(); }
    public class SettingsSectionViewStyles { public SettingsValue<ObjectId> ProjectionStyleId { get; } = new SettingsValue<ObjectId>(); public SettingsValue<ObjectId> SectionViewStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsSurface { public SettingsSurfaceStyles Styles { get; } = new SettingsSurfaceStyles(); }
    public class SettingsSurfaceStyles { public SettingsValue<ObjectId> SurfaceStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsSurvey { public SettingsSurveyStyles Styles { get; } = new SettingsSurveyStyles(); }
    public class SettingsSurveyStyles { public SettingsValue<ObjectId> FigureStyleId { get; } = new SettingsValue<ObjectId>(); public SettingsValue<ObjectId> NetworkStyleId { get; } = new SettingsValue<ObjectId>(); }
    public class SettingsViewFrameGroup { public SettingsViewFrameGroupStyles Styles { get; } = new SettingsViewFrameGroupStyles(); }
    public class SettingsViewFrameGroupStyles { public SettingsValue<ObjectId> ViewFrameStyleId { get; } = new SettingsValue<ObjectId>(); }
}
