/*
 * Builds a lookup from style category to the sorted names of the styles in that category.
 * GetDocumentStyles opens one DocumentContext on the current document and takes the style root
 * from CivilApplication.ActiveDocument. It then walks a fixed sequence of style collections. Each
 * block loops over a collection's object ids, opens each object for read through the context's
 * transaction, casts it to StyleBase and records its Name in a scratch list that every block
 * shares. A sorted copy of that list is stored under the category key, and the list is cleared
 * before the next block starts. Each block has its own try/catch, so a failure logs and drops only
 * that category, while an outer catch guards the setup and still returns whatever was collected.
 */
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Consulting;

namespace Autodesk.AutoCAD.DynamoNodes
{
    public partial class DocumentExtensions
    {
        /// <summary>
        /// The attribute makes the method visible in the Dynamo node library. It takes no input and
        /// returns a dictionary. Callers can tell a failed category from an empty one: an empty
        /// collection still gets its key with an empty list, but a category whose read threw has no
        /// key at all. Each key string appears in exactly one Add call, so Dictionary.Add never
        /// meets a duplicate key here. The context is opened on Document.Current.AcDocument, while
        /// the ids come from CivilApplication.ActiveDocument.Styles and are opened through
        /// dc.Transaction.
        /// </summary>
        [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(true)]
        public static Dictionary<string, List<string>> GetDocumentStyles()
        {
            // Created before the outer try so that it can be returned even when the context setup
            // throws. In that case the caller gets an empty dictionary instead of an exception.
            var styleLists = new Dictionary<string, List<string>>();

            // Failures inside a category block are caught in that block. This outer catch
            // therefore mostly sees failures in reading Document.Current, constructing or
            // disposing the DocumentContext, or reading the Styles root.
            try
            {
                // Every GetObject call below goes through dc.Transaction, so the context has to
                // stay open until the last block has read its names. The using block disposes it
                // after the final category, and it also disposes it when an exception escapes to
                // the outer catch.
                using (var dc = new DocumentContext(Document.Current.AcDocument))
                {
                    // Fetched once and shared by all blocks. Each block evaluates its own property
                    // chain or getter call on this object, so an exception from a sub-collection
                    // getter such as LabelStyles, BandStyles or TableStyles is confined to the
                    // block that triggered it.
                    var styles = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles;

                    // Scratch list reused by every block: it is filled during a loop, copied into
                    // the dictionary, then cleared. Because it is shared, the Clear after each
                    // try/catch is what keeps the names of one category out of the next one.
                    List<string> l = new List<string>();

                    // Alignment Styles
                    try
                    {
                        // Each element is an object id. An empty collection makes the loop do
                        // nothing, and the Add below then stores AlignmentStyles with an empty
                        // list instead of leaving the key out.
                        foreach (var id in styles.AlignmentStyles)
                        {
                            // Opened ForRead only, because only Name is read. The as-cast yields
                            // null for an object that is not a StyleBase; reading Name on null
                            // then throws, the catch logs it, and this category gets no key.
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            // Names go into l in the collection's own order. Sorting happens only
                            // when the copy is stored, so the order of ids in the drawing does not
                            // affect the result.
                            l.Add(style.Name);
                        }

                        // OrderBy without a comparer uses the default culture-aware string
                        // comparison, and ToList forces the lazy query into a new list before l is
                        // cleared. For names Standard, Basic, Existing the stored list is Basic,
                        // Existing, Standard. Duplicate names are kept, side by side.
                        styleLists.Add("AlignmentStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e1)
                    {
                        // Logging instead of rethrowing lets the remaining categories still be
                        // read. Any names already added to l before the failure are thrown away by
                        // the Clear below, so a failed category never stores a partial list.
                        Log.Instance.Exception(e1);
                    }
                    // Runs after the try/catch on both paths, so l is empty at the start of the
                    // next block whether this block succeeded or failed.
                    l.Clear();

                    // Assembly Styles
                    try
                    {
                        // Top-level AssemblyStyles collection, stored under its own property name.
                        // l is already empty here because the Clear above ran even if the
                        // alignment block failed.
                        foreach (var id in styles.AssemblyStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // Like the alignment entry, this sorted copy is a separate list, so the
                        // Clear that follows leaves it intact.
                        styleLists.Add("AssemblyStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e2)
                    {
                        Log.Instance.Exception(e2);
                    }
                    l.Clear();

                    // BandStyles.ProfileViewHorizontalGeometryBandStyles
                    try
                    {
                        // First of the band style groups. The ids sit under styles.BandStyles, and
                        // an exception thrown while reading BandStyles itself is caught by this
                        // block rather than the outer one.
                        foreach (var id in styles.BandStyles.ProfileViewHorizontalGeometryBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // Band style keys drop the BandStyles prefix, so this category is looked
                        // up as ProfileViewHorizontalGeometryBandStyles, not
                        // BandStyles.ProfileViewHorizontalGeometryBandStyles.
                        styleLists.Add("ProfileViewHorizontalGeometryBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e3)
                    {
                        Log.Instance.Exception(e3);
                    }
                    l.Clear();

                    // BandStyles.ProfileViewPipeNetworkBandStyles
                    try
                    {
                        // Pipe network bands of profile views. styles.BandStyles is evaluated
                        // again for this block, so a failure in the previous band block does not
                        // stop this one.
                        foreach (var id in styles.BandStyles.ProfileViewPipeNetworkBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // Stored as ProfileViewPipeNetworkBandStyles. An empty band collection
                        // still creates this key with an empty list.
                        styleLists.Add("ProfileViewPipeNetworkBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e4)
                    {
                        Log.Instance.Exception(e4);
                    }
                    l.Clear();

                    //BandStyles.ProfileViewProfileDataBandStyles
                    try
                    {
                        // Profile data bands, opened through the same dc.Transaction that every
                        // block shares.
                        foreach (var id in styles.BandStyles.ProfileViewProfileDataBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // Key ProfileViewProfileDataBandStyles. The sorted copy does not share
                        // storage with l, so the Clear that follows does not empty it.
                        styleLists.Add("ProfileViewProfileDataBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e5)
                    {
                        Log.Instance.Exception(e5);
                    }
                    l.Clear();

                    //BandStyles.ProfileViewSectionalDataBandStyles
                    try
                    {
                        // Sectional data bands. If any id here opens to an object that is not a
                        // StyleBase, Name throws and the whole ProfileViewSectionalDataBandStyles
                        // entry is skipped, not just that one style.
                        foreach (var id in styles.BandStyles.ProfileViewSectionalDataBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // Stored only when the whole loop above completes, because the Add comes
                        // after the foreach.
                        styleLists.Add("ProfileViewSectionalDataBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e6)
                    {
                        Log.Instance.Exception(e6);
                    }
                    l.Clear();

                    //BandStyles.ProfileViewSuperElevationBandStyles
                    try
                    {
                        // Superelevation bands of profile views. The key keeps the capital E of
                        // the property name, ProfileViewSuperElevationBandStyles, while the later
                        // view style key is spelled SuperelevationViewStyles.
                        foreach (var id in styles.BandStyles.ProfileViewSuperElevationBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewSuperElevationBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e7)
                    {
                        Log.Instance.Exception(e7);
                    }
                    l.Clear();

                    //BandStyles.ProfileViewVerticalGeometryBandStyles
                    try
                    {
                        // Vertical geometry bands, the last profile view band group read here,
                        // stored as ProfileViewVerticalGeometryBandStyles.
                        foreach (var id in styles.BandStyles.ProfileViewVerticalGeometryBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewVerticalGeometryBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e8)
                    {
                        Log.Instance.Exception(e8);
                    }
                    l.Clear();
                    
                    //BandStyles.SectionViewSectionDataBandStyles
                    try
                    {
                        // The section view band groups follow. This one reads
                        // SectionViewSectionDataBandStyles and uses that name as its key.
                        foreach (var id in styles.BandStyles.SectionViewSectionDataBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewSectionDataBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e9)
                    {
                        Log.Instance.Exception(e9);
                    }
                    l.Clear();

                    //BandStyles.SectionViewSegmentsBandStyles
                    try
                    {
                        // Segment bands of section views, keyed SectionViewSegmentsBandStyles.
                        // Like every block, it logs and moves on if opening any id throws.
                        foreach (var id in styles.BandStyles.SectionViewSegmentsBandStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewSegmentsBandStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e10)
                    {
                        Log.Instance.Exception(e10);
                    }
                    l.Clear();
                    
                    // BuildingSiteStyles 
                    try
                    {
                        // Back to top-level collections on styles. BuildingSiteStyles is keyed by
                        // its own property name.
                        foreach (var id in styles.BuildingSiteStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("BuildingSiteStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e11)
                    {
                        Log.Instance.Exception(e11);
                    }
                    l.Clear();

                    //CantViewStyles
                    try
                    {
                        // Cant view styles, keyed CantViewStyles. The cant critical point label
                        // styles are a separate entry read later under the AlignmentLabelStyles
                        // prefix.
                        foreach (var id in styles.CantViewStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CantViewStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e12)
                    {
                        Log.Instance.Exception(e12);
                    }
                    l.Clear();

                    //CatchmentStyles
                    try
                    {
                        // Catchment object styles, keyed CatchmentStyles. Catchment label styles
                        // are a separate pair of keys with the CatchmentLabelStyles prefix.
                        foreach (var id in styles.CatchmentStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CatchmentStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e13)
                    {
                        Log.Instance.Exception(e13);
                    }
                    l.Clear();

                    //CodeSetStyles
                    try
                    {
                        // Code set styles, keyed CodeSetStyles. Names are gathered in collection
                        // order and sorted only when stored.
                        foreach (var id in styles.CodeSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CodeSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e14)
                    {
                        Log.Instance.Exception(e14);
                    }
                    l.Clear();

                    //CorridorStyles
                    try
                    {
                        // Corridor styles, stored under CorridorStyles. A throw in this block
                        // leaves CorridorStyles out of the result, but FeatureLineStyles below is
                        // still read.
                        foreach (var id in styles.CorridorStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CorridorStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e15)
                    {
                        Log.Instance.Exception(e15);
                    }
                    l.Clear();

                    //FeatureLineStyles
                    try
                    {
                        // Feature line styles. If two styles share a name, both appear and end up
                        // next to each other after sorting.
                        foreach (var id in styles.FeatureLineStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("FeatureLineStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e16)
                    {
                        Log.Instance.Exception(e16);
                    }
                    l.Clear();

                    //GradingCriteriaSets
                    try
                    {
                        // GradingCriteriaSets goes through the same StyleBase cast as the style
                        // collections. Unlike most top-level keys, its key has no Styles suffix.
                        foreach (var id in styles.GradingCriteriaSets)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GradingCriteriaSets", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e17)
                    {
                        Log.Instance.Exception(e17);
                    }
                    l.Clear();

                    //GradingStyles
                    try
                    {
                        // Grading styles, keyed GradingStyles.
                        foreach (var id in styles.GradingStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GradingStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e18)
                    {
                        Log.Instance.Exception(e18);
                    }
                    l.Clear();

                    //GroupPlotStyles
                    try
                    {
                        // Group plot styles, keyed GroupPlotStyles. A failure here is logged
                        // through Log.Instance, and only this one key is left out.
                        foreach (var id in styles.GroupPlotStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GroupPlotStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e19)
                    {
                        Log.Instance.Exception(e19);
                    }
                    l.Clear();

                    //InterferenceStyles
                    try
                    {
                        // Interference styles, stored under InterferenceStyles.
                        foreach (var id in styles.InterferenceStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("InterferenceStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e20)
                    {
                        Log.Instance.Exception(e20);
                    }
                    l.Clear();

                    //IntersectionStyles
                    try
                    {
                        // Intersection object styles. The intersection location label styles come
                        // later under the IntersectionLabelStyles prefix.
                        foreach (var id in styles.IntersectionStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("IntersectionStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e21)
                    {
                        Log.Instance.Exception(e21);
                    }
                    l.Clear();

                    //LabelSetStyles.AlignmentLabelSetStyles
                    try
                    {
                        // Label set styles live under styles.LabelSetStyles, but their keys drop
                        // that prefix, so this one is stored as AlignmentLabelSetStyles.
                        foreach (var id in styles.LabelSetStyles.AlignmentLabelSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e22)
                    {
                        Log.Instance.Exception(e22);
                    }
                    l.Clear();

                    //LabelSetStyles.ProfileLabelSetStyles
                    try
                    {
                        // Profile label sets, stored as ProfileLabelSetStyles. This is a different
                        // key from the ProfileLabelStyles.* entries that hold individual profile
                        // labels.
                        foreach (var id in styles.LabelSetStyles.ProfileLabelSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e23)
                    {
                        Log.Instance.Exception(e23);
                    }
                    l.Clear();

                    //LabelSetStyles.SectionLabelSetStyles
                    try
                    {
                        // Section label sets, the last of the LabelSetStyles group, keyed
                        // SectionLabelSetStyles.
                        foreach (var id in styles.LabelSetStyles.SectionLabelSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionLabelSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e24)
                    {
                        Log.Instance.Exception(e24);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.CantCriticalPointsLabelStyles
                    try
                    {
                        // Start of the nested LabelStyles tree. Keys here keep the middle group
                        // name but drop the LabelStyles root, which gives
                        // AlignmentLabelStyles.CantCriticalPointsLabelStyles for this path.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.CantCriticalPointsLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.CantCriticalPointsLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e25)
                    {
                        Log.Instance.Exception(e25);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.CurveLabelStyles
                    try
                    {
                        // Alignment curve labels. The chain
                        // styles.LabelStyles.AlignmentLabelStyles is evaluated again in each
                        // block, so a throw anywhere in that chain costs only the current key.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.CurveLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.CurveLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e26)
                    {
                        Log.Instance.Exception(e26);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.DesignSpeedLabelStyles
                    try
                    {
                        // Design speed labels, keyed AlignmentLabelStyles.DesignSpeedLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.DesignSpeedLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.DesignSpeedLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e27)
                    {
                        Log.Instance.Exception(e27);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.GeometryPointLabelStyles
                    try
                    {
                        // Alignment geometry point labels, stored under
                        // AlignmentLabelStyles.GeometryPointLabelStyles. The profile horizontal
                        // geometry point labels are a separate key.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.GeometryPointLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.GeometryPointLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e28)
                    {
                        Log.Instance.Exception(e28);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.LineLabelStyles
                    try
                    {
                        // Alignment line labels. The AlignmentLabelStyles prefix keeps this key,
                        // AlignmentLabelStyles.LineLabelStyles, apart from the parcel, profile and
                        // survey line label keys.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.LineLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.LineLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e29)
                    {
                        Log.Instance.Exception(e29);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.MajorStationLabelStyles
                    try
                    {
                        // Major station labels of alignments, keyed
                        // AlignmentLabelStyles.MajorStationLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.MajorStationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.MajorStationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e30)
                    {
                        Log.Instance.Exception(e30);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.MinorStationLabelStyles
                    try
                    {
                        // Minor station labels of alignments. The profile group has a collection
                        // with the same property name, told apart only by the ProfileLabelStyles
                        // prefix on its key.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.MinorStationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.MinorStationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e31)
                    {
                        Log.Instance.Exception(e31);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.PointOfIntersectionLabelStyles
                    try
                    {
                        // Point of intersection labels, keyed
                        // AlignmentLabelStyles.PointOfIntersectionLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.PointOfIntersectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.PointOfIntersectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e32)
                    {
                        Log.Instance.Exception(e32);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.SpiralLabelStyles
                    try
                    {
                        // Spiral labels, keyed AlignmentLabelStyles.SpiralLabelStyles. The
                        // alignment spiral table styles are read much later under the TableStyles
                        // prefix.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.SpiralLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.SpiralLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e33)
                    {
                        Log.Instance.Exception(e33);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.StationEquationLabelStyles
                    try
                    {
                        // Station equation labels, keyed
                        // AlignmentLabelStyles.StationEquationLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.StationEquationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.StationEquationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e34)
                    {
                        Log.Instance.Exception(e34);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.StationOffsetLabelStyles
                    try
                    {
                        // Station offset labels, keyed
                        // AlignmentLabelStyles.StationOffsetLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.StationOffsetLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.StationOffsetLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e35)
                    {
                        Log.Instance.Exception(e35);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.SuperelevationCriticalPointsLabelStyles
                    try
                    {
                        // Superelevation critical point labels, keyed
                        // AlignmentLabelStyles.SuperelevationCriticalPointsLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.SuperelevationCriticalPointsLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.SuperelevationCriticalPointsLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e36)
                    {
                        Log.Instance.Exception(e36);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.TangentIntersectionLabelStyles
                    try
                    {
                        // Tangent intersection labels, keyed
                        // AlignmentLabelStyles.TangentIntersectionLabelStyles.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.TangentIntersectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.TangentIntersectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e37)
                    {
                        Log.Instance.Exception(e37);
                    }
                    l.Clear();

                    //LabelStyles.AlignmentLabelStyles.VerticalGeometryPointLabelStyles
                    try
                    {
                        // Vertical geometry point labels, the last of the AlignmentLabelStyles
                        // group read here.
                        foreach (var id in styles.LabelStyles.AlignmentLabelStyles.VerticalGeometryPointLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("AlignmentLabelStyles.VerticalGeometryPointLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e38)
                    {
                        Log.Instance.Exception(e38);
                    }
                    l.Clear();

                    //LabelStyles.CatchmentLabelStyles.AreaLabelStyles
                    try
                    {
                        // Catchment area labels, keyed CatchmentLabelStyles.AreaLabelStyles. It
                        // differs from ParcelLabelStyles.AreaLabelStyles only in its prefix.
                        foreach (var id in styles.LabelStyles.CatchmentLabelStyles.AreaLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CatchmentLabelStyles.AreaLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e39)
                    {
                        Log.Instance.Exception(e39);
                    }
                    l.Clear();

                    //LabelStyles.CatchmentLabelStyles.FlowSegmentLabelStyles
                    try
                    {
                        // Catchment flow segment labels, keyed
                        // CatchmentLabelStyles.FlowSegmentLabelStyles.
                        foreach (var id in styles.LabelStyles.CatchmentLabelStyles.FlowSegmentLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("CatchmentLabelStyles.FlowSegmentLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e40)
                    {
                        Log.Instance.Exception(e40);
                    }
                    l.Clear();

                    //LabelStyles.GeneralCurveLabelStyles
                    try
                    {
                        // The general label collections sit directly on LabelStyles with no middle
                        // group, so their keys are the bare property name, here
                        // GeneralCurveLabelStyles.
                        foreach (var id in styles.LabelStyles.GeneralCurveLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralCurveLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e41)
                    {
                        Log.Instance.Exception(e41);
                    }
                    l.Clear();

                    //LabelStyles.GeneralLineLabelStyles
                    try
                    {
                        // General line labels, keyed GeneralLineLabelStyles with no prefix.
                        foreach (var id in styles.LabelStyles.GeneralLineLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralLineLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e42)
                    {
                        Log.Instance.Exception(e42);
                    }
                    l.Clear();

                    //LabelStyles.GeneralLinkLabelStyles
                    try
                    {
                        // General link labels, keyed GeneralLinkLabelStyles. This is a separate
                        // entry from the top-level LinkStyles key.
                        foreach (var id in styles.LabelStyles.GeneralLinkLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralLinkLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e43)
                    {
                        Log.Instance.Exception(e43);
                    }
                    l.Clear();

                    //LabelStyles.GeneralMarkerLabelStyles
                    try
                    {
                        // General marker labels, keyed GeneralMarkerLabelStyles. This is a
                        // separate entry from the top-level MarkerStyles key.
                        foreach (var id in styles.LabelStyles.GeneralMarkerLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralMarkerLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e44)
                    {
                        Log.Instance.Exception(e44);
                    }
                    l.Clear();

                    //LabelStyles.GeneralNoteLabelStyles
                    try
                    {
                        // General note labels, keyed GeneralNoteLabelStyles.
                        foreach (var id in styles.LabelStyles.GeneralNoteLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralNoteLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e45)
                    {
                        Log.Instance.Exception(e45);
                    }
                    l.Clear();

                    //LabelStyles.GeneralShapeLabelStyles 
                    try
                    {
                        // General shape labels, keyed GeneralShapeLabelStyles. This is a separate
                        // entry from the top-level ShapeStyles key.
                        foreach (var id in styles.LabelStyles.GeneralShapeLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("GeneralShapeLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e46)
                    {
                        Log.Instance.Exception(e46);
                    }
                    l.Clear();


                    //LabelStyles.IntersectionLabelStyles.LocationLabelStyles
                    try
                    {
                        // Intersection location labels, keyed
                        // IntersectionLabelStyles.LocationLabelStyles.
                        foreach (var id in styles.LabelStyles.IntersectionLabelStyles.LocationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("IntersectionLabelStyles.LocationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e47)
                    {
                        Log.Instance.Exception(e47);
                    }
                    l.Clear();

                    //LabelStyles.MatchLineLabelStyles.LeftLabelStyles
                    try
                    {
                        // Left match line labels, keyed MatchLineLabelStyles.LeftLabelStyles.
                        foreach (var id in styles.LabelStyles.MatchLineLabelStyles.LeftLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MatchLineLabelStyles.LeftLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e48)
                    {
                        Log.Instance.Exception(e48);
                    }
                    l.Clear();

                    //LabelStyles.MatchLineLabelStyles.RightLabelStyles
                    try
                    {
                        // Right match line labels, keyed MatchLineLabelStyles.RightLabelStyles. A
                        // failure in the left block does not affect this one.
                        foreach (var id in styles.LabelStyles.MatchLineLabelStyles.RightLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MatchLineLabelStyles.RightLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e49)
                    {
                        Log.Instance.Exception(e49);
                    }
                    l.Clear();

                    //LabelStyles.ParcelLabelStyles.AreaLabelStyles
                    try
                    {
                        // Parcel area labels, keyed ParcelLabelStyles.AreaLabelStyles.
                        foreach (var id in styles.LabelStyles.ParcelLabelStyles.AreaLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ParcelLabelStyles.AreaLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e50)
                    {
                        Log.Instance.Exception(e50);
                    }
                    l.Clear();

                    //LabelStyles.ParcelLabelStyles.CurveLabelStyles
                    try
                    {
                        // Parcel curve labels, keyed ParcelLabelStyles.CurveLabelStyles.
                        foreach (var id in styles.LabelStyles.ParcelLabelStyles.CurveLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ParcelLabelStyles.CurveLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e51)
                    {
                        Log.Instance.Exception(e51);
                    }
                    l.Clear();

                    //LabelStyles.ParcelLabelStyles.LineLabelStyles
                    try
                    {
                        // Parcel line labels, keyed ParcelLabelStyles.LineLabelStyles.
                        foreach (var id in styles.LabelStyles.ParcelLabelStyles.LineLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ParcelLabelStyles.LineLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e52)
                    {
                        Log.Instance.Exception(e52);
                    }
                    l.Clear();

                    //LabelStyles.PipeLabelStyles.CrossProfileLabelStyles
                    try
                    {
                        // Gravity pipe crossing profile labels, keyed
                        // PipeLabelStyles.CrossProfileLabelStyles. The pressure pipe equivalent is
                        // read later under PressurePipeLabelStyles.CrossingProfileLabelStyles.
                        foreach (var id in styles.LabelStyles.PipeLabelStyles.CrossProfileLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PipeLabelStyles.CrossProfileLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e53)
                    {
                        Log.Instance.Exception(e53);
                    }
                    l.Clear();

                    //LabelStyles.PipeLabelStyles.CrossSectionLabelStyles
                    try
                    {
                        // Pipe cross section labels, keyed
                        // PipeLabelStyles.CrossSectionLabelStyles.
                        foreach (var id in styles.LabelStyles.PipeLabelStyles.CrossSectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PipeLabelStyles.CrossSectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e54)
                    {
                        Log.Instance.Exception(e54);
                    }
                    l.Clear();

                    //LabelStyles.PipeLabelStyles.PlanProfileLabelStyles
                    try
                    {
                        // Pipe plan and profile labels, keyed
                        // PipeLabelStyles.PlanProfileLabelStyles.
                        foreach (var id in styles.LabelStyles.PipeLabelStyles.PlanProfileLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PipeLabelStyles.PlanProfileLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e55)
                    {
                        Log.Instance.Exception(e55);
                    }
                    l.Clear();

                    //LabelStyles.PointLabelStyles.LabelStyles
                    try
                    {
                        // The point label collection is itself named LabelStyles inside
                        // PointLabelStyles, so the key keeps both parts:
                        // PointLabelStyles.LabelStyles.
                        foreach (var id in styles.LabelStyles.PointLabelStyles.LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PointLabelStyles.LabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e56)
                    {
                        Log.Instance.Exception(e56);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.CurveLabelStyles
                    try
                    {
                        // Profile curve labels, keyed ProfileLabelStyles.CurveLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.CurveLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.CurveLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e57)
                    {
                        Log.Instance.Exception(e57);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.GradeBreakLabelStyles
                    try
                    {
                        // Profile grade break labels, keyed
                        // ProfileLabelStyles.GradeBreakLabelStyles. The section grade break labels
                        // use the SectionLabelStyles prefix instead.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.GradeBreakLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.GradeBreakLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e58)
                    {
                        Log.Instance.Exception(e58);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.HorizontalGeometryPointLabelStyles
                    try
                    {
                        // Profile horizontal geometry point labels, keyed
                        // ProfileLabelStyles.HorizontalGeometryPointLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.HorizontalGeometryPointLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.HorizontalGeometryPointLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e59)
                    {
                        Log.Instance.Exception(e59);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.LineLabelStyles
                    try
                    {
                        // Profile line labels, keyed ProfileLabelStyles.LineLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.LineLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.LineLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e60)
                    {
                        Log.Instance.Exception(e60);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.MajorStationLabelStyles
                    try
                    {
                        // Profile major station labels, keyed
                        // ProfileLabelStyles.MajorStationLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.MajorStationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.MajorStationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e61)
                    {
                        Log.Instance.Exception(e61);
                    }
                    l.Clear();

                    //LabelStyles.ProfileLabelStyles.MinorStationLabelStyles
                    try
                    {
                        // Profile minor station labels, keyed
                        // ProfileLabelStyles.MinorStationLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileLabelStyles.MinorStationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileLabelStyles.MinorStationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e62)
                    {
                        Log.Instance.Exception(e62);
                    }
                    l.Clear();

                    //LabelStyles.ProfileViewLabelStyles.DepthLabelStyles
                    try
                    {
                        // Profile view depth labels, keyed
                        // ProfileViewLabelStyles.DepthLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileViewLabelStyles.DepthLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewLabelStyles.DepthLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e63)
                    {
                        Log.Instance.Exception(e63);
                    }
                    l.Clear();

                    //LabelStyles.ProfileViewLabelStyles.StationElevationLabelStyles
                    try
                    {
                        // Profile view station elevation labels, keyed
                        // ProfileViewLabelStyles.StationElevationLabelStyles.
                        foreach (var id in styles.LabelStyles.ProfileViewLabelStyles.StationElevationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewLabelStyles.StationElevationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e64)
                    {
                        Log.Instance.Exception(e64);
                    }
                    l.Clear();

                    //LabelStyles.ProjectionLabelStyles.ProfileViewProjectionLabelStyles
                    try
                    {
                        // Projection labels in profile views, keyed
                        // ProjectionLabelStyles.ProfileViewProjectionLabelStyles.
                        foreach (var id in styles.LabelStyles.ProjectionLabelStyles.ProfileViewProjectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProjectionLabelStyles.ProfileViewProjectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e65)
                    {
                        Log.Instance.Exception(e65);
                    }
                    l.Clear();

                    //LabelStyles.ProjectionLabelStyles.SectionViewProjectionLabelStyles
                    try
                    {
                        // Projection labels in section views, keyed
                        // ProjectionLabelStyles.SectionViewProjectionLabelStyles.
                        foreach (var id in styles.LabelStyles.ProjectionLabelStyles.SectionViewProjectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProjectionLabelStyles.SectionViewProjectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e66)
                    {
                        Log.Instance.Exception(e66);
                    }
                    l.Clear();

                    //LabelStyles.SampleLineLabelStyles.LabelStyles
                    try
                    {
                        // Sample line labels. The inner collection is named LabelStyles, so the
                        // key is SampleLineLabelStyles.LabelStyles.
                        foreach (var id in styles.LabelStyles.SampleLineLabelStyles.LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SampleLineLabelStyles.LabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e67)
                    {
                        Log.Instance.Exception(e67);
                    }
                    l.Clear();

                    //LabelStyles.SectionLabelStyles.GradeBreakLabelStyles
                    try
                    {
                        // Section grade break labels, keyed
                        // SectionLabelStyles.GradeBreakLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionLabelStyles.GradeBreakLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionLabelStyles.GradeBreakLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e68)
                    {
                        Log.Instance.Exception(e68);
                    }
                    l.Clear();

                    //LabelStyles.SectionLabelStyles.MajorOffsetLabelStyles
                    try
                    {
                        // Section major offset labels, keyed
                        // SectionLabelStyles.MajorOffsetLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionLabelStyles.MajorOffsetLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionLabelStyles.MajorOffsetLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e69)
                    {
                        Log.Instance.Exception(e69);
                    }
                    l.Clear();

                    //LabelStyles.SectionLabelStyles.MinorOffsetLabelStyles
                    try
                    {
                        // Section minor offset labels, keyed
                        // SectionLabelStyles.MinorOffsetLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionLabelStyles.MinorOffsetLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionLabelStyles.MinorOffsetLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e70)
                    {
                        Log.Instance.Exception(e70);
                    }
                    l.Clear();

                    //LabelStyles.SectionLabelStyles.SegmentLabelStyles
                    try
                    {
                        // Section segment labels, keyed SectionLabelStyles.SegmentLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionLabelStyles.SegmentLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionLabelStyles.SegmentLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e71)
                    {
                        Log.Instance.Exception(e71);
                    }
                    l.Clear();

                    //LabelStyles.SectionViewLabelStyles.GradeLabelStyles
                    try
                    {
                        // Section view grade labels, keyed
                        // SectionViewLabelStyles.GradeLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionViewLabelStyles.GradeLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewLabelStyles.GradeLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e72)
                    {
                        Log.Instance.Exception(e72);
                    }
                    l.Clear();

                    //LabelStyles.SectionViewLabelStyles.OffsetElevationLabelStyles
                    try
                    {
                        // Section view offset elevation labels, keyed
                        // SectionViewLabelStyles.OffsetElevationLabelStyles.
                        foreach (var id in styles.LabelStyles.SectionViewLabelStyles.OffsetElevationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewLabelStyles.OffsetElevationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e73)
                    {
                        Log.Instance.Exception(e73);
                    }
                    l.Clear();

                    //LabelStyles.StructureLabelStyles.LabelStyles
                    try
                    {
                        // Structure labels. The inner collection is named LabelStyles, so the key
                        // is StructureLabelStyles.LabelStyles.
                        foreach (var id in styles.LabelStyles.StructureLabelStyles.LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("StructureLabelStyles.LabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e74)
                    {
                        Log.Instance.Exception(e74);
                    }
                    l.Clear();

                    //LabelStyles.SurfaceLabelStyles.ContourLabelStyles
                    try
                    {
                        // Surface contour labels, keyed SurfaceLabelStyles.ContourLabelStyles.
                        foreach (var id in styles.LabelStyles.SurfaceLabelStyles.ContourLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurfaceLabelStyles.ContourLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e75)
                    {
                        Log.Instance.Exception(e75);
                    }
                    l.Clear();

                    //LabelStyles.SurfaceLabelStyles.SlopeLabelStyles
                    try
                    {
                        // Surface slope labels, keyed SurfaceLabelStyles.SlopeLabelStyles.
                        foreach (var id in styles.LabelStyles.SurfaceLabelStyles.SlopeLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurfaceLabelStyles.SlopeLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e76)
                    {
                        Log.Instance.Exception(e76);
                    }
                    l.Clear();

                    //LabelStyles.SurfaceLabelStyles.SpotElevationLabelStyles
                    try
                    {
                        // Surface spot elevation labels, keyed
                        // SurfaceLabelStyles.SpotElevationLabelStyles.
                        foreach (var id in styles.LabelStyles.SurfaceLabelStyles.SpotElevationLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurfaceLabelStyles.SpotElevationLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e77)
                    {
                        Log.Instance.Exception(e77);
                    }
                    l.Clear();

                    //LabelStyles.SurfaceLabelStyles.WatershedLabelStyles
                    try
                    {
                        // Surface watershed labels, keyed SurfaceLabelStyles.WatershedLabelStyles.
                        foreach (var id in styles.LabelStyles.SurfaceLabelStyles.WatershedLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurfaceLabelStyles.WatershedLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e78)
                    {
                        Log.Instance.Exception(e78);
                    }
                    l.Clear();

                    //LabelStyles.ViewFrameLabelStyles.LabelStyles
                    try
                    {
                        // View frame labels, keyed ViewFrameLabelStyles.LabelStyles. This is the
                        // last LabelStyles property chain before the blocks return to top-level
                        // collections.
                        foreach (var id in styles.LabelStyles.ViewFrameLabelStyles.LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ViewFrameLabelStyles.LabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e79)
                    {
                        Log.Instance.Exception(e79);
                    }
                    l.Clear();

                    //LinkStyles
                    try
                    {
                        // Top-level link styles, keyed LinkStyles with no prefix.
                        foreach (var id in styles.LinkStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("LinkStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e80)
                    {
                        Log.Instance.Exception(e80);
                    }
                    l.Clear();

                    //MarkerStyles
                    try
                    {
                        // Top-level marker styles, keyed MarkerStyles.
                        foreach (var id in styles.MarkerStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MarkerStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e81)
                    {
                        Log.Instance.Exception(e81);
                    }
                    l.Clear();

                    //MassHaulLineStyles
                    try
                    {
                        // Mass haul line styles, keyed MassHaulLineStyles.
                        foreach (var id in styles.MassHaulLineStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MassHaulLineStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e82)
                    {
                        Log.Instance.Exception(e82);
                    }
                    l.Clear();

                    //MassHaulViewStyles
                    try
                    {
                        // Mass haul view styles, keyed MassHaulViewStyles. This block follows the
                        // same pattern as the others.
                        foreach(var id in styles.MassHaulViewStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MassHaulViewStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e83)
                    {
                        Log.Instance.Exception(e83);
                    }
                    l.Clear();

                    //MatchLineStyles
                    try
                    {
                        // Match line object styles, keyed MatchLineStyles. The match line label
                        // keys carry the MatchLineLabelStyles prefix instead.
                        foreach (var id in styles.MatchLineStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("MatchLineStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e84)
                    {
                        Log.Instance.Exception(e84);
                    }
                    l.Clear();

                    //ParcelStyles
                    try
                    {
                        // Parcel styles, keyed ParcelStyles.
                        foreach (var id in styles.ParcelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ParcelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e85)
                    {
                        Log.Instance.Exception(e85);
                    }
                    l.Clear();

                    //PipeRuleSetStyles
                    try
                    {
                        // Pipe rule sets, keyed PipeRuleSetStyles. They are read with the same
                        // StyleBase cast as the display styles.
                        foreach (var id in styles.PipeRuleSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PipeRuleSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e86)
                    {
                        Log.Instance.Exception(e86);
                    }
                    l.Clear();

                    //PipeStyles
                    try
                    {
                        // Gravity pipe styles, keyed PipeStyles. Pressure pipe styles come from a
                        // getter call further down under PressurePipeStyles.
                        foreach (var id in styles.PipeStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PipeStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e87)
                    {
                        Log.Instance.Exception(e87);
                    }
                    l.Clear();

                    //PointCloudStyles
                    try
                    {
                        // Point cloud styles, keyed PointCloudStyles.
                        foreach (var id in styles.PointCloudStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PointCloudStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e88)
                    {
                        Log.Instance.Exception(e88);
                    }
                    l.Clear();

                    //PointStyles
                    try
                    {
                        // Point styles, keyed PointStyles.
                        foreach (var id in styles.PointStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PointStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e89)
                    {
                        Log.Instance.Exception(e89);
                    }
                    l.Clear();

                    //ProfileStyles
                    try
                    {
                        // Profile styles, keyed ProfileStyles.
                        foreach (var id in styles.ProfileStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e90)
                    {
                        Log.Instance.Exception(e90);
                    }
                    l.Clear();

                    //ProfileViewBandSetStyles
                    try
                    {
                        // Profile view band sets, keyed ProfileViewBandSetStyles. The individual
                        // band styles are the ProfileView*BandStyles keys stored earlier.
                        foreach (var id in styles.ProfileViewBandSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewBandSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e91)
                    {
                        Log.Instance.Exception(e91);
                    }
                    l.Clear();

                    //ProfileViewStyles
                    try
                    {
                        // Profile view styles, keyed ProfileViewStyles.
                        foreach (var id in styles.ProfileViewStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProfileViewStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e92)
                    {
                        Log.Instance.Exception(e92);
                    }
                    l.Clear();

                    //ProjectionStyles
                    try
                    {
                        // Projection styles, keyed ProjectionStyles.
                        foreach (var id in styles.ProjectionStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ProjectionStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e93)
                    {
                        Log.Instance.Exception(e93);
                    }
                    l.Clear();

                    //SampleLineStyles
                    try
                    {
                        // Sample line styles, keyed SampleLineStyles.
                        foreach (var id in styles.SampleLineStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SampleLineStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e94)
                    {
                        Log.Instance.Exception(e94);
                    }
                    l.Clear();

                    //SectionStyles
                    try
                    {
                        // Section styles, keyed SectionStyles.
                        foreach (var id in styles.SectionStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e95)
                    {
                        Log.Instance.Exception(e95);
                    }
                    l.Clear();

                    //SectionViewBandSetStyles
                    try
                    {
                        // Section view band sets, keyed SectionViewBandSetStyles.
                        foreach (var id in styles.SectionViewBandSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewBandSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e96)
                    {
                        Log.Instance.Exception(e96);
                    }
                    l.Clear();

                    //SectionViewStyles
                    try
                    {
                        // Section view styles, keyed SectionViewStyles.
                        foreach (var id in styles.SectionViewStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SectionViewStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e97)
                    {
                        Log.Instance.Exception(e97);
                    }
                    l.Clear();

                    //ShapeStyles
                    try
                    {
                        // Shape styles, keyed ShapeStyles.
                        foreach (var id in styles.ShapeStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ShapeStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e98)
                    {
                        Log.Instance.Exception(e98);
                    }
                    l.Clear();

                    //SheetStyles
                    try
                    {
                        // Sheet styles, keyed SheetStyles.
                        foreach (var id in styles.SheetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SheetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e99)
                    {
                        Log.Instance.Exception(e99);
                    }
                    l.Clear();

                    //SlopePatternStyles
                    try
                    {
                        // Slope pattern styles, keyed SlopePatternStyles.
                        foreach (var id in styles.SlopePatternStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SlopePatternStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e100)
                    {
                        Log.Instance.Exception(e100);
                    }
                    l.Clear();

                    //StructureRuleSetStyles
                    try
                    {
                        // Structure rule sets, keyed StructureRuleSetStyles.
                        foreach (var id in styles.StructureRuleSetStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("StructureRuleSetStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e101)
                    {
                        Log.Instance.Exception(e101);
                    }
                    l.Clear();

                    //StructureStyles
                    try
                    {
                        // Structure styles, keyed StructureStyles.
                        foreach (var id in styles.StructureStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("StructureStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e102)
                    {
                        Log.Instance.Exception(e102);
                    }
                    l.Clear();

                    //SuperelevationViewStyles
                    try
                    {
                        // Superelevation view styles, keyed SuperelevationViewStyles, with a
                        // lower-case e.
                        foreach (var id in styles.SuperelevationViewStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SuperelevationViewStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e103)
                    {
                        Log.Instance.Exception(e103);
                    }
                    l.Clear();

                    //SurfaceStyles
                    try
                    {
                        // Surface styles, keyed SurfaceStyles.
                        foreach (var id in styles.SurfaceStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurfaceStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e104)
                    {
                        Log.Instance.Exception(e104);
                    }
                    l.Clear();

                    //SurveyFigureStyles
                    try
                    {
                        // Survey figure styles, keyed SurveyFigureStyles.
                        foreach (var id in styles.SurveyFigureStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurveyFigureStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e105)
                    {
                        Log.Instance.Exception(e105);
                    }
                    l.Clear();

                    //SurveyNetworkStyles
                    try
                    {
                        // Survey network styles, keyed SurveyNetworkStyles.
                        foreach (var id in styles.SurveyNetworkStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurveyNetworkStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e106)
                    {
                        Log.Instance.Exception(e106);
                    }
                    l.Clear();

                    //TableStyles.AlignmentCurveTableStyles
                    try
                    {
                        // Table style keys keep the TableStyles prefix, unlike the band and label
                        // set groups, so this one is TableStyles.AlignmentCurveTableStyles.
                        foreach (var id in styles.TableStyles.AlignmentCurveTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.AlignmentCurveTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e107)
                    {
                        Log.Instance.Exception(e107);
                    }
                    l.Clear();

                    //TableStyles.AlignmentLineTableStyles
                    try
                    {
                        // Alignment line tables, keyed TableStyles.AlignmentLineTableStyles.
                        foreach (var id in styles.TableStyles.AlignmentLineTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.AlignmentLineTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e108)
                    {
                        Log.Instance.Exception(e108);
                    }
                    l.Clear();

                    //TableStyles.AlignmentSegmentTableStyles
                    try
                    {
                        // Alignment segment tables, keyed TableStyles.AlignmentSegmentTableStyles.
                        foreach (var id in styles.TableStyles.AlignmentSegmentTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.AlignmentSegmentTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e109)
                    {
                        Log.Instance.Exception(e109);
                    }
                    l.Clear();

                    //TableStyles.AlignmentSpiralTableStyles
                    try
                    {
                        // Alignment spiral tables, keyed TableStyles.AlignmentSpiralTableStyles.
                        foreach (var id in styles.TableStyles.AlignmentSpiralTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.AlignmentSpiralTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e110)
                    {
                        Log.Instance.Exception(e110);
                    }
                    l.Clear();

                    //TableStyles.ParcelAreaTableStyles
                    try
                    {
                        // Parcel area tables, keyed TableStyles.ParcelAreaTableStyles.
                        foreach (var id in styles.TableStyles.ParcelAreaTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.ParcelAreaTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e111)
                    {
                        Log.Instance.Exception(e111);
                    }
                    l.Clear();

                    //TableStyles.ParcelCurveTableStyles
                    try
                    {
                        // Parcel curve tables, keyed TableStyles.ParcelCurveTableStyles.
                        foreach (var id in styles.TableStyles.ParcelCurveTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.ParcelCurveTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e112)
                    {
                        Log.Instance.Exception(e112);
                    }
                    l.Clear();

                    //TableStyles.ParcelLineTableStyles
                    try
                    {
                        // Parcel line tables, keyed TableStyles.ParcelLineTableStyles.
                        foreach (var id in styles.TableStyles.ParcelLineTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.ParcelLineTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e113)
                    {
                        Log.Instance.Exception(e113);
                    }
                    l.Clear();

                    //TableStyles.ParcelSegmentTableStyles
                    try
                    {
                        // Parcel segment tables, keyed TableStyles.ParcelSegmentTableStyles.
                        foreach (var id in styles.TableStyles.ParcelSegmentTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.ParcelSegmentTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e114)
                    {
                        Log.Instance.Exception(e114);
                    }
                    l.Clear();

                    //TableStyles.PipeTableStyles
                    try
                    {
                        // Pipe tables, keyed TableStyles.PipeTableStyles.
                        foreach (var id in styles.TableStyles.PipeTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.PipeTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e115)
                    {
                        Log.Instance.Exception(e115);
                    }
                    l.Clear();

                    //TableStyles.PointTableStyles 
                    try
                    {
                        // Point tables, keyed TableStyles.PointTableStyles.
                        foreach (var id in styles.TableStyles.PointTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.PointTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e116)
                    {
                        Log.Instance.Exception(e116);
                    }
                    l.Clear();

                    //TableStyles.QuantityTakeoffMaterialTableStyles
                    try
                    {
                        // Quantity takeoff material tables, keyed
                        // TableStyles.QuantityTakeoffMaterialTableStyles.
                        foreach (var id in styles.TableStyles.QuantityTakeoffMaterialTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.QuantityTakeoffMaterialTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e117)
                    {
                        Log.Instance.Exception(e117);
                    }
                    l.Clear();

                    //TableStyles.QuantityTakeoffTotalVolumeTableStyles
                    try
                    {
                        // Quantity takeoff total volume tables, keyed
                        // TableStyles.QuantityTakeoffTotalVolumeTableStyles.
                        foreach (var id in styles.TableStyles.QuantityTakeoffTotalVolumeTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.QuantityTakeoffTotalVolumeTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e118)
                    {
                        Log.Instance.Exception(e118);
                    }
                    l.Clear();

                    //TableStyles.SectionViewMaterialTableStyles
                    try
                    {
                        // Section view material tables, keyed
                        // TableStyles.SectionViewMaterialTableStyles.
                        foreach (var id in styles.TableStyles.SectionViewMaterialTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SectionViewMaterialTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e119)
                    {
                        Log.Instance.Exception(e119);
                    }
                    l.Clear();

                    //TableStyles.SectionViewTotalVolumeTableStyles
                    try
                    {
                        // Section view total volume tables, keyed
                        // TableStyles.SectionViewTotalVolumeTableStyles.
                        foreach (var id in styles.TableStyles.SectionViewTotalVolumeTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SectionViewTotalVolumeTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e120)
                    {
                        Log.Instance.Exception(e120);
                    }
                    l.Clear();

                    //TableStyles.StructureTableStyles
                    try
                    {
                        // Structure tables, keyed TableStyles.StructureTableStyles.
                        foreach (var id in styles.TableStyles.StructureTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.StructureTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e121)
                    {
                        Log.Instance.Exception(e121);
                    }
                    l.Clear();

                    //TableStyles.SurfaceContourTableStyles
                    try
                    {
                        // Surface contour tables, keyed TableStyles.SurfaceContourTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceContourTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceContourTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e122)
                    {
                        Log.Instance.Exception(e122);
                    }
                    l.Clear();

                    //TableStyles.SurfaceDirectionTableStyles
                    try
                    {
                        // Surface direction tables, keyed TableStyles.SurfaceDirectionTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceDirectionTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceDirectionTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e123)
                    {
                        Log.Instance.Exception(e123);
                    }
                    l.Clear();

                    //TableStyles.SurfaceElevationTableStyles
                    try
                    {
                        // Surface elevation tables, keyed TableStyles.SurfaceElevationTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceElevationTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceElevationTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e124)
                    {
                        Log.Instance.Exception(e124);
                    }
                    l.Clear();

                    //TableStyles.SurfaceSlopeArrowContourTableStyles
                    try
                    {
                        // Surface slope arrow contour tables, keyed
                        // TableStyles.SurfaceSlopeArrowContourTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceSlopeArrowContourTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceSlopeArrowContourTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e125)
                    {
                        Log.Instance.Exception(e125);
                    }
                    l.Clear();

                    //TableStyles.SurfaceSlopeTableStyles
                    try
                    {
                        // Surface slope tables, keyed TableStyles.SurfaceSlopeTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceSlopeTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceSlopeTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e126)
                    {
                        Log.Instance.Exception(e126);
                    }
                    l.Clear();

                    //TableStyles.SurfaceUserDefinedContourTableStyles
                    try
                    {
                        // Surface user-defined contour tables, keyed
                        // TableStyles.SurfaceUserDefinedContourTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceUserDefinedContourTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceUserDefinedContourTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e127)
                    {
                        Log.Instance.Exception(e127);
                    }
                    l.Clear();

                    //TableStyles.SurfaceWatershedTableStyles
                    try
                    {
                        // Surface watershed tables, the last TableStyles entry, keyed
                        // TableStyles.SurfaceWatershedTableStyles.
                        foreach (var id in styles.TableStyles.SurfaceWatershedTableStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("TableStyles.SurfaceWatershedTableStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e128)
                    {
                        Log.Instance.Exception(e128);
                    }
                    l.Clear();

                    //ViewFrameStyles
                    try
                    {
                        // View frame object styles, keyed ViewFrameStyles.
                        foreach (var id in styles.ViewFrameStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("ViewFrameStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e129)
                    {
                        Log.Instance.Exception(e129);
                    }
                    l.Clear();

                    //PressureAppurtenanceStyles
                    try
                    {
                        // The pressure network collections are obtained through method calls on
                        // styles rather than properties. An exception from the call itself lands
                        // in this block's catch, which drops only PressureAppurtenanceStyles.
                        foreach (var id in styles.GetPressureAppurtenanceStyles())
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        // The key drops the Get prefix of the method name and is just
                        // PressureAppurtenanceStyles.
                        styleLists.Add("PressureAppurtenanceStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e130)
                    {
                        Log.Instance.Exception(e130);
                    }
                    l.Clear();

                    //PressureFittingStyles
                    try
                    {
                        // Pressure fitting styles, obtained from GetPressureFittingStyles() and
                        // keyed PressureFittingStyles.
                        foreach (var id in styles.GetPressureFittingStyles())
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressureFittingStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e131)
                    {
                        Log.Instance.Exception(e131);
                    }
                    l.Clear();

                    //PressurePipeStyles
                    try
                    {
                        // Pressure pipe styles, obtained from GetPressurePipeStyles() and keyed
                        // PressurePipeStyles.
                        foreach (var id in styles.GetPressurePipeStyles())
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressurePipeStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e132)
                    {
                        Log.Instance.Exception(e132);
                    }
                    l.Clear();

                    //PressureAppurtenanceLabelStyles.LabelStyles
                    try
                    {
                        // The appurtenance label collection is the LabelStyles member of the
                        // object GetPressureAppurtenanceLabelStyles() returns. Its key keeps
                        // neither LabelStyles part and is just PressureAppurtenanceLabelStyles.
                        foreach (var id in styles.LabelStyles.GetPressureAppurtenanceLabelStyles().LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressureAppurtenanceLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e133)
                    {
                        Log.Instance.Exception(e133);
                    }
                    l.Clear();

                    //PressureFittingLabelStyles.LabelStyles
                    try
                    {
                        // Pressure fitting labels, read from the LabelStyles member and keyed
                        // PressureFittingLabelStyles.
                        foreach (var id in styles.LabelStyles.GetPressureFittingLabelStyles().LabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressureFittingLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e134)
                    {
                        Log.Instance.Exception(e134);
                    }
                    l.Clear();

                    //PressurePipeLabelStyles.PlanProfileLabelStyles
                    try
                    {
                        // GetPressurePipeLabelStyles() is called separately in each of the three
                        // pressure pipe blocks. The plan and profile collection is stored under
                        // the bare PressurePipeLabelStyles key, while the other two add a suffix.
                        foreach (var id in styles.LabelStyles.GetPressurePipeLabelStyles().PlanProfileLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressurePipeLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e135)
                    {
                        Log.Instance.Exception(e135);
                    }
                    l.Clear();

                    //PressurePipeLabelStyles.CrossingProfileLabelStyles
                    try
                    {
                        // Pressure pipe crossing profile labels, from a fresh
                        // GetPressurePipeLabelStyles() call, keyed
                        // PressurePipeLabelStyles.CrossingProfileLabelStyles.
                        foreach (var id in styles.LabelStyles.GetPressurePipeLabelStyles().CrossingProfileLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressurePipeLabelStyles.CrossingProfileLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e136)
                    {
                        Log.Instance.Exception(e136);
                    }
                    l.Clear();

                    //PressurePipeLabelStyles.CrossingSectionLabelStyles
                    try
                    {
                        // Pressure pipe crossing section labels, keyed
                        // PressurePipeLabelStyles.CrossingSectionLabelStyles.
                        foreach (var id in styles.LabelStyles.GetPressurePipeLabelStyles().CrossingSectionLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("PressurePipeLabelStyles.CrossingSectionLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e137)
                    {
                        Log.Instance.Exception(e137);
                    }
                    l.Clear();

                    //LabelStyles.SurveyLabelStyles.CurveLabelStyles
                    try
                    {
                        // Survey label groups come from GetSurveyLabelStyles(), which is called
                        // again in each of the three blocks. This one is keyed
                        // SurveyLabelStyles.CurveLabelStyles.
                        foreach (var id in styles.LabelStyles.GetSurveyLabelStyles().CurveLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurveyLabelStyles.CurveLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e138)
                    {
                        Log.Instance.Exception(e138);
                    }
                    l.Clear();

                    //LabelStyles.SurveyLabelStyles.FigureLabelStyles
                    try
                    {
                        // Survey figure labels, keyed SurveyLabelStyles.FigureLabelStyles. This is
                        // separate from the top-level SurveyFigureStyles object styles.
                        foreach (var id in styles.LabelStyles.GetSurveyLabelStyles().FigureLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurveyLabelStyles.FigureLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e139)
                    {
                        Log.Instance.Exception(e139);
                    }
                    l.Clear();

                    //LabelStyles.SurveyLabelStyles.LineLabelStyles
                    try
                    {
                        // Survey line labels, the last category read, keyed
                        // SurveyLabelStyles.LineLabelStyles.
                        foreach (var id in styles.LabelStyles.GetSurveyLabelStyles().LineLabelStyles)
                        {
                            var style = dc.Transaction.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as StyleBase;
                            l.Add(style.Name);
                        }

                        styleLists.Add("SurveyLabelStyles.LineLabelStyles", l.OrderBy(x => x).ToList());
                    }
                    catch (System.Exception e140)
                    {
                        Log.Instance.Exception(e140);
                    }
                    // The last Clear leaves l empty. The dictionary holds only the separate sorted
                    // copies, so nothing stored depends on l after this point.
                    l.Clear();
                }
            }
            catch (System.Exception e)
            {
                // Reached only for failures outside the per-category blocks, such as in context
                // creation, the Styles root or disposal. The exception is logged and not rethrown.
                Log.Instance.Exception(e);
            }
            // Returned on every path. Depending on where a failure happened, it holds all
            // categories, some of them, or none.
            return styleLists;
        }
    }
}
