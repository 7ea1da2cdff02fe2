/*
 * Builds the sight-distance profile views for an alignment and computes stopping sight distances
 * along it in both travel directions. CreateVisibilityProfileView reads the visibility, effective
 * and minimum profiles held in class fields and takes their common elevation range. For each
 * requested side it reuses or creates a named profile view, shows only that side's profiles, and
 * binds the bottom data bands to them. calcolaVisibilitaArresto and
 * calcolaVisibilitaArrestoRitorno walk a list of sight-distance samples, read speed from one
 * profile and grade from another at each sample's start station, and store the resulting distances
 * back into the list, optionally appending each distance to a text file. The view method works
 * inside a transaction the caller has already started, and it needs m_Alignment set beforehand.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Microsoft.VisualBasic;
using OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.IO;
using System.Runtime.CompilerServices;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
	{        
        /// <summary>
        /// andata asks for the DX view (pass 0) and ritorno for the SX view (pass 1); if both are
        /// false, the loop body never runs. tipoCalcolo "R" adds the ramp profiles and the ramp
        /// band set, "C" picks the cycle band set, and any other value picks the base set.
        /// tipoDiagramma and corsia only go into the view name. The method returns true whenever it
        /// returns.
        /// </summary>
        public bool CreateVisibilityProfileView(bool andata, bool ritorno, string tipoDiagramma, string corsia, string tipoCalcolo)
        {
            try
            {
                // TopTransaction is the caller's open transaction. Every object here is opened
                // through it and nothing is committed, so the caller decides whether the changes
                // are kept.
                Transaction myT = m_TransactionManager.TopTransaction;
                {
                    // Both bounds start at 0 and are only widened, so the range contains 0 unless
                    // m_VisProfile exists and seeds them with its own limits. Example: with
                    // m_VisProfile null and every other profile between 80 and 120, the range is 0
                    // to 120.
                    double trueMinElevation = 0, trueMaxElevation = 0;
                    string profileName = "";

                    // Find existing profile and profile view names.

                    //prendiamo tutti i profili di visibilità a seconda di tipo calcolo
                    ObjectId visProfileId = ObjectId.Null, visRRampeProfileId = ObjectId.Null,
                             visRProfileId = ObjectId.Null, visRRRampeProfileId = ObjectId.Null, minProfileId = ObjectId.Null,
                             minProfileRampeId = ObjectId.Null, effProfileId = ObjectId.Null, minProfileRId = ObjectId.Null,
                             minProfileRRampeId = ObjectId.Null, effProfileRId= ObjectId.Null;
                    // Each profile that is present contributes its id and can widen the range. An
                    // absent profile leaves its id as ObjectId.Null.
                    if (m_VisProfile != null)
                    {
                        visProfileId = m_VisProfile.Id;
                        trueMinElevation = m_VisProfile.ElevationMin;
                        trueMaxElevation = m_VisProfile.ElevationMax;
                    }
                    // Ramp profiles count only when tipoCalcolo is "R". Otherwise their ids stay
                    // Null and their elevations do not widen the range.
                    if (m_VisProfileRampe != null && tipoCalcolo == "R")
                    {
                        visRRampeProfileId = m_VisProfileRampe.Id;
                        if (m_VisProfileRampe.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisProfileRampe.ElevationMin;
                        }
                        if (m_VisProfileRampe.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisProfileRampe.ElevationMax;
                        }
                    }
                    // The R-suffixed fields are the counterparts that pass 1 (SX) shows and binds
                    // to bands, while pass 0 (DX) uses the unsuffixed ones.
                    if (m_VisProfileR != null)
                    {
                        visRProfileId = m_VisProfileR.Id;
                        if (m_VisProfileR.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisProfileR.ElevationMin;
                        }
                        if (m_VisProfileR.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisProfileR.ElevationMax;
                        }
                    }
                    if (m_VisProfileRRampe != null && tipoCalcolo == "R")
                    {
                        visRRRampeProfileId = m_VisProfileRRampe.Id;
                        if (m_VisProfileRRampe.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisProfileRRampe.ElevationMin;
                        }
                        if (m_VisProfileRRampe.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisProfileRRampe.ElevationMax;
                        }
                    }
                    if (m_VisMinProfile != null)
                    {
                        minProfileId = m_VisMinProfile.Id;
                        if (m_VisMinProfile.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisMinProfile.ElevationMin;
                        }
                        if (m_VisMinProfile.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisMinProfile.ElevationMax;
                        }
                    }
                    if (m_VisMinProfileRampe != null && tipoCalcolo == "R")
                    {
                        minProfileRampeId = m_VisMinProfileRampe.Id;
                        if (m_VisMinProfileRampe.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisMinProfileRampe.ElevationMin;
                        }
                        if (m_VisMinProfileRampe.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisMinProfileRampe.ElevationMax;
                        }
                    }
                    if (m_VisEffProfile != null)
                    {
                        effProfileId = m_VisEffProfile.Id;
                        if (m_VisEffProfile.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisEffProfile.ElevationMin;
                        }
                        if (m_VisEffProfile.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisEffProfile.ElevationMax;
                        }
                    }
                    if (m_VisMinProfileR != null)
                    {
                        minProfileRId = m_VisMinProfileR.Id;
                        if (m_VisMinProfileR.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisMinProfileR.ElevationMin;
                        }
                        if (m_VisMinProfileR.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisMinProfileR.ElevationMax;
                        }
                    }
                    if (m_VisMinProfileRRampe != null && tipoCalcolo == "R")
                    {
                        minProfileRRampeId = m_VisMinProfileRRampe.Id;
                        if (m_VisMinProfileRRampe.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisMinProfileRRampe.ElevationMin;
                        }
                        if (m_VisMinProfileRRampe.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisMinProfileRRampe.ElevationMax;
                        }
                    }
                    if (m_VisEffProfileR != null)
                    {
                        effProfileRId = m_VisEffProfileR.Id;
                        if (m_VisEffProfileR.ElevationMin < trueMinElevation)
                        {
                            trueMinElevation = m_VisEffProfileR.ElevationMin;
                        }
                        if (m_VisEffProfileR.ElevationMax > trueMaxElevation)
                        {
                            trueMaxElevation = m_VisEffProfileR.ElevationMax;
                        }
                    }

                    // Get the profile view styles.
                    // Create the profile view styles in which the profile data bands will be drawn
                    if (CreateProfileViewStyle(PROFILE_VIEW_STYLE_VIS_NAME) == false)
                        m_Editor.WriteMessage("Stile profilo " + PROFILE_VIEW_STYLE_VIS_NAME + " esistente!\n");
                    // Both view styles are prepared up front because a run may need either side. A
                    // false result is only reported as an existing style, and the run continues.
                    if (CreateProfileViewStyle(PROFILE_VIEW_STYLE_VIS_NAME_R) == false)
                        m_Editor.WriteMessage("Stile profilo " + PROFILE_VIEW_STYLE_VIS_NAME_R + " esistente!\n");
                    // The band set chosen here is used when a new view is created. The band style
                    // names matched further down are looked for among that view's bottom bands.
                    string bandSet = PROFILEVIEW_BANDSET_STYLE_VIS_NAME;
                    if (tipoCalcolo == "R")
                        bandSet = PROFILEVIEW_BANDSET_STYLE_VIS_NAME_RAMPE;
                    else if (tipoCalcolo == "C")
                        bandSet = PROFILEVIEW_BANDSET_STYLE_VIS_NAME_CICLO;
                    if (CreateBandStyleSet(bandSet) == false)
                        m_Editor.WriteMessage("Stile profilo finca esistente\n");
                    // The view ids are read once, before the loop, so a view created in pass 0 is
                    // not in this collection during pass 1.
                    ObjectIdCollection profileViews = m_Alignment.GetProfileViewIds();
                    ObjectId profileViewId = ObjectId.Null;
                    ProfileView profView = null;

                    // Initializ the variables to control where the profile view should be drawn and whether the operation will proceed
                    string ab = "";
                    // variabileNomeVista is never reassigned, so the prompt always shows
                    // "sinistra".
                    string variabileNomeVista = "sinistra";
                    // The start is 0 when andata is set, otherwise 1; the end is 1 when ritorno is
                    // set, otherwise 0. Example: andata=false with ritorno=true runs only i=1
                    // (SX), and both true runs i=0 then i=1.
                    for (int i = (andata == true ? 0 : 1); i <= (ritorno == true ? 1 : 0); i++)
                    {
                        // Pass 0 is DX with the base view style and pass 1 is SX with the _R
                        // style. profileName holds the style name applied to the view later.
                        if (i == 0) { ab = "DX"; profileName = PROFILE_VIEW_STYLE_VIS_NAME; }
                        else { ab = "SX"; profileName = PROFILE_VIEW_STYLE_VIS_NAME_R; }
                        // PROFILE_VIEW_NAME is a class member, so after the call it keeps the name
                        // from the last pass. A stored view's name is this value plus " - " and
                        // the alignment name.
                        PROFILE_VIEW_NAME = "Diagramma visibilit" + '\u00E0' + " - " + tipoDiagramma + " - Corsia " + ab + corsia;
                        // Reset on each pass so that a view found in pass 0 is not carried into
                        // pass 1.
                        profView = null;
                        // Step through existing profile views for the current alignment to see if this alignment already has a view
                        foreach (ObjectId profileId in profileViews)
                        {
                            // Every view of the alignment is opened for write, since both branches
                            // below may change its overrides.
                            ProfileView currentView = myT.GetObject(profileId, OpenMode.ForWrite) as ProfileView;
                            // A view named for either lane side (DX or SX) of this diagram type
                            // and lane keeps its profiles; the one of this pass's side is taken for
                            // reuse. If several match, the last one in the collection wins.
                            if (currentView.Name == "Diagramma visibilit" + '\u00E0' + " - " + tipoDiagramma + " - Corsia DX" + corsia + " - " + m_Alignment.Name ||
                                currentView.Name == "Diagramma visibilit" + '\u00E0' + " - " + tipoDiagramma + " - Corsia SX" + corsia + " - " + m_Alignment.Name)
                            {
                                // Of the DX/SX pair, only the view named for the current side is
                                // picked up. The other side's view keeps its overrides in this
                                // pass.
                                if (currentView.Name == PROFILE_VIEW_NAME + " - " + m_Alignment.Name)
                                    profView = currentView;
                            }
                            else
                            {
                                // In any other view of the alignment, this diagram's base
                                // visibility, effective and minimum profiles of both sides are
                                // hidden. The ramp profiles are not touched here.
                                GraphOverrideCollection<ProfileOverride> goc = currentView.GraphOverrides;
                                foreach (ProfileOverride po in goc)
                                {
                                    // Disable elements associated with the profile being processed.
                                    if (po.ProfileId == visProfileId || po.ProfileId == visRProfileId ||
                                        po.ProfileId == effProfileId || po.ProfileId == effProfileRId ||
                                        po.ProfileId == minProfileId || po.ProfileId == minProfileRId)
                                    {
                                        po.Draw = false;
                                    }
                                }
                            }
                        }
                        // Set when there is a view to configure, either reused or newly created.
                        // It stays false when no view could be placed, and the rest of the pass is
                        // skipped.
                        bool profView1ButtonPressed = false;
                        // If no profile view exists, prompt user for location of new profile view
                        if (profView == null)
                        {
                            // The insertion point is asked for only when no matching view exists
                            // for this side.
                            PromptPointOptions ppo = new PromptPointOptions("\nSpecificare punto di inserimento per " + PROFILE_VIEW_NAME + " (punto basso/" + variabileNomeVista + ")") ;
                            PromptPointResult ppr = m_Editor.GetPoint(ppo);
                            // On a cancelled or failed prompt, m_position keeps the value it
                            // already had from an earlier pass or call.
                            if (ppr.Status == PromptStatus.OK)
                            {
                                m_position = ppr.Value;
                            }
                            // A point exactly at the origin counts as no point, so no view is
                            // created there.
                            if (m_position.X != 0 || m_position.Y != 0 || m_position.Z != 0)
                            {
                                // The new view uses the chosen band set and gets the alignment
                                // name appended, which is the exact form the lookup above searches
                                // for on the next run.
                                profileViewId = ProfileView.Create(m_CivilDoc, PROFILE_VIEW_NAME + " - " + m_Alignment.Name, bandSet, m_Alignment.Name, m_position);
                                profView = myT.GetObject(profileViewId, OpenMode.ForWrite) as ProfileView;
                                profView1ButtonPressed = true;
                            }
                        }
                        else
                            profView1ButtonPressed = true;
                        if (profView1ButtonPressed == true)
                        {
                            // Set Profile Data Bands
                            GraphOverrideCollection<ProfileOverride> goc1 = profView.GraphOverrides;
                            // In the configured view, pass 0 draws the DX visibility, effective
                            // and minimum profiles, plus the DX ramp minimum only for "R", and
                            // hides every other profile. Pass 1 does the same with the R set.
                            foreach (ProfileOverride po in goc1)
                            {
                                if (i == 0)
                                {
                                    if (po.ProfileId == visProfileId || po.ProfileId == effProfileId || po.ProfileId == minProfileId ||
                                        (po.ProfileId == minProfileRampeId && tipoCalcolo == "R"))
                                    {
                                        po.Draw = true;
                                    }
                                    else
                                    {
                                        po.Draw = false;
                                    }
                                }
                                else
                                {
                                    if (po.ProfileId == visRProfileId || po.ProfileId == effProfileRId || po.ProfileId == minProfileRId ||
                                        (po.ProfileId == minProfileRRampeId && tipoCalcolo == "R"))
                                    {
                                        po.Draw = true;
                                    }
                                    else
                                    {
                                        po.Draw = false;
                                    }
                                }
                            }
                            // The user-specified range adds a margin of 10% of each bound's
                            // magnitude. Example: min 120 and max 250 give 108 to 275, min -20
                            // gives -22, and a bound of 0 gets no margin.
                            profView.ElevationRangeMode = ElevationRangeType.UserSpecified;
                            profView.ElevationMin = trueMinElevation - Math.Abs(trueMinElevation) * 0.1;
                            profView.ElevationMax = trueMaxElevation + Math.Abs(trueMaxElevation) * 0.1;
                            // The description joins the view name and the alignment name without
                            // the " - " separator used in the view's own name.
                            profView.Description = PROFILE_VIEW_NAME + m_Alignment.Name;
                            // profileName was set per pass: the base style for DX and the _R style
                            // for SX.
                            profView.StyleName = profileName;

                            //eliminiamo le pendenze degli altri profili
                            cancellaPendenze(profView.Id, visProfileId, myT);
                            // The profiles of both sides are passed, not only this pass's. Ramp
                            // ids are passed only for "R", the only case in which they can hold a
                            // non-Null id.
                            if (tipoCalcolo == "R")
                                cancellaPendenze(profView.Id, visRRampeProfileId, myT);
                            cancellaPendenze(profView.Id, visRProfileId, myT);
                            if (tipoCalcolo == "R")
                                cancellaPendenze(profView.Id, visRRRampeProfileId, myT);
                            cancellaPendenze(profView.Id, effProfileId, myT);
                            cancellaPendenze(profView.Id, effProfileRId, myT);
                            cancellaPendenze(profView.Id, minProfileId, myT);
                            cancellaPendenze(profView.Id, minProfileRId, myT);
                            if (tipoCalcolo == "R")
                            {
                                cancellaPendenze(profView.Id, minProfileRampeId, myT);
                                cancellaPendenze(profView.Id, minProfileRRampeId, myT);
                            }
                            // The same set of profiles, in the same order and with the same "R"
                            // conditions, goes through cancellaVel.
                            cancellaVel(profView.Id, visProfileId, myT);
                            if (tipoCalcolo == "R")
                                cancellaVel(profView.Id, visRRampeProfileId, myT);
                            cancellaVel(profView.Id, visRProfileId, myT);
                            if (tipoCalcolo == "R")
                                cancellaVel(profView.Id, visRRRampeProfileId, myT);
                            cancellaVel(profView.Id, effProfileId, myT);
                            cancellaVel(profView.Id, effProfileRId, myT);
                            cancellaVel(profView.Id, minProfileId, myT);
                            cancellaVel(profView.Id, minProfileRId, myT);
                            if (tipoCalcolo == "R")
                            {
                                cancellaVel(profView.Id, minProfileRampeId, myT);
                                cancellaVel(profView.Id, minProfileRRampeId, myT);
                            }

                            // The bottom band items are edited in this collection and then written
                            // back below with SetBottomBandItems.
                            ProfileViewBandItemCollection lstyles = profView.Bands.GetBottomBandItems();
                            foreach (ProfileViewBandItem lstyle in lstyles)
                            {
                                // Each band is matched by the name of its style, not by its
                                // position. A band whose style matches none of the names keeps the
                                // profile it already had.
                                BandStyle pj = myT.GetObject(lstyle.BandStyleId, OpenMode.ForRead) as BandStyle;
                                if (i == 0)
                                {
                                    // Pass 0 binds the DX profiles. The two base visibility bands
                                    // take the Id of the field objects directly, so those fields
                                    // must be non-null whenever the view carries those band
                                    // styles.
                                    if (pj.Name == PROFILE_BAND_STYLE_VIS_NAME)
                                        lstyle.Profile1Id = m_VisProfile.Id;
                                    if (pj.Name == PROFILE_BAND_STYLE_VIS_NAME_RAMPE && tipoCalcolo == "R")
                                        lstyle.Profile1Id = m_VisProfileRampe.Id;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISEFF_NAME)
                                        lstyle.Profile1Id = effProfileId;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISMIN_NAME)
                                        lstyle.Profile1Id = minProfileId;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISMIN_NAME_RAMPE)
                                        lstyle.Profile1Id = minProfileRampeId;
                                }
                                else
                                {
                                    // Pass 1 binds the R counterparts to the same band styles.
                                    if (pj.Name == PROFILE_BAND_STYLE_VIS_NAME)
                                        lstyle.Profile1Id = m_VisProfileR.Id;
                                    if (pj.Name == PROFILE_BAND_STYLE_VIS_NAME_RAMPE && tipoCalcolo == "R")
                                        lstyle.Profile1Id = m_VisProfileRRampe.Id;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISEFF_NAME)
                                        lstyle.Profile1Id = effProfileRId;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISMIN_NAME)
                                        lstyle.Profile1Id = minProfileRId;
                                    if (pj.Name == PROFILE_BAND_STYLE_VISMIN_NAME_RAMPE && tipoCalcolo == "R")
                                        lstyle.Profile1Id = minProfileRRampeId;
                                }
                            }

                            // Writes the edited items back so that the new band-to-profile
                            // bindings are stored on the view.
                            profView.Bands.SetBottomBandItems(lstyles);
                            m_Editor.WriteMessage("Vista profilo creata!" + '\n');
                        }
                    }
                }
            }
            catch (SystemException)
            {
                // A SystemException from either pass ends the whole method with this message.
                // Changes already made in the caller's transaction stay there.
                m_Editor.WriteMessage("Errore creazione vista profilo!" + '\n');
            }
            // True is returned after an error as well, so the result does not tell success from
            // failure.
            return true;
        }

        /// <summary>
        /// Return-direction counterpart of calcolaVisibilitaArresto. Entity lookups run from the
        /// last entity backward, and grades have their sign flipped. For each sample it sets
        /// MinimumSightDistance and MinimumSightDistanceRampe. datiVel supplies speed through its
        /// elevations, and datiAlt supplies the grade. An empty nfArresto turns off the log file.
        /// </summary>
        public  void calcolaVisibilitaArrestoRitorno(ref List<subDatiVis> datiVis, Profile datiVel, Profile datiAlt, string classeStrada, string nfArresto)
        {
            StreamWriter f = null;
            // A non-empty nfArresto opens that file in append mode and writes a RITORNO header.
            // One distance per sample then follows, in list order.
            if (nfArresto != "")
            {
                f = new StreamWriter(nfArresto, true);
                f.WriteLine("RITORNO");
            }
            for (int i = 0; i < datiVis.Count; i++)
            {
                double velocity = 0;
                //cerca velocità vel op
                double progrFin = 0;
                progrFin = datiVel.Entities[datiVel.Entities.Count - 1].StartStation;
                // Because the search starts at the last entity, the later of two entities sharing
                // a boundary station is used. If no entity contains the station, speed stays 0.
                for (int j = datiVel.Entities.Count - 1; j >= 0; j--)
                {
                    if (datiVis[i].StartStation >= datiVel.Entities[j].StartStation && datiVis[i].StartStation <= datiVel.Entities[j].EndStation)
                    {//trovato
                        double diffProg = datiVel.Entities[j].EndStation - datiVel.Entities[j].StartStation;
                        double progr = datiVis[i].StartStation - datiVel.Entities[j].StartStation;
                        // Linear interpolation of elevation inside the entity. Example: an entity
                        // from 100 to 200 with elevations 60 and 80 gives, at station 150, 60 +
                        // 20/100*50 = 70. Equal start and end stations make diffProg 0, and the
                        // double division yields NaN instead of throwing.
                        velocity = datiVel.Entities[j].StartElevation + (datiVel.Entities[j].EndElevation - datiVel.Entities[j].StartElevation) / diffProg * progr;
                        break;
                    }
                    else
                        progrFin = datiVel.Entities[j].StartStation;
                }
                //cerca pendenza, dato un punto all'inizio della prima vista
                double pendenza = 0;
                // The grade is in percent, with its sign flipped. The last entity uses its
                // GradeIn, other curves use the mean of GradeIn and GradeOut, and a tangent uses
                // its Grade. Example: a parabola with GradeIn 0.02 and GradeOut 0.04 gives
                // -(0.03)*100 = -3. Other entity types, or no entity found, leave 0.
                for (int j = datiAlt.Entities.Count - 1; j >= 0; j--)
                {
                    if (datiVis[i].StartStation >= datiAlt.Entities[j].StartStation && datiVis[i].StartStation <= datiAlt.Entities[j].EndStation)
                    {//trovato
                        // Only the profile's last entity takes a single grade instead of the mean
                        // of its two grades.
                        if (j == datiAlt.Entities.Count - 1)
                        {
                            switch (datiAlt.Entities[j].EntityType)
                            {
                                case ProfileEntityType.Circular://cerchio
                                    pendenza = -((ProfileCircular)datiAlt.Entities[j]).GradeIn * 100;
                                    break;
                                case ProfileEntityType.Tangent://rettilineo
                                    pendenza = -((ProfileTangent)datiAlt.Entities[j]).Grade * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric://parabolare
                                    pendenza = -((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeIn * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric://parabolare simmetrica
                                    pendenza = -((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeIn * 100;
                                    break;
                                default:
                                    break;
                            }
                        }
                        else
                        {
                            switch (datiAlt.Entities[j].EntityType)
                            {
                                case ProfileEntityType.Circular://cerchio
                                    pendenza = -(((ProfileCircular)datiAlt.Entities[j]).GradeIn + ((ProfileCircular)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                case ProfileEntityType.Tangent://rettilineo
                                    pendenza = -((ProfileTangent)datiAlt.Entities[j]).Grade * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric://parabolare
                                    pendenza = -(((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeIn + ((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric://parabolare simmetrica
                                    pendenza = -(((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeIn + ((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                default:
                                    break;
                            }
                        }
                        break;
                    }
                }
                
                // coefArresto receives the speed, the grade in percent and the road class, and its
                // result is added to the term below.
                double costArr = coefArresto(velocity, pendenza, classeStrada);
                // The stopping distance is speed / coefVel * (coefArr - coefArr2 * speed) +
                // costArr, where coefVel, coefArr and coefArr2 are class members.
                double arrDx = velocity / coefVel * (coefArr - coefArr2 * velocity) + costArr;
                if (nfArresto != "")
                {
                    f.WriteLine(arrDx.ToString());
                }
                // The ramp distance depends on speed only, not on grade or road class.
                double distMinRampe = distMinVisRampe(velocity);


                // The changed sample is put back at index i by RemoveAt then Insert, which keeps
                // the count and order, so the loop index stays valid. If subDatiVis is a struct,
                // this write-back is what stores the change in the list.
                subDatiVis sottoDato = datiVis[i];
                sottoDato.MinimumSightDistance = arrDx;
                sottoDato.MinimumSightDistanceRampe = distMinRampe;
                datiVis.RemoveAt(i);
                datiVis.Insert(i, sottoDato);
            }
            // Closing the file flushes the appended lines. The file is only open when nfArresto is
            // non-empty.
            if (nfArresto != "")
            {
                f.Close();
            }
        }

        /// <summary>
        /// Forward (ANDATA) computation. For each sample it sets the same two distances as the
        /// return version, but entity lookups go from the first entity and grades keep their sign.
        /// The same optional append-mode log file is used, with its own header.
        /// </summary>
        public  void calcolaVisibilitaArresto(ref List<subDatiVis> datiVis, Profile datiVel, Profile datiAlt, string classeStrada, string nfArresto)
        {
            StreamWriter f = null;
            if (nfArresto != "")
            {
                f = new StreamWriter(nfArresto, true);
                // The ANDATA header separates this run's distances from others appended to the
                // same file.
                f.WriteLine("ANDATA");
            }
            for (int i = 0; i < datiVis.Count; i++)
            {
                double velocity = 0;
                //cerca velocità vel op
                for (int j = 0; j < datiVel.Entities.Count; j++)
                {
                    // Because the search starts at the first entity, the earlier of two entities
                    // sharing a boundary station is used. Speed is interpolated as in the return
                    // version and stays 0 when no entity matches.
                    if (datiVis[i].StartStation >= datiVel.Entities[j].StartStation && datiVis[i].StartStation <= datiVel.Entities[j].EndStation)
                    {//trovato
                        double diffProg = datiVel.Entities[j].EndStation - datiVel.Entities[j].StartStation;
                        double progr = datiVis[i].StartStation - datiVel.Entities[j].StartStation;
                        velocity = datiVel.Entities[j].StartElevation + (datiVel.Entities[j].EndElevation - datiVel.Entities[j].StartElevation) / diffProg * progr;
                        break;
                    }
                }
                //cerca pendenza, dato un punto all'inizio della prima vista
                double pendenza = 0;
                // The grade is in percent. The profile's first entity uses its GradeOut, other
                // curves use the mean of GradeIn and GradeOut, and a tangent uses its Grade.
                // Example: a circular curve with GradeIn -0.01 and GradeOut 0.03 gives
                // (0.02)/2*100 = 1.
                for (int j = 0; j < datiAlt.Entities.Count; j++)
                {
                    if (datiVis[i].StartStation >= datiAlt.Entities[j].StartStation && datiVis[i].StartStation <= datiAlt.Entities[j].EndStation)
                    {//trovato
                        // Only the profile's first entity takes a single grade instead of the mean
                        // of its two grades.
                        if (j == 0)
                        {
                            switch (datiAlt.Entities[j].EntityType)
                            {
                                case ProfileEntityType.Circular://cerchio
                                    pendenza = ((ProfileCircular)datiAlt.Entities[j]).GradeOut * 100;
                                    break;
                                case ProfileEntityType.Tangent://rettilineo
                                    pendenza = ((ProfileTangent)datiAlt.Entities[j]).Grade * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric://parabolare
                                    pendenza = ((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeOut * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric://parabolare simmetrica
                                    pendenza = ((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeOut * 100;
                                    break;
                                default:
                                    break;
                            }
                        }
                        else
                        {
                            switch (datiAlt.Entities[j].EntityType)
                            {
                                case ProfileEntityType.Circular://cerchio
                                    pendenza = (((ProfileCircular)datiAlt.Entities[j]).GradeIn + ((ProfileCircular)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                case ProfileEntityType.Tangent://rettilineo
                                    pendenza = ((ProfileTangent)datiAlt.Entities[j]).Grade * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric://parabolare
                                    pendenza = (((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeIn + ((ProfileParabolaAsymmetric)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric://parabolare simmetrica
                                    pendenza = (((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeIn + ((ProfileParabolaSymmetric)datiAlt.Entities[j]).GradeOut) / 2 * 100;
                                    break;
                                default:
                                    break;
                            }
                        }
                        break;
                    }
                }
                
                // Same distance computation as the return version, fed with the forward speed and
                // unflipped grade.
                double costArr = coefArresto(velocity, pendenza, classeStrada);
                double arrDx = velocity / coefVel * (coefArr - coefArr2 * velocity) + costArr;
                if (nfArresto != "")
                {
                    f.WriteLine(arrDx.ToString());
                }
                double distMinRampe = distMinVisRampe(velocity);
                //salvo dist arresto
                subDatiVis sottoDato = datiVis[i];
                sottoDato.MinimumSightDistance = arrDx;
                sottoDato.MinimumSightDistanceRampe = distMinRampe;
                datiVis.RemoveAt(i);
                datiVis.Insert(i, sottoDato);
            }
            if (nfArresto != "")
            {
                f.Close();
            }
        }


    }
}
