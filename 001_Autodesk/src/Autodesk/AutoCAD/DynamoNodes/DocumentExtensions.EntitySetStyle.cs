/*
 * Assigns a Civil 3D display style to an AutoCAD entity of the current document, chosen by the
 * entity's runtime type. A blank style name picks the default style id kept in the drawing's Civil
 * settings for that kind of object, and a non-blank name is looked up in the matching collection
 * under the document's style root. Label types use label or band style collections and never fall
 * back to a default. Lookup failures are caught and logged, and the found ObjectId is then written
 * to the entity's StyleId inside the same document context. The method returns the entity it was
 * given, changed or not, or null for null input.
 */
using System;

using Autodesk.AutoCAD.DynamoApp.Services;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.ApplicationServices;

using a = Autodesk.Civil.DatabaseServices;
using c = Autodesk.Civil.Settings;
using s = Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.AutoCAD.DynamoNodes
{
#pragma warning disable
    /// <summary>
    /// Document Extensions
    /// </summary>
    public partial class DocumentExtensions
    {

        /// <summary>
        /// CAD Entity Set Civil Style by Name
        /// </summary>
        /// <param name="civil"></param>
        /// <param name="styleName">Civil Style Name</param>
        /// <returns name="civil">Civil Entity</returns>
        /// <search>autocad,civil3d,set style</search>
        /// <category>Entity.Write</category>
        [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
        public static Autodesk.AutoCAD.DatabaseServices.Entity EntitySetStyle(Autodesk.AutoCAD.DatabaseServices.Entity civil, string styleName = "")
        {

            // The Civil document is resolved from the database of Document.Current before the
            // context is opened, so every lookup and the final assignment work against whichever
            // document is current at call time, not one tied to the entity.
            var civilDoc = CivilDocument.GetCivilDocument(Document.Current.AcDocument.Database);

            // The whole lookup and the StyleId assignment run inside this using block, so the
            // context is disposed on every exit path: the early returns in the label and pressure
            // branches, an exception escaping the assignment below, and the normal end.
            using (var context = new DocumentContext(Document.Current.AcDocument))
            {

                // A null entity is checked only after the context has been created, so a null call
                // still builds and disposes a context and then returns null without logging
                // anything.
                if (civil == null) { return null; }
                // Null is the "nothing found" marker for the rest of the method: each branch that
                // finds a style overwrites it, and the check after the try block treats a
                // still-null id as an invalid style.
                Autodesk.AutoCAD.DatabaseServices.ObjectId obj = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null;
                // The collection root for every named lookup; settings-based defaults go through
                // civilDoc.Settings instead, so the two sources are separate and a name never
                // falls back to a default.
                var styleRoot = CivilDocument.GetCivilDocument(Document.Current.AcDocument.Database).Styles;
                // Any exception thrown while resolving a style, for example by a collection
                // indexer given a name it cannot resolve, is caught below, leaving obj at Null so
                // the method logs an error instead of throwing.
                try
                {
                    //Global Styles--------------
                    if (civil is a.Alignment)
                    {
                        // Blank means null, empty or whitespace-only, so "   " counts as no name
                        // and picks the default. For an Alignment with styleName "   ", obj
                        // becomes the default alignment style id from the alignment settings; with
                        // a non-blank name, the AlignmentStyles collection is indexed by that
                        // exact string.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // Default style ids are wrapped settings properties, so .Value is read
                            // to get the plain ObjectId stored in obj.
                            obj = civilDoc.Settings.GetSettings<c.SettingsAlignment>().StyleSettings.AlignmentStyleId.Value;
                        }
                        else
                        {
                            // Indexing by a name no style has throws inside the try; the catch
                            // logs it and obj stays Null, so the entity keeps its current style.
                            obj = styleRoot.AlignmentStyles[styleName];
                        }
                    }
                    else if (civil is a.Assembly)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // Each global branch below follows the same pattern as the Alignment
                            // one: a blank name reads a settings default via .Value, and any other
                            // name indexes the collection named after the type. Only the settings
                            // class and collection change.
                            obj = civilDoc.Settings.GetSettings<c.SettingsAssembly>().Styles.AssemblyStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.AssemblyStyles[styleName];
                        }
                    }
                    else if (civil is a.Catchment)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsCatchment>().Styles.CatchmentStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.CatchmentStyles[styleName];
                        }
                    }
                    else if (civil is a.CogoPoint)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // CogoPoint defaults come from the point settings and named lookups
                            // from PointStyles; the same style id is later written through the
                            // CogoPoint cast if the Civil Entity cast does not match first.
                            obj = civilDoc.Settings.GetSettings<c.SettingsPoint>().Styles.PointStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.PointStyles[styleName];
                        }
                    }
                    else if (civil is a.Corridor)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsCorridor>().Styles.CorridorStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.CorridorStyles[styleName];
                        }
                    }
                    else if (civil is a.FeatureLine)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // The feature line default is read from the settings of the feature
                            // line creation command, not from a general feature line settings
                            // object.
                            obj = civilDoc.Settings.GetSettings<c.SettingsCmdCreateFeatureLines>().Styles.FeatureLineStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.FeatureLineStyles[styleName];
                        }
                    }
                    else if (civil is a.Grading)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsGrading>().Styles.GradingStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.GradingStyles[styleName];
                        }
                    }
                    else if (civil is a.Interference)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // The interference default likewise comes from the settings of the
                            // interference check creation command.
                            obj = civilDoc.Settings.GetSettings<c.SettingsCmdCreateInterferenceCheck>().Styles.InterferenceStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.InterferenceStyles[styleName];
                        }
                    }
                    else if (civil is a.Intersection)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsIntersection>().Styles.IntersectionStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.IntersectionStyles[styleName];
                        }
                    }
                    else if (civil is a.LabelBase)
                    {
                        // For any label, a blank name returns the entity unchanged straight away,
                        // without logging, because labels have no settings default here. This
                        // differs from MatchLine and Sheet, where a blank name goes on to log "The
                        // style is not valid".
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // This return leaves inside the using block, so the context is still
                            // disposed and the StyleId assignment below is skipped.
                            return civil;
                        }

                        // Label Group Styles ---------------
                        if (civil is a.AlignmentCantLabelGroup)
                        {
                            // Each label branch logs its type name at Info level before the
                            // lookup, so the log shows which branch ran even when the lookup then
                            // throws and only the generic exception is logged.
                            Consulting.Log.Instance.Info("AlignmentCantLabelGroup");
                            // Label lookups go through styleRoot.LabelStyles, grouped by parent
                            // object. Cant label groups read the cant critical points collection
                            // of the alignment label styles.
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.CantCriticalPointsLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentCurveLabel)
                        {
                            Consulting.Log.Instance.Info("AlignmentCurveLabel");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.CurveLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentDesignSpeedLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentDesignSpeedLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.DesignSpeedLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentGeometryPointLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentGeometryPointLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.GeometryPointLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentIndexedPILabel)
                        {
                            // This branch only logs; obj stays Null, so an indexed PI label always
                            // ends with "The style is not valid" and keeps its current style.
                            Consulting.Log.Instance.Info("AlignmentIndexedPILabel");
                        }
                        else if (civil is a.AlignmentMinorStationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentMinorStationLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.MinorStationLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentPILabel)
                        {
                            Consulting.Log.Instance.Info("AlignmentPILabel");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.PointOfIntersectionLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentSpiralLabel)
                        {
                            Consulting.Log.Instance.Info("AlignmentSpiralLabel");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.SpiralLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentStationEquationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentStationEquationLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.StationEquationLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentStationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentStationLabelGroup");
                            // Major station labels of an alignment are styled from
                            // MajorStationLabelStyles, while minor station label groups above use
                            // the separate minor collection.
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.MajorStationLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentSuperelevationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentSuperelevationLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.SuperelevationCriticalPointsLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentTangentLabel)
                        {
                            Consulting.Log.Instance.Info("AlignmentTangentLabel");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.TangentIntersectionLabelStyles[styleName];
                        }
                        else if (civil is a.AlignmentVerticalGeometryPointLabelGroup)
                        {
                            Consulting.Log.Instance.Info("AlignmentVerticalGeometryPointLabelGroup");
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.VerticalGeometryPointLabelStyles[styleName];
                        }
                        else if (civil is a.CatchmentLabel)
                        {
                            // Catchment labels try two collections in order. For a name only in
                            // the flow segment collection, the area lookup throws, a warning is
                            // logged, and the second lookup supplies obj.
                            Consulting.Log.Instance.Info("CatchmentLabel");
                            try
                            {
                                // This inner try catches the area lookup failure itself, so the
                                // outer catch never sees it and the flow segment fallback can run.
                                obj = styleRoot.LabelStyles.CatchmentLabelStyles.AreaLabelStyles[styleName];
                            }
                            catch (System.Exception)
                            {
                                Consulting.Log.Instance.Warning("No valid Catchment Area Label Style could be found");
                                try
                                {
                                    // The fallback is still inside the first catch, so it runs
                                    // only after the area lookup failed, never as a second choice
                                    // after a success.
                                    obj = styleRoot.LabelStyles.CatchmentLabelStyles.FlowSegmentLabelStyles[styleName];
                                }
                                catch
                                { // This is the total failure
                                  // Both collections failed for this name, so the method returns
                                  // the label unchanged after two warnings. The outer exception
                                  // log and "The style is not valid" are not written on this path.
                                  Consulting.Log.Instance.Warning("No valid Catchment Flow Segment Label Style could be found");
                                    return civil;
                                }
                            }
                        }
                        else if (civil is a.CrossingPressurePipeProfileLabel)
                        {
                            // This branch, like the other log-only label branches, sets no style,
                            // so the shared null check below logs "The style is not valid".
                            Consulting.Log.Instance.Info("CrossingPressurePipeProfileLabel");
                        }
                        else if (civil is a.FlowSegmentLabel)
                        {
                            Consulting.Log.Instance.Info("FlowSegmentLabel");
                            obj = styleRoot.LabelStyles.CatchmentLabelStyles.FlowSegmentLabelStyles[styleName];
                        }
                        else if (civil is a.GeneralSegmentLabel)
                        {
                            Consulting.Log.Instance.Info("GeneralSegmentLabel");
                            // General segment labels are looked up in the general curve label
                            // style collection, so the name must belong to a style in that
                            // collection.
                            obj = styleRoot.LabelStyles.GeneralCurveLabelStyles[styleName];
                        }
                        else if (civil is a.IntersectionLocationLabel)
                        {
                            Consulting.Log.Instance.Info("IntersectionLocationLabel");
                            obj = styleRoot.LabelStyles.IntersectionLabelStyles.LocationLabelStyles[styleName];
                        }
                        else if (civil is a.MatchLineLabelGroup)
                        {
                            Consulting.Log.Instance.Info("MatchLineLabelGroup");
                            // Match line label groups use the same two-step fallback as catchment
                            // labels: the left collection first, then the right one after a
                            // warning.
                            try
                            {
                                // The bare catch here handles any exception type, as the typed
                                // catch above does, so any failure of the left lookup moves on to
                                // the right one.
                                obj = styleRoot.LabelStyles.MatchLineLabelStyles.LeftLabelStyles[styleName];
                            }
                            catch
                            {
                                Consulting.Log.Instance.Warning("No valid MatchLine Left Label Style could be found");
                                try
                                {
                                    obj = styleRoot.LabelStyles.MatchLineLabelStyles.RightLabelStyles[styleName];
                                }
                                catch
                                {
                                    Consulting.Log.Instance.Warning("No valid MatchLine Right Label Style could be found");
                                    // When neither side has the name, the label is returned
                                    // unchanged; the outer catch and the final error log are
                                    // skipped.
                                    return civil;
                                }
                            }
                        }
                        else if (civil is a.NoteLabel)
                        {
                            Consulting.Log.Instance.Info("NoteLabel");
                            obj = styleRoot.LabelStyles.GeneralNoteLabelStyles[styleName];
                        }
                        else if (civil is a.ParcelAreaLabel)
                        {
                            Consulting.Log.Instance.Info("ParcelAreaLabel");
                            obj = styleRoot.LabelStyles.ParcelLabelStyles.AreaLabelStyles[styleName];
                        }
                        else if (civil is a.PartProfileLabel)
                        {
                            // Part profile and part section labels only log, so obj stays Null for
                            // them and the final invalid-style error is written.
                            Consulting.Log.Instance.Info("PartProfileLabel");
                        }
                        else if (civil is a.PartSectionLabel)
                        {
                            Consulting.Log.Instance.Info("PartSectionLabel");
                        }
                        else if (civil is a.PipeLabel)
                        {
                            Consulting.Log.Instance.Info("PipeLabel");
                            // Pipe labels and pipe profile labels both use the plan/profile
                            // collection, so one style name serves either type.
                            obj = styleRoot.LabelStyles.PipeLabelStyles.PlanProfileLabelStyles[styleName];
                        }
                        else if (civil is a.PipeProfileLabel)
                        {
                            Consulting.Log.Instance.Info("PipeProfileLabel");
                            obj = styleRoot.LabelStyles.PipeLabelStyles.PlanProfileLabelStyles[styleName];
                        }
                        else if (civil is a.PipeSectionLabel)
                        {
                            Consulting.Log.Instance.Info("PipeSectionLabel");
                            // Pipe section labels use the cross-section collection instead, so a
                            // plan/profile style name fails here and is logged by the outer catch.
                            obj = styleRoot.LabelStyles.PipeLabelStyles.CrossSectionLabelStyles[styleName];
                        }
                        else if (civil is a.PressureAppurtenanceLabel)
                        {
                            Consulting.Log.Instance.Info("PressureAppurtenanceLabel");
                            // Pressure network label collections are reached through Get… methods
                            // on LabelStyles rather than properties, but they are indexed by name
                            // the same way.
                            obj = styleRoot.LabelStyles.GetPressureAppurtenanceLabelStyles().LabelStyles[styleName];
                        }
                        else if (civil is a.PressureAppurtenanceProfileLabel)
                        {
                            Consulting.Log.Instance.Info("PressureAppurtenanceProfileLabel");
                        }
                        else if (civil is a.PressureAppurtenanceSectionLabel)
                        {
                            Consulting.Log.Instance.Info("PressureAppurtenanceSectionLabel");
                        }
                        else if (civil is a.PressureFittingLabel)
                        {
                            Consulting.Log.Instance.Info("PressureFittingLabel");
                            obj = styleRoot.LabelStyles.GetPressureFittingLabelStyles().LabelStyles[styleName];
                        }
                        else if (civil is a.PressureFittingProfileLabel)
                        {
                            Consulting.Log.Instance.Info("PressureFittingProfileLabel");
                        }
                        else if (civil is a.PressureFittingSectionLabel)
                        {
                            Consulting.Log.Instance.Info("PressureFittingSectionLabel");
                        }
                        else if (civil is a.PressurePipeLabel)
                        {
                            Consulting.Log.Instance.Info("PressurePipeLabel");
                            // Pressure pipe labels and pressure pipe profile labels share the
                            // plan/profile collection from the pressure pipe label styles.
                            obj = styleRoot.LabelStyles.GetPressurePipeLabelStyles().PlanProfileLabelStyles[styleName];
                        }
                        else if (civil is a.PressurePipeProfileLabel)
                        {
                            Consulting.Log.Instance.Info("PressurePipeProfileLabel");
                            obj = styleRoot.LabelStyles.GetPressurePipeLabelStyles().PlanProfileLabelStyles[styleName];
                        }
                        else if (civil is a.PressurePipeSectionLabel)
                        {
                            Consulting.Log.Instance.Info("PressurePipeSectionLabel");
                            // Pressure pipe section labels read the crossing section collection of
                            // the same pressure pipe label styles.
                            obj = styleRoot.LabelStyles.GetPressurePipeLabelStyles().CrossingSectionLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileCrestCurveLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileCrestCurveLabelGroup");
                            // Crest and sag curve label groups both index the profile
                            // CurveLabelStyles, so the same name gives the same style for either.
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.CurveLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileDataBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileDataBandLabelGroup");
                            // Data band label groups take band styles rather than label styles, so
                            // the name must match a profile view data band style.
                            obj = styleRoot.BandStyles.ProfileViewProfileDataBandStyles[styleName];
                        }
                        else if (civil is a.ProfileHorizontalGeometryPointLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileHorizontalGeometryPointLabelGroup");
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.HorizontalGeometryPointLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileLineLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileLineLabelGroup");
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.LineLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileMinorStationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileMinorStationLabelGroup");
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.MinorStationLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileProjectionLabel)
                        {
                            Consulting.Log.Instance.Info("ProfileProjectionLabel");
                            // Profile projection labels and section projection labels further down
                            // read different members of ProjectionLabelStyles, one for profile
                            // views and one for section views.
                            obj = styleRoot.LabelStyles.ProjectionLabelStyles.ProfileViewProjectionLabelStyles[styleName];
                        }
                        else if (civil is a.ProfilePVILabelGroup)
                        {
                            // PVI label groups only log and set no style, so they end with the
                            // invalid-style error.
                            Consulting.Log.Instance.Info("ProfilePVILabelGroup");
                        }
                        else if (civil is a.ProfileSagCurveLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileSagCurveLabelGroup");
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.CurveLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileStationLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ProfileStationLabelGroup");
                            obj = styleRoot.LabelStyles.ProfileLabelStyles.MajorStationLabelStyles[styleName];
                        }
                        else if (civil is a.ProfileViewDepthLabel)
                        {
                            Consulting.Log.Instance.Info("ProfileViewDepthLabel");
                            obj = styleRoot.LabelStyles.ProfileViewLabelStyles.DepthLabelStyles[styleName];
                        }
                        else if (civil is a.SampleLineLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SampleLineLabelGroup");
                            obj = styleRoot.LabelStyles.SampleLineLabelStyles.LabelStyles[styleName];
                        }
                        else if (civil is a.SectionalDataBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionalDataBandLabelGroup");
                            // Sectional data band label groups use the profile view sectional data
                            // band collection, not the section view collection used by section
                            // data band label groups just below.
                            obj = styleRoot.BandStyles.ProfileViewSectionalDataBandStyles[styleName];
                        }
                        else if (civil is a.SectionDataBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionDataBandLabelGroup");
                            // Section data band label groups read the section view section data
                            // band collection.
                            obj = styleRoot.BandStyles.SectionViewSectionDataBandStyles[styleName];
                        }
                        else if (civil is a.SectionGradeBreakLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionGradeBreakLabelGroup");
                            obj = styleRoot.LabelStyles.SectionLabelStyles.GradeBreakLabelStyles[styleName];
                        }
                        else if (civil is a.SectionLabelGroup)
                        {
                            // Plain section label groups only log; obj stays Null and the final
                            // error is written.
                            Consulting.Log.Instance.Info("SectionLabelGroup");
                        }
                        else if (civil is a.SectionMinorOffsetLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionMinorOffsetLabelGroup");
                            obj = styleRoot.LabelStyles.SectionLabelStyles.MinorOffsetLabelStyles[styleName];
                        }
                        else if (civil is a.SectionOffsetLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionOffsetLabelGroup");
                            obj = styleRoot.LabelStyles.SectionLabelStyles.MajorOffsetLabelStyles[styleName];
                        }
                        else if (civil is a.SectionProjectionLabel)
                        {
                            Consulting.Log.Instance.Info("SectionProjectionLabel");
                            obj = styleRoot.LabelStyles.ProjectionLabelStyles.SectionViewProjectionLabelStyles[styleName];
                        }
                        else if (civil is a.SectionSegmentBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionSegmentBandLabelGroup");
                            // Section segment band label groups use band styles, while the section
                            // segment label groups below use label styles; the two names are
                            // looked up in different collections.
                            obj = styleRoot.BandStyles.SectionViewSegmentsBandStyles[styleName];
                        }
                        else if (civil is a.SectionSegmentLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SectionSegmentLabelGroup");
                            obj = styleRoot.LabelStyles.SectionLabelStyles.SegmentLabelStyles[styleName];
                        }
                        else if (civil is a.SectionViewDepthLabel)
                        {
                            // Section view depth labels, unlike profile view depth labels above,
                            // only log and get no style.
                            Consulting.Log.Instance.Info("SectionViewDepthLabel");
                        }
                        else if (civil is a.SectionViewOffsetElevationLabel)
                        {
                            Consulting.Log.Instance.Info("SectionViewOffsetElevationLabel");
                            obj = styleRoot.LabelStyles.SectionViewLabelStyles.OffsetElevationLabelStyles[styleName];
                        }
                        else if (civil is a.SpanningPipeLabel)
                        {
                            Consulting.Log.Instance.Info("SpanningPipeLabel");
                        }
                        else if (civil is a.SpanningPipeProfileLabel)
                        {
                            Consulting.Log.Instance.Info("SpanningPipeProfileLabel");
                        }
                        else if (civil is a.StationElevationLabel)
                        {
                            Consulting.Log.Instance.Info("StationElevationLabel");
                            obj = styleRoot.LabelStyles.ProfileViewLabelStyles.StationElevationLabelStyles[styleName];
                        }
                        else if (civil is a.StationOffsetLabel)
                        {
                            Consulting.Log.Instance.Info("StationOffsetLabel");
                            // Station offset labels are looked up among alignment label styles,
                            // not among profile or section view styles.
                            obj = styleRoot.LabelStyles.AlignmentLabelStyles.StationOffsetLabelStyles[styleName];
                        }
                        else if (civil is a.StructureLabel)
                        {
                            Consulting.Log.Instance.Info("StructureLabel");
                            // Structure labels, structure profile labels and structure section
                            // labels all index the same structure LabelStyles collection.
                            obj = styleRoot.LabelStyles.StructureLabelStyles.LabelStyles[styleName];
                        }
                        else if (civil is a.StructureProfileLabel)
                        {
                            Consulting.Log.Instance.Info("StructureProfileLabel");
                            obj = styleRoot.LabelStyles.StructureLabelStyles.LabelStyles[styleName];
                        }
                        else if (civil is a.StructureSectionLabel)
                        {
                            Consulting.Log.Instance.Info("StructureSectionLabel");
                            obj = styleRoot.LabelStyles.StructureLabelStyles.LabelStyles[styleName];
                        }
                        else if (civil is a.SuperElevationBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SuperElevationBandLabelGroup");
                            // Superelevation band label groups read the profile view
                            // superelevation band collection of BandStyles.
                            obj = styleRoot.BandStyles.ProfileViewSuperElevationBandStyles[styleName];
                        }
                        else if (civil is a.SurfaceContourLabelGroup)
                        {
                            Consulting.Log.Instance.Info("SurfaceContourLabelGroup");
                            obj = styleRoot.LabelStyles.SurfaceLabelStyles.ContourLabelStyles[styleName];
                        }
                        else if (civil is a.SurfaceElevationLabel)
                        {
                            Consulting.Log.Instance.Info("SurfaceElevationLabel");
                            obj = styleRoot.LabelStyles.SurfaceLabelStyles.SpotElevationLabelStyles[styleName];
                        }
                        else if (civil is a.SurfaceSlopeLabel)
                        {
                            Consulting.Log.Instance.Info("SurfaceSlopeLabel");
                            obj = styleRoot.LabelStyles.SurfaceLabelStyles.SlopeLabelStyles[styleName];
                        }
                        else if (civil is a.VerticalGeometryBandLabelGroup)
                        {
                            Consulting.Log.Instance.Info("VerticalGeometryBandLabelGroup");
                            obj = styleRoot.BandStyles.ProfileViewVerticalGeometryBandStyles[styleName];
                        }
                        else if (civil is a.ViewFrameLabelGroup)
                        {
                            Consulting.Log.Instance.Info("ViewFrameLabelGroup");
                            // This is the last label branch. A label type matched by none of these
                            // checks leaves obj at Null and ends with "The style is not valid".
                            obj = styleRoot.LabelStyles.ViewFrameLabelStyles.LabelStyles[styleName];
                        }
                    }

                    else if (civil is a.MassHaulLine)
                    {
                        // Mass haul lines and mass haul views both read their defaults from the
                        // mass haul view settings, each from its own style id.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsMassHaulView>().Styles.MassHaulLineStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.MassHaulLineStyles[styleName];
                        }
                    }
                    else if (civil is a.MassHaulView)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsMassHaulView>().Styles.MassHaulViewStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.MassHaulViewStyles[styleName];
                        }
                    }
                    else if (civil is a.MatchLine)
                    {
                        // A match line with a blank name gets no default; obj stays Null and "The
                        // style is not valid" is logged, leaving the match line unchanged.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {                            
                        }
                        else
                        {
                            // A named match line style is looked up in MatchLineStyles, which is
                            // separate from the match line label collections used by the label
                            // branch above.
                            obj = styleRoot.MatchLineStyles[styleName];
                        }
                    }
                    else if (civil is a.Parcel)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsParcel>().Styles.ParcelStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ParcelStyles[styleName];
                        }
                    }
                    else if (civil is a.Pipe)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsPipeNetwork>().Styles.PipeStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.PipeStyles[styleName];
                        }
                    }
                    else if (civil is a.PressureAppurtenance)
                    {
                        // Pressure appurtenances, fittings and pipes have no settings default
                        // here. A blank name returns the entity unchanged without logging, and the
                        // context is still disposed by the using block.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            return civil;
                        }
                        else
                        {
                            // Pressure entity style collections are reached through Get… methods
                            // on the style root, unlike the property-based collections of the
                            // other global branches.
                            obj = styleRoot.GetPressureAppurtenanceStyles()[styleName];
                        }
                    }
                    else if (civil is a.PressureFitting)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            return civil;
                        }
                        else
                        {
                            obj = styleRoot.GetPressureFittingStyles()[styleName];
                        }
                    }
                    else if (civil is a.PressurePipe)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            return civil;
                        }
                        else
                        {
                            obj = styleRoot.GetPressurePipeStyles()[styleName];
                        }
                    }
                    else if (civil is a.Profile)
                    {
                        // Profiles read their default from StyleSettings, as alignments do, while
                        // most other settings classes here expose Styles.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsProfile>().StyleSettings.ProfileStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ProfileStyles[styleName];
                        }
                    }
                    else if (civil is a.ProfileView)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsProfileView>().Styles.ProfileViewStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ProfileViewStyles[styleName];
                        }
                    }
                    else if (civil is a.ProfileProjection)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // Profile projections and section projections share the
                            // ProjectionStyles collection for named lookups but take their
                            // defaults from different settings: profile view settings here,
                            // section view settings below.
                            obj = civilDoc.Settings.GetSettings<c.SettingsProfileView>().Styles.ProjectionStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ProjectionStyles[styleName];
                        }
                    }
                    else if (civil is a.SectionProjection)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSectionView>().Styles.ProjectionStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ProjectionStyles[styleName];
                        }
                    }
                    else if (civil is a.SampleLine)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSampleLine>().Styles.SampleLineStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SampleLineStyles[styleName];
                        }
                    }
                    else if (civil is a.Section)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSection>().Styles.SectionStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SectionStyles[styleName];
                        }
                    }
                    else if (civil is a.SectionView)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSectionView>().Styles.SectionViewStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SectionViewStyles[styleName];
                        }
                    }
                    else if (civil is a.Sheet)
                    {
                        // A sheet with a blank name, like a match line, gets no default and ends
                        // with the invalid-style error.
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {                            
                        }
                        else
                        {
                            obj = styleRoot.SheetStyles[styleName];
                        }
                    }
                    else if (civil is a.Structure)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // Pipes and structures both read their defaults from the pipe network
                            // settings, each from its own style id.
                            obj = civilDoc.Settings.GetSettings<c.SettingsPipeNetwork>().Styles.StructureStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.StructureStyles[styleName];
                        }
                    }
                    else if (civil is a.Surface)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSurface>().Styles.SurfaceStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SurfaceStyles[styleName];
                        }
                    }
                    else if (civil is a.SurveyFigure)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            obj = civilDoc.Settings.GetSettings<c.SettingsSurvey>().Styles.FigureStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SurveyFigureStyles[styleName];
                        }
                    }
                    else if (civil is a.SurveyNetworkEntity)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // Survey network entities and survey figures both read their defaults
                            // from the survey settings.
                            obj = civilDoc.Settings.GetSettings<c.SettingsSurvey>().Styles.NetworkStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.SurveyNetworkStyles[styleName];
                        }
                    }
                    else if (civil is a.ViewFrame)
                    {
                        if (string.IsNullOrEmpty(styleName) || string.IsNullOrWhiteSpace(styleName))
                        {
                            // This is the last type branch. An entity whose type matches no check
                            // leaves obj at Null and reaches the invalid-style error. A type
                            // matching several checks takes the first one in the chain, so
                            // reordering branches can change which collection is used.
                            obj = civilDoc.Settings.GetSettings<c.SettingsViewFrameGroup>().Styles.ViewFrameStyleId.Value;
                        }
                        else
                        {
                            obj = styleRoot.ViewFrameStyles[styleName];
                        }
                    }

                }
                catch (System.Exception ex)
                {
                    // Lookup errors are logged and absorbed here. obj is only assigned after an
                    // indexer returns, so it is still Null at this point and the check below
                    // reports the style as not valid.
                    Consulting.Log.Instance.Exception(ex, null);
                }

                // Only a resolved id is written, so a failed or skipped lookup never clears the
                // entity's current style.
                if (obj != Autodesk.AutoCAD.DatabaseServices.ObjectId.Null)
                {
                    // The Civil Entity cast is tried first and the CogoPoint cast second. The
                    // assignment sits outside the try block, so an exception thrown by a StyleId
                    // setter leaves this method, and the context is still disposed by the using
                    // block.
                    if (civil is a.Entity)
                    {
                        (civil as a.Entity).StyleId = obj;
                    }
                    else if (civil is a.CogoPoint)
                    {
                        (civil as a.CogoPoint).StyleId = obj;
                    }
                    else
                    {
                        // Reached when a style id was found but the object is neither a Civil
                        // Entity nor a CogoPoint, so nothing is assigned.
                        Consulting.Log.Instance.Error("The item does not support style");
                    }
                }
                else
                {
                    // Covers every path that left obj at Null: log-only label branches, blank
                    // names for MatchLine and Sheet, unmatched types, and lookups that threw.
                    Consulting.Log.Instance.Error("The style is not valid");
                }

            }

            // The same entity instance is returned on every path after the null check, whether its
            // style changed or not, so callers cannot tell success from the return value and must
            // check the log.
            return civil;
            
        }
    }
}
