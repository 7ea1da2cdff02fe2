/*
 * Exposes AutoCAD plot settings to Dynamo as static nodes. Each node either lists values from the
 * shared PlotSettingsValidator and the active drawing, or applies settings to the active drawing.
 * The list nodes (style sheets, devices, named plot styles, media for a device) supply valid
 * strings for SetPlotStyles. SetPlotStyles builds a temporary PlotSettings, fills it field by
 * field through the validator, and copies the result onto the current layout inside a
 * DocumentContext.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.DesignScript.Runtime;
using Autodesk.DesignScript.Geometry;
using Autodesk.Consulting;

namespace Autodesk.AutoCAD.DynamoNodes
{
    /// <summary>
    /// The class is hidden from the Dynamo library, but each method marked visible still appears
    /// there as a standalone node.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public class PlotStyle
    {
        /// <summary>
        /// Return the PlotStyles
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<String> GetPlotStyles()
        {
            // The validator returns a non-generic collection, so Cast<String> is needed before
            // ToList can produce the typed list.
            return Autodesk.AutoCAD.DatabaseServices.PlotSettingsValidator.Current.GetPlotStyleSheetList().Cast<String>().ToList();
        }

        /// <summary>
        /// returns true if the drawing is color dependent.
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static bool IsPlotColorDependent()
        {
            // The value comes straight from the active drawing's database PlotStyleMode, so the
            // answer follows whichever document is current when the node runs.
            return Document.Current.AcDocument.Database.PlotStyleMode;
            
        }

        /// <summary>
        /// Set the plot styles. This only works for color independent drawings!!!
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static bool SetPlotStyles(String deviceName, 
            String mediaName, 
            String styleSheetName,
            string customScale = "1:100",
            bool centered = true,
            Autodesk.DesignScript.Geometry.Point origin = null,
            String paperUnits = "Millimeters",
            string rotation = "Degrees000",
            string plotType = "Layout",
            string plotViewName = "Viewport",
            Autodesk.DesignScript.Geometry.Point plotAreaMin = null,
            Autodesk.DesignScript.Geometry.Point plotAreaMax = null
            )
        {
            // All work happens only when IsPlotColorDependent returns false; otherwise nothing is
            // changed and the method falls straight to the return.
            if (!IsPlotColorDependent())
            {
                //parse the string.
                double N = 1;
                // These defaults give a 1:100 scale whenever customScale does not split into
                // exactly two parts.
                double D = 100;
                // Spaces are stripped before splitting, so "1 : 50" becomes "1:50", giving parts
                // "1" and "50" and a scale of N=1, D=50.
                var parts = customScale.Replace(" ", "").Split(new string[] { ":" }, StringSplitOptions.None);
                if (parts.Count() == 2)
                {
                    N = Convert.ToDouble(parts[0]);
                    D = Convert.ToDouble(parts[1]);
                }

                // The PlotSettings object is only a scratch holder; it is disposed after its
                // values are copied to the layout.
                using (var ps = new Autodesk.AutoCAD.DatabaseServices.PlotSettings(true))
                {
                    var psv = AutoCAD.DatabaseServices.PlotSettingsValidator.Current;
                    // Defaults come first so that every field left unset, or whose setter fails
                    // below, still holds a valid value.
                    psv.SetDefaultPlotConfig(ps); //initialize the PS to default.

                    //set the media.
                    try
                    {
                        // Each setter has its own try block, so one rejected value is logged and
                        // skipped while the remaining settings are still applied.
                        psv.SetCanonicalMediaName(ps, mediaName);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //set the styles.
                    try
                    {
                        psv.SetCurrentStyleSheet(ps, styleSheetName);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //set the custom scale
                    try
                    {
                        psv.SetCustomPrintScale(ps, new AutoCAD.DatabaseServices.CustomScale(N, D));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //set centered
                    try
                    {
                        psv.SetPlotCentered(ps, centered);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //plot configuration name printer and mediaName
                    try
                    {
                        // Device and media are set together here, after the media-only call above.
                        psv.SetPlotConfigurationName(ps, deviceName, mediaName);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //set the plot origin
                    try
                    {
                        // A null origin falls back to the Dynamo origin point (0,0,0); only X and
                        // Y reach AutoCAD through ToPoint2d.
                        if (origin == null) origin = DesignScript.Geometry.Point.Origin();
                        psv.SetPlotOrigin(ps, GeometryConversion.DynamoToAutoCAD.ToPoint2d(origin));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //Set Paper units
                    try
                    {
                        // Enum.Parse needs the exact member name, for example "Millimeters"; an
                        // unknown name throws, which is logged, and the default unit stays.
                        psv.SetPlotPaperUnits(ps, (AutoCAD.DatabaseServices.PlotPaperUnit)Enum.Parse(typeof(AutoCAD.DatabaseServices.PlotPaperUnit), paperUnits));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }


                    //rotation
                    try
                    {
                        // The default "Degrees000" must match a PlotRotation member name for the
                        // same reason.
                        psv.SetPlotRotation(ps, (AutoCAD.DatabaseServices.PlotRotation)Enum.Parse(typeof(AutoCAD.DatabaseServices.PlotRotation), rotation.ToString()));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //plot type
                    try
                    {
                        // The plotType string chooses what area is plotted, and it governs which
                        // of the next two settings apply.
                        psv.SetPlotType(ps, (AutoCAD.DatabaseServices.PlotType)Enum.Parse(typeof(AutoCAD.DatabaseServices.PlotType), plotType));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    //plot type view name
                    try
                    {
                        // plotViewName is passed on unchanged; if the validator rejects the name,
                        // the error is logged.
                        psv.SetPlotViewName(ps, plotViewName);
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    try
                    {
                        // The window area is set only when both corners are given, built as
                        // Extents2d(minX, minY, maxX, maxY) from their X and Y values.
                        if (plotAreaMin != null && plotAreaMax != null)
                            psv.SetPlotWindowArea(ps, new AutoCAD.DatabaseServices.Extents2d(plotAreaMin.X, plotAreaMin.Y, plotAreaMax.X, plotAreaMax.Y));
                    }
                    catch (Exception e)
                    {
                        Log.Instance.Exception(e);
                    }

                    // The settings are copied to the current layout.
                    using (var dc = new DynamoApp.Services.DocumentContext(Document.Current.AcDocument))
                    {
                        var layoutManager = DatabaseServices.LayoutManager.Current;
                        // The current layout is opened for write in the context's transaction so
                        // that CopyFrom can overwrite its plot settings with the scratch object.
                        var layout = (DatabaseServices.Layout)dc.Transaction.GetObject(layoutManager.GetLayoutId(layoutManager.CurrentLayout), DatabaseServices.OpenMode.ForWrite);
                        layout.CopyFrom(ps);
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Retuns a list of available plot styles as a list
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<String> GetPlotStyleNames()
        {
            List<string> style = new List<string>();

            using (var dc = new DynamoApp.Services.DocumentContext(Document.Current.AcDocument))
            {
                // Named plot styles are kept in a dictionary on the database; its entry keys are
                // the style names.
                var ss = dc.Database.PlotStyleNameDictionaryId;
                var dd = dc.Transaction.GetObject(ss, DatabaseServices.OpenMode.ForRead) as DatabaseServices.DBDictionary;
                foreach (var de in dd)
                {
                    // Only the keys are collected, so the returned list holds names, not object
                    // ids.
                    style.Add(de.Key);
                }
            }
            return style;
        }

        /// <summary>
        /// retrun list of printer devices
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<String> GetPlotDevices()
        {
            return Autodesk.AutoCAD.DatabaseServices.PlotSettingsValidator.Current.GetPlotDeviceList().Cast<String>().ToList();
        }

        /// <summary>
        /// returns a list of paper sizes available to a printer
        /// </summary>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        public static IList<String> GetCanonicalMedia(string deviceName = null)
        {
            var result = new List<string>();
            using (var ps = new Autodesk.AutoCAD.DatabaseServices.PlotSettings(true))
            {
                var psv = Autodesk.AutoCAD.DatabaseServices.PlotSettingsValidator.Current;
                // With no device given, media are listed for the default plot configuration;
                // otherwise the device is set with a null media name.
                if (String.IsNullOrEmpty(deviceName)) psv.SetDefaultPlotConfig(ps);
                else psv.SetPlotConfigurationName(ps, deviceName,null);
                // The media names depend on the device configured on ps just above, so the two
                // calls must stay in this order.
                foreach (string mediaName in psv.GetCanonicalMediaNameList(ps))
                {
                    result.Add(mediaName);
                }
                
            }
            return result;
        }
    }
}
