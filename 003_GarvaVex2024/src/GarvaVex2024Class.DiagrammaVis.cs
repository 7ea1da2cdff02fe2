/*
 * Builds sight-distance diagrams for the current alignment in Civil 3D and shows them in profile
 * views. diagrammaVis turns two lists of per-station samples, one for the DX side and one for the
 * SX side, into three layout profiles per side: a step profile marking where the effective
 * distance meets the required one, a required-distance line and an effective-distance line. A null
 * list erases that side's profiles instead. The opened profiles are kept in the shared m_Vis*
 * fields, and CreateVisibilityProfileView reads them, so diagrammaVis has to run first within the
 * same transaction. CreateVisibilityProfileView then finds or creates one view per chosen side,
 * hides the diagram profiles in unrelated views, sets the elevation range and style, removes label
 * groups through cancellaPendenze and cancellaVel, and points the bottom bands at the current
 * side's profiles.
 */
using System;
using System.IO;
using System.Data.SqlClient;
using System.Collections.Generic;
using acadApp = Autodesk.AutoCAD.ApplicationServices.Application;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Colors;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.Settings;
#pragma warning disable CS0168
#pragma warning disable CA1416
namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        /// <summary>
        /// Builds or removes the DX and SX profile sets. tipoDiagramma and corsia are used only in
        /// profile names. datiVis is walked from first to last sample and datiVisR from last to
        /// first. Any SystemException, including an empty list, stops the method and is reported
        /// only as an editor message.
        /// </summary>
        public void diagrammaVis(List<subDatiVis> datiVis, List<subDatiVis> datiVisR, string tipoDiagramma, string corsia)
        {
            try
            {
                // Relies on a transaction the caller has already started. TopTransaction is null
                // when none is open, and the first GetObject then throws into the catch below.
                Autodesk.AutoCAD.DatabaseServices.Transaction ts = m_TransactionManager.TopTransaction;
                {
                    // Overwrites the shared PROFILE_NAME field as a side effect. With alignment
                    // "Asse", label "L" and type "T" it becomes "Asse - L - T", and the DX step
                    // profile is looked up as "Asse - L - T - DX" followed by corsia.
                    PROFILE_NAME = m_Alignment.Name + " - " + PROFILE_LABEL_VIS_NAME + " - " + tipoDiagramma;
                    // All six ids are looked up before branching, because both the create path and
                    // the erase path need them. ObjectId.Null means no profile of that exact name
                    // exists on the alignment.
                    ObjectId VisProfileId = getProfiloID(PROFILE_NAME + " - DX" + corsia);
                    ObjectId VisProfileIdR = getProfiloID(PROFILE_NAME + " - SX" + corsia);
                    ObjectId VisEffProfileId = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità effettiva");
                    ObjectId VisEffProfileIdR = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità effettiva");
                    ObjectId VisMinProfileId = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità richiesta");
                    ObjectId VisMinProfileIdR = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità richiesta");
                    if (datiVis != null)
                    {
                        // New profiles are created on the alignment's own layer. All three
                        // profiles on a side share one label set, while each gets its own style.
                        string sLayer = m_Alignment.Layer;
                        // Creo il profilo sel non esiste
                        if (VisProfileId == ObjectId.Null)
                            VisProfileId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia, m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                        if (VisEffProfileId == ObjectId.Null)
                            VisEffProfileId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - " + "Visibilità effettiva", m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VISEFF_NAME, PROFILE_LABELSET_VIS_NAME);
                        if (VisMinProfileId == ObjectId.Null)
                            VisMinProfileId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - " + "Visibilità richiesta", m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VISMIN_NAME, PROFILE_LABELSET_VIS_NAME);
                        // Clearing the entities makes a rerun replace the old geometry rather than
                        // append to it. The fields keep the opened objects for
                        // CreateVisibilityProfileView.
                        m_VisProfile = ts.GetObject(VisProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisProfile.Entities.Clear();
                        m_VisEffProfile = ts.GetObject(VisEffProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisEffProfile.Entities.Clear();
                        m_VisMinProfile = ts.GetObject(VisMinProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisMinProfile.Entities.Clear();
                        // Step elevation for DX. The step runs between 40 and 41, while the SX
                        // step uses 20 to 21, so the two step profiles sit at different heights.
                        float iQuota = 40;
                        Point2d oStart, oEnd;
                        // An empty list throws here. The exception is a SystemException and is
                        // caught below, after the three profiles have already been cleared. A
                        // single sample skips both loops and leaves the profiles empty.
                        subDatiVis f = datiVis[0];
                        // t is true while the effective sight distance is at least the required
                        // one.
                        bool t = (f.MinimumSightDistance <= f.SightDistance);
                        // Run-length pass. A tangent is emitted only when the condition changes or
                        // the last sample is reached, and it ends at the first sample of the next
                        // run. Example: stations 0, 10, 20, 30 with t = true, true, false, false.
                        // At i=2 the tangent runs from 0 to 20 rising 40→41, then at i=3 (the last
                        // sample) from 20 to 30 falling 41→40.
                        for (int i = 1; i < datiVis.Count; i++)
                        {
                            subDatiVis s = datiVis[i];
                            if (t != (s.MinimumSightDistance <= s.SightDistance) || i == datiVis.Count - 1)
                            {
                                // Slope encodes the state: a rising tangent means the required
                                // distance is met over that run, and a falling tangent means it is
                                // not.
                                if (t)
                                {
                                    oStart = new Point2d(f.StartStation, iQuota);
                                    oEnd = new Point2d(s.StartStation, iQuota + 1);
                                }
                                else
                                {
                                    oStart = new Point2d(f.StartStation, iQuota + 1);
                                    oEnd = new Point2d(s.StartStation, iQuota);
                                }
                                // The returned tangent is not used further. Consecutive tangents
                                // share their joining station, so the step profile stays
                                // continuous.
                                Autodesk.Civil.DatabaseServices.ProfileTangent oProfileTangent = m_VisProfile.Entities.AddFixedTangent(oStart, oEnd);
                                f = s;
                                t = (f.MinimumSightDistance <= f.SightDistance);
                            }
                        }
                        // Second pass restarts at the first sample and adds one segment per
                        // consecutive pair to both the required and the effective profiles, using
                        // each distance directly as the elevation. Example: (station 0, required
                        // 50, effective 80) to (station 10, 55, 70) gives required 0,50→10,55 and
                        // effective 0,80→10,70.
                        f = datiVis[0];
                        for (int i = 1; i < datiVis.Count; i++)
                        {
                            subDatiVis s = datiVis[i];
                            oStart = new Point2d(f.StartStation, f.MinimumSightDistance);
                            oEnd = new Point2d(s.StartStation, s.MinimumSightDistance);
                            Autodesk.Civil.DatabaseServices.ProfileTangent oProfileTangent = m_VisMinProfile.Entities.AddFixedTangent(oStart, oEnd);
                            oStart = new Point2d(f.StartStation, f.SightDistance);
                            oEnd = new Point2d(s.StartStation, s.SightDistance);
                            oProfileTangent = m_VisEffProfile.Entities.AddFixedTangent(oStart, oEnd);
                            f = s;
                        }
                    }
                    else
                    {
                        // A null datiVis removes the DX profiles that exist. Profiles that were
                        // never found are simply skipped.
                        if(VisProfileId != ObjectId.Null)
                        {
                            m_VisProfile = ts.GetObject(VisProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisProfile.Erase();
                        }
                        if (VisEffProfileId != ObjectId.Null)
                        {
                            m_VisEffProfile = ts.GetObject(VisEffProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisEffProfile.Erase();
                        }
                        if (VisMinProfileId != ObjectId.Null)
                        {
                            m_VisMinProfile = ts.GetObject(VisMinProfileId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisMinProfile.Erase();
                        }
                        // The fields are nulled even when nothing was erased, so
                        // CreateVisibilityProfileView does not pick up profiles from an earlier
                        // call. Its min/max and id collection skip null fields.
                        m_VisProfile = null;
                        m_VisEffProfile = null;
                        m_VisMinProfile = null;
                    }

                    // Mirrors the DX branch with three differences: the SX names and the _R styles
                    // for the effective and required profiles, step elevations of 20 to 21, and a
                    // walk from the last sample down to the first.
                    if (datiVisR != null)
                    {
                        string sLayer = m_Alignment.Layer;
                        // Creo il profilo sel non esiste
                        if (VisProfileIdR == ObjectId.Null)
                            VisProfileIdR = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia, m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                        if (VisEffProfileIdR == ObjectId.Null)
                            VisEffProfileIdR = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - " + "Visibilità effettiva", m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VISEFF_R_NAME, PROFILE_LABELSET_VIS_NAME);
                        if (VisMinProfileIdR == ObjectId.Null)
                            VisMinProfileIdR = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - " + "Visibilità richiesta", m_CivilDoc, m_Alignment.Name, sLayer, PROFILE_STYLE_VISMIN_R_NAME, PROFILE_LABELSET_VIS_NAME);
                        m_VisProfileR = ts.GetObject(VisProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisProfileR.Entities.Clear();
                        m_VisEffProfileR = ts.GetObject(VisEffProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisEffProfileR.Entities.Clear();
                        m_VisMinProfileR = ts.GetObject(VisMinProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                        m_VisMinProfileR.Entities.Clear();
                        float iQuota = 20;
                        Point2d oStart, oEnd;
                        // Starts from the last element, so an empty datiVisR throws here into the
                        // catch below.
                        subDatiVis f = datiVisR[datiVisR.Count - 1];
                        bool t = (f.MinimumSightDistance <= f.SightDistance);
                        // Backward run-length pass. It ends at index 0, where the final run is
                        // closed. Each tangent starts at the higher-index sample f and ends at the
                        // lower-index sample s.
                        for (int i = datiVisR.Count - 2; i >= 0; i--)
                        {
                            subDatiVis s = datiVisR[i];
                            if (t != (s.MinimumSightDistance <= s.SightDistance) || i == 0)
                            {
                                if (t)
                                {
                                    oStart = new Point2d(f.StartStation, iQuota);
                                    oEnd = new Point2d(s.StartStation, iQuota + 1);
                                }
                                else
                                {
                                    oStart = new Point2d(f.StartStation, iQuota + 1);
                                    oEnd = new Point2d(s.StartStation, iQuota);
                                }
                                Autodesk.Civil.DatabaseServices.ProfileTangent oProfileTangent = m_VisProfileR.Entities.AddFixedTangent(oStart, oEnd);
                                f = s;
                                t = (f.MinimumSightDistance <= f.SightDistance);
                            }
                        }
                        // Pairs adjacent samples from the end of the list, starting each segment
                        // at the later index, to build the SX required and effective profiles.
                        f = datiVisR[datiVisR.Count - 1];
                        for (int i = datiVisR.Count - 2; i >= 0; i--)
                        {
                            subDatiVis s = datiVisR[i];
                            oStart = new Point2d(f.StartStation, f.MinimumSightDistance);
                            oEnd = new Point2d(s.StartStation, s.MinimumSightDistance);
                            Autodesk.Civil.DatabaseServices.ProfileTangent oProfileTangent = m_VisMinProfileR.Entities.AddFixedTangent(oStart, oEnd);
                            oStart = new Point2d(f.StartStation, f.SightDistance);
                            oEnd = new Point2d(s.StartStation, s.SightDistance);
                            oProfileTangent = m_VisEffProfileR.Entities.AddFixedTangent(oStart, oEnd);
                            f = s;
                        }
                    }
                    else
                    {
                        // A null datiVisR removes the SX profiles that exist and then nulls the SX
                        // fields, for the same reason as on the DX side.
                        if (VisProfileIdR != ObjectId.Null)
                        {
                            m_VisProfileR = ts.GetObject(VisProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisProfileR.Erase();
                        }
                        if (VisEffProfileIdR != ObjectId.Null)
                        {
                            m_VisEffProfileR = ts.GetObject(VisEffProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisEffProfileR.Erase();
                        }
                        if (VisMinProfileIdR != ObjectId.Null)
                        {
                            m_VisMinProfileR = ts.GetObject(VisMinProfileIdR, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                            m_VisMinProfileR.Erase();
                        }
                        m_VisProfileR = null;
                        m_VisEffProfileR = null;
                        m_VisMinProfileR = null;
                    }
                }
            }
            catch (System.SystemException ex)
            {
                // Convert.ToChar(10) appends a line feed. The method returns normally, so the
                // caller cannot tell that the build failed, and changes made before the exception
                // remain in the transaction.
                m_Editor.WriteMessage("Errore creazione diagramma Visibilità (" + ex.Message + ")" + Convert.ToChar(10).ToString());
            }
        }

        /// <summary>
        /// Linear scan over the profiles of m_Alignment only. Returns the id of the first profile
        /// whose name matches exactly, using ordinal case-sensitive string equality, or
        /// ObjectId.Null when none matches. Each profile is opened for write inside the caller's
        /// top transaction.
        /// </summary>
        public ObjectId getProfiloID(string nome)
        {
            ObjectId rc = ObjectId.Null;
            Autodesk.AutoCAD.DatabaseServices.Transaction ts = m_TransactionManager.TopTransaction;
            {
                ObjectIdCollection oProfileIdCol = m_Alignment.GetProfileIds();
                foreach (ObjectId oProfileID in oProfileIdCol)
                {
                    Autodesk.Civil.DatabaseServices.Profile m_Profile = ts.GetObject(oProfileID, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Profile;
                    if (m_Profile.Name == nome)
                    {
                        rc = oProfileID;
                        break;
                    }
                }
            }
            return rc;
        }

        /// <summary>
        /// Shows the profiles built by diagrammaVis, read through the shared m_Vis* fields. andata
        /// selects the DX pass and ritorno the SX pass. The method always returns true; failures
        /// appear only as editor messages.
        /// </summary>
        public bool CreateVisibilityProfileView(bool andata, bool ritorno, string tipoDiagramma, string corsia)
        {
            try
            {
                Autodesk.AutoCAD.DatabaseServices.Transaction ts = m_TransactionManager.TopTransaction;
                {
                    double DiagrammaMin = 0;
                    double DiagrammaMax = 0;
                    string NameProfileViewStyle = "";
                    Double Dist = 0;
                    string NameStyle = "";
                    ObjectId VisProfileId = ObjectId.Null;
                    ObjectId VisProfileIdR = ObjectId.Null;
                    ObjectId VisEffProfileId = ObjectId.Null;
                    ObjectId VisEffProfileIdR = ObjectId.Null;
                    ObjectId VisMinProfileId = ObjectId.Null;
                    ObjectId VisMinProfileIdR = ObjectId.Null;
                    // DX step profile seeds the range. The SX step profile then replaces the
                    // minimum outright and sets the maximum only if it is still 0. The required
                    // and effective profiles only widen the range. Example: DX step 40–41, SX step
                    // 20–21, required 50–120, effective 30–200 gives Min 20 and Max 200. With no
                    // profiles at all both stay 0.
                    if (m_VisProfile != null)
                    {
                        VisProfileId = m_VisProfile.Id;
                        DiagrammaMin = m_VisProfile.ElevationMin;
                        DiagrammaMax = m_VisProfile.ElevationMax;
                    }
                    if (m_VisProfileR != null)
                    {
                        VisProfileIdR = m_VisProfileR.Id;
                        DiagrammaMin = m_VisProfileR.ElevationMin;
                        if (DiagrammaMax == 0) DiagrammaMax = m_VisProfileR.ElevationMax;
                    }
                    if (m_VisMinProfile != null)
                    {
                        VisMinProfileId = m_VisMinProfile.Id;
                        if (m_VisMinProfile.ElevationMin < DiagrammaMin)
                            DiagrammaMin = m_VisMinProfile.ElevationMin;
                        if (m_VisMinProfile.ElevationMax > DiagrammaMax)
                            DiagrammaMax = m_VisMinProfile.ElevationMax;
                    }
                    if (m_VisEffProfile != null)
                    {
                        VisEffProfileId = m_VisEffProfile.Id;
                        if (m_VisEffProfile.ElevationMin < DiagrammaMin)
                            DiagrammaMin = m_VisEffProfile.ElevationMin;
                        if (m_VisEffProfile.ElevationMax > DiagrammaMax)
                            DiagrammaMax = m_VisEffProfile.ElevationMax;
                    }
                    if (m_VisMinProfileR != null)
                    {
                        VisMinProfileIdR = m_VisMinProfileR.Id;
                        if (m_VisMinProfileR.ElevationMin < DiagrammaMin)
                            DiagrammaMin = m_VisMinProfileR.ElevationMin;
                        if (m_VisMinProfileR.ElevationMax > DiagrammaMax)
                            DiagrammaMax = m_VisMinProfileR.ElevationMax;
                    }
                    if (m_VisEffProfileR != null)
                    {
                        VisEffProfileIdR = m_VisEffProfileR.Id;
                        if (m_VisEffProfileR.ElevationMin < DiagrammaMin)
                            DiagrammaMin = m_VisEffProfileR.ElevationMin;
                        if (m_VisEffProfileR.ElevationMax > DiagrammaMax)
                            DiagrammaMax = m_VisEffProfileR.ElevationMax;
                    }
                    Dist = 0.15;
                    // A false result is reported as the style already existing. The run continues
                    // either way, and the same holds for the two checks below.
                    if (!CreateProfileViewStyle(PROFILE_VIEW_STYLE_VIS_NAME))
                    {
                        m_Editor.WriteMessage("Stile profilo " + PROFILE_VIEW_STYLE_VIS_NAME + " esistente!" + Convert.ToChar(10).ToString());
                    }
                    if (!CreateProfileViewStyle(PROFILE_VIEW_STYLE_VIS_NAME_R))
                    {
                        m_Editor.WriteMessage("Stile profilo " + PROFILE_VIEW_STYLE_VIS_NAME_R + " esistente!" + Convert.ToChar(10).ToString());
                    }
                    if (!CreateBandStyleSet(PROFILEVIEW_BANDSET_STYLE_VIS_NAME))
                    {
                        m_Editor.WriteMessage("Stile profilo finca esistente" + Convert.ToChar(10).ToString());
                    }

                    // Fetched once before the loop. A view created during the DX pass is therefore
                    // absent during the SX pass. Its name would match the diagram names anyway, so
                    // the hiding step would leave it alone.
                    ObjectIdCollection oProfileViewIdCol = m_Alignment.GetProfileViewIds();
                    ObjectId oProfileViewId = ObjectId.Null;
                    Autodesk.Civil.DatabaseServices.ProfileView oProfileView = null;
                    string sverso = "";
                    // Fixed text used only in the insertion-point prompt, for both sides.
                    string sTitle = "sinistra";
                    // i=0 is the DX pass and i=1 the SX pass. Both flags true runs 0 and 1, andata
                    // alone runs 0, ritorno alone runs 1, and neither gives start 1 and end 0, so
                    // no pass runs.
                    for (int i = andata ? 0 : 1; i <= (ritorno ? 1 : 0); i++)
                    {
                        if (i == 0)
                        {
                            sverso = "DX";
                            NameProfileViewStyle = PROFILE_VIEW_STYLE_VIS_NAME;
                        }
                        else
                        {
                            sverso = "SX";
                            NameProfileViewStyle = PROFILE_VIEW_STYLE_VIS_NAME_R;
                        }
                        // Overwrites the shared PROFILE_VIEW_NAME field. The actual view name adds
                        // " - " and the alignment name, which is the form compared and created
                        // below.
                        PROFILE_VIEW_NAME = "Diagramma visibilità - " + tipoDiagramma + " - Corsia " + sverso + corsia;
                        ProfileView oProfileViewMain = null;
                        foreach (ObjectId id in oProfileViewIdCol)
                        {
                            oProfileView = ts.GetObject(id, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.ProfileView;
                            // Views for this diagram type and lane, in either direction, are not
                            // hidden here. Only the current direction's view becomes the main view.
                            if (oProfileView.Name == ("Diagramma visibilità - " + tipoDiagramma + " - Corsia DX" + corsia + " - " + m_Alignment.Name) ||
                                oProfileView.Name == ("Diagramma visibilità - " + tipoDiagramma + " - Corsia SX" + corsia + " - " + m_Alignment.Name))
                            {
                                // Only an exact name match with the current side becomes the main
                                // view. If several views carry that name, the last one scanned
                                // wins.
                                if (oProfileView.Name == (PROFILE_VIEW_NAME + " - " + m_Alignment.Name))
                                    oProfileViewMain = oProfileView;
                            }
                            else
                            {
                                // In every other view of the alignment, the overrides for all six
                                // diagram profiles are set to not draw, so the diagrams appear
                                // only in their own views.
                                Autodesk.Civil.DatabaseServices.ProfileOverrideCollection oProfileOverrides = oProfileView.GraphOverrides;
                                foreach (Autodesk.Civil.DatabaseServices.ProfileOverride oProfileOverride in oProfileOverrides)
                                {
                                    if (oProfileOverride.ProfileId == VisProfileId ||
                                        oProfileOverride.ProfileId == VisProfileIdR ||
                                        oProfileOverride.ProfileId == VisEffProfileId ||
                                        oProfileOverride.ProfileId == VisEffProfileIdR ||
                                        oProfileOverride.ProfileId == VisMinProfileId ||
                                        oProfileOverride.ProfileId == VisMinProfileIdR)
                                    {
                                        oProfileOverride.Draw = false;
                                    }
                                }
                            }
                        }
                        // rc records whether a main view is available for this side, either found
                        // or newly created.
                        bool rc = false;
                        // Cerco nel disegno se esiste già la vista profilo del diagramma
                        if (oProfileViewMain == null)
                        {
                            // Verifico se è stato specificato un punto valido
                            PromptPointOptions oPrOptions = new PromptPointOptions("\nSpecificare punto di inserimento per " + PROFILE_VIEW_NAME + " (punto basso/" + sTitle + ")");
                            // Cancelling the prompt leaves m_position unchanged. Because it is a
                            // field, a point picked in an earlier pass or call is reused.
                            PromptPointResult oPrPointResult = m_Editor.GetPoint(oPrOptions);
                            if (oPrPointResult.Status == PromptStatus.OK)
                            {
                                m_position = oPrPointResult.Value;
                            }

                            // The origin counts as "no point". No view is created and this side is
                            // skipped, which also happens if the user picks exactly 0,0,0.
                            if (m_position.X != 0 || m_position.Y != 0 || m_position.Z != 0)
                            {
                                // The view is created with the band set style and placed at the
                                // picked point on the alignment.
                                oProfileViewId = Autodesk.Civil.DatabaseServices.ProfileView.Create(m_CivilDoc, PROFILE_VIEW_NAME + " - " + m_Alignment.Name, PROFILEVIEW_BANDSET_STYLE_VIS_NAME, m_Alignment.Name, m_position);
                                oProfileViewMain = ts.GetObject(oProfileViewId, OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.ProfileView;
                                rc = true;
                            }
                        }
                        else rc = true;
                        if (rc)
                        {
                            // In the main view, only the current side's three profiles are drawn
                            // and every other override is hidden, including the other side's. Null
                            // ids from missing profiles match no override.
                            Autodesk.Civil.DatabaseServices.ProfileOverrideCollection oProfileOverrides = oProfileViewMain.GraphOverrides;
                            foreach (Autodesk.Civil.DatabaseServices.ProfileOverride oProfileOverride in oProfileOverrides)
                            {
                                if (i == 0)
                                {
                                    if (oProfileOverride.ProfileId != VisProfileId &&
                                        oProfileOverride.ProfileId != VisEffProfileId &&
                                        oProfileOverride.ProfileId != VisMinProfileId)
                                    {
                                        oProfileOverride.Draw = false;
                                    }
                                    else
                                    {
                                        oProfileOverride.Draw = true;
                                    }
                                }
                                else
                                {
                                    if (oProfileOverride.ProfileId != VisProfileIdR &&
                                        oProfileOverride.ProfileId != VisEffProfileIdR &&
                                        oProfileOverride.ProfileId != VisMinProfileIdR)
                                    {
                                        oProfileOverride.Draw = false;
                                    }
                                    else
                                    {
                                        oProfileOverride.Draw = true;
                                    }
                                }
                            }
                            // Assegno un intervallo di elevazione visibile
                            oProfileViewMain.ElevationRangeMode = Autodesk.Civil.DatabaseServices.ElevationRangeType.UserSpecified;
                            // Pads the range by 10% of each bound's magnitude. Abs keeps negative
                            // bounds padding outward. Example: Min 20 and Max 200 give 18 and 220.
                            oProfileViewMain.ElevationMin = DiagrammaMin - Math.Abs(DiagrammaMin) * 0.1;
                            oProfileViewMain.ElevationMax = DiagrammaMax + Math.Abs(DiagrammaMax) * 0.1;
                            // Assegno la descrizione
                            oProfileViewMain.Description = PROFILE_VIEW_NAME + m_Alignment.Name;
                            // Assegno lo stile
                            oProfileViewMain.StyleName = NameProfileViewStyle;
                            // Clears line and PVI label groups for all six profile ids, from both
                            // sides and including null ids. Both helpers swallow their own
                            // exceptions, so a missing profile does not stop the run.
                            cancellaPendenze(oProfileViewMain.Id, VisProfileId, ts);
                            cancellaPendenze(oProfileViewMain.Id, VisProfileIdR, ts);
                            cancellaPendenze(oProfileViewMain.Id, VisEffProfileId, ts);
                            cancellaPendenze(oProfileViewMain.Id, VisEffProfileIdR, ts);
                            cancellaPendenze(oProfileViewMain.Id, VisMinProfileId, ts);
                            cancellaPendenze(oProfileViewMain.Id, VisMinProfileIdR, ts);
                            cancellaVel(oProfileViewMain.Id, VisProfileId, ts);
                            cancellaVel(oProfileViewMain.Id, VisProfileIdR, ts);
                            cancellaVel(oProfileViewMain.Id, VisEffProfileId, ts);
                            cancellaVel(oProfileViewMain.Id, VisEffProfileIdR, ts);
                            cancellaVel(oProfileViewMain.Id, VisMinProfileId, ts);
                            cancellaVel(oProfileViewMain.Id, VisMinProfileIdR, ts);

                            // Riallineo la vista profilo
                            RXClass profileDataBandClass = SystemObjects.ClassDictionary["AeccDbProfileDataBandLabeling"] as RXClass;

                            Autodesk.Civil.DatabaseServices.ProfileViewBandItemCollection oBands;
                            // Bottom bands are matched by style name and retargeted to the current
                            // side's profiles. Reading m_VisProfile.Id or m_VisProfileR.Id needs
                            // that field set by diagrammaVis; otherwise the exception ends the
                            // whole method at the catch below.
                            oBands = oProfileViewMain.Bands.GetBottomBandItems();
                            foreach (Autodesk.Civil.DatabaseServices.ProfileViewBandItem BandProfiloVis in oBands)
                            {
                                Autodesk.Civil.DatabaseServices.Styles.BandStyle BandProfiloStyle = ts.GetObject(BandProfiloVis.BandStyleId, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Styles.BandStyle;
                                if (i == 0)
                                {
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VIS_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = m_VisProfile.Id;
                                    }
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VISEFF_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = VisEffProfileId;
                                    }
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VISMIN_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = VisMinProfileId;
                                    }
                                }
                                else
                                {
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VIS_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = m_VisProfileR.Id;
                                    }
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VISEFF_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = VisEffProfileIdR;
                                    }
                                    if (BandProfiloStyle.Name == PROFILE_BAND_STYLE_VISMIN_NAME)
                                    {
                                        BandProfiloVis.Profile1Id = VisMinProfileIdR;
                                    }
                                }
                            }
                            // Edits to the band items take effect only once the collection is set
                            // back on the view.
                            oProfileViewMain.Bands.SetBottomBandItems(oBands);
                            m_Editor.WriteMessage("Vista profilo creata!" + Convert.ToChar(10).ToString());
                        }
                    }
                }
            }
            catch (System.SystemException ex)
            {
                // The exception text is not shown, and execution falls through to return true.
                m_Editor.WriteMessage("Errore creazione vista profilo!" + Convert.ToChar(10).ToString());
            }
            return true;
        }
        /// <summary>
        /// Erases every PVI label group that GetAvailableLabelGroupIds reports for the view and
        /// profile pair. Any SystemException is swallowed without a message, so a failing lookup or
        /// erase leaves the remaining groups in place.
        /// </summary>
        public void cancellaVel(ObjectId ViewId, ObjectId ProfileId, Autodesk.AutoCAD.DatabaseServices.Transaction ts)
        {
            try
            {
                ObjectIdCollection objectsToDelete = ProfilePVILabelGroup.GetAvailableLabelGroupIds(ViewId, ProfileId);
                foreach (ObjectId x in objectsToDelete)
                {
                    ProfilePVILabelGroup lb1 = ts.GetObject(x, OpenMode.ForWrite) as ProfilePVILabelGroup;
                    lb1.Erase();
                }
            }
            catch (System.SystemException)
            {
            }
        }
        /// <summary>
        /// Same pattern as cancellaVel, but for line label groups. Each group is erased in the
        /// caller's transaction, and any SystemException is silently ignored, leaving the remaining
        /// groups in place.
        /// </summary>
        public void cancellaPendenze(ObjectId ViewId, ObjectId ProfileId, Autodesk.AutoCAD.DatabaseServices.Transaction ts)
        {
            try
            {
                ObjectIdCollection objectsToDelete = ProfileLineLabelGroup.GetAvailableLabelGroupIds(ViewId, ProfileId);
                foreach (ObjectId x in objectsToDelete)
                {
                    ProfileLineLabelGroup lb1 = ts.GetObject(x, OpenMode.ForWrite) as ProfileLineLabelGroup;
                    lb1.Erase();
                }
            }
            catch (System.SystemException)
            {
            }
        }
    }
}
