/*
 * Draws sight-distance diagrams as layout profiles on the alignment m_Alignment. There is one set
 * for the DX side, built from datiVis, and one for the SX side, built from datiVisR. diagrammaVis
 * builds, for each side, a zig-zag profile whose tangents rise where the required distance is
 * within the actual one and fall where it is not. It also draws line profiles of the actual and
 * required distances, and adds DM2006 variants when tipoCalcolo is "R"; diagrammaVisCiclo rebuilds
 * only the actual-distance profiles. Both find existing profiles by name through getProfiloID,
 * clear and refill them or create missing ones, and erase a side's profiles when its list is null.
 * Everything runs inside the caller's top transaction, and both methods overwrite the shared
 * PROFILE_NAME field before building names.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace GarvaVex;

public partial class GarvaVexClass : IExtensionApplication
{
    /// <summary>
    /// Builds or removes the full set of visibility profiles for one diagram type and lane. Each
    /// non-null list needs at least one element, because its first or last element is read
    /// directly. tipoCalcolo "R" adds the DM2006 step and required-distance profiles, which compare
    /// MinimumSightDistanceRampe against the same SightDistance.
    /// </summary>
    public void diagrammaVis(List<subDatiVis> datiVis, List<subDatiVis> datiVisR, string tipoDiagramma, string corsia, string tipoCalcolo)
    {
        try
        {
            // TopTransaction means a transaction must already be open; every GetObject,
            // CreateByLayout result and Erase below belongs to it, and committing is left to the
            // caller.
            Transaction tr = m_TransactionManager.TopTransaction;
            // PROFILE_NAME is a class field, so this call replaces whatever name another call left
            // there; all profile names below are this prefix plus a side, lane and kind suffix.
            PROFILE_NAME = m_Alignment.Name + " - " + PROFILE_LABEL_VIS_NAME + " - " + tipoDiagramma;

            /// creazione profili esistenti
            ObjectId ProfIdVis = getProfiloID(PROFILE_NAME + " - DX" + corsia);
            // Every profile is looked up before anything is created, so a second run reuses and
            // refills the same profiles instead of adding duplicates. The name patterns must stay
            // identical to those passed to CreateByLayout below, or existing profiles are no
            // longer found.
            ObjectId ProfIdVisRampe = getProfiloID(PROFILE_NAME + " - DX DM2006" + corsia);
            ObjectId ProfIdVisR = getProfiloID(PROFILE_NAME + " - SX" + corsia);
            ObjectId ProfIdVisRRampe = getProfiloID(PROFILE_NAME + " - SX DM2006" + corsia);
            // In the step-profile names "DM2006" comes before corsia, while in the
            // required-distance names it comes after the kind; lookup and creation repeat the same
            // pattern, so both must change together.
            ObjectId ProfIdEff = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità effettiva");
            ObjectId ProfIdEffR = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità effettiva");
            ObjectId ProfIdMin = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità richiesta");
            ObjectId ProfIdMinR = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità richiesta");
            ObjectId ProfIdMinRampe = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità richiesta DM2006");
            ObjectId ProfIdMinRRampe = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità richiesta DM2006");

            // A null list means this side has no diagram, and the else branch erases any profiles
            // it left before.
            if (datiVis != null)
            {
                // New profiles go on the alignment's own layer; profiles that already exist keep
                // their current layer and style, since only missing ones are created.
                string profLayer = m_Alignment.Layer;
                /// creazione profili
                if (ProfIdVis == ObjectId.Null)
                    ProfIdVis = Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia, m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                // Without "R" the DM2006 profiles are neither created nor cleared here, so any
                // left from an earlier "R" run keep their old geometry.
                if (ProfIdVisRampe == ObjectId.Null && tipoCalcolo == "R")
                    ProfIdVisRampe = Profile.CreateByLayout(PROFILE_NAME + " - DX DM2006" + corsia, m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdEff == ObjectId.Null)
                    ProfIdEff = Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - Visibilità effettiva", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISEFF_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdMin == ObjectId.Null)
                    ProfIdMin = Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - Visibilità richiesta", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISMIN_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdMinRampe == ObjectId.Null && tipoCalcolo == "R")
                    ProfIdMinRampe = Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - Visibilità richiesta DM2006", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISMIN_NAME_RAMPE, PROFILE_LABELSET_VIS_NAME);


                /// inizializzazione profili
                m_VisProfile = tr.GetObject(ProfIdVis, OpenMode.ForWrite) as Profile;
                // Clearing the entities makes a rerun replace the geometry instead of appending
                // tangents after the old ones.
                m_VisProfile.Entities.Clear();
                if (tipoCalcolo == "R")
                {
                    m_VisProfileRampe = tr.GetObject(ProfIdVisRampe, OpenMode.ForWrite) as Profile;
                    m_VisProfileRampe.Entities.Clear();
                }
                m_VisEffProfile = tr.GetObject(ProfIdEff, OpenMode.ForWrite) as Profile;
                m_VisEffProfile.Entities.Clear();
                m_VisMinProfile = tr.GetObject(ProfIdMin, OpenMode.ForWrite) as Profile;
                m_VisMinProfile.Entities.Clear();
                if (tipoCalcolo == "R")
                {
                    m_VisMinProfileRampe = tr.GetObject(ProfIdMinRampe, OpenMode.ForWrite) as Profile;
                    m_VisMinProfileRampe.Entities.Clear();
                }

                // The DX zig-zag is drawn between heights 40 and 41, while the SX side below uses
                // 20 and 21, so each side's profile stays within its own band of one unit.
                double H = 40;

                /// creo diagramma visibilità
                Point2d vertexStart, vertexEnd;
                subDatiVis dato1 = datiVis[0];
                // bTipo is true while the required distance does not exceed the actual distance at
                // a point, i.e. the requirement is met there.
                bool bTipo = dato1.MinimumSightDistance <= dato1.SightDistance;
                for (int j = 1; j < datiVis.Count; j++)
                {
                    subDatiVis dato2 = datiVis[j];
                    // A tangent is emitted only when the condition flips or the last point is
                    // reached, so each run of equal outcomes becomes one tangent. Example with
                    // stations 0, 10, 20, 30 and met, met, not, not: j=1 emits nothing; j=2 flips
                    // and adds (0,40)-(20,41); j=3 is last and adds (20,41)-(30,40). A list of one
                    // element emits nothing.
                    if (bTipo != (dato2.MinimumSightDistance <= dato2.SightDistance) || j == datiVis.Count - 1)
                    {
                        // A met run rises from H to H+1 and an unmet run falls from H+1 to H, so
                        // the slope of each tangent shows the outcome.
                        if (bTipo)
                        {
                            vertexStart = new Point2d(dato1.StartStation, H);
                            vertexEnd = new Point2d(dato2.StartStation, H + 1);
                        }
                        else
                        {
                            vertexStart = new Point2d(dato1.StartStation, H + 1);
                            vertexEnd = new Point2d(dato2.StartStation, H);
                        }
                        m_VisProfile.Entities.AddFixedTangent(vertexStart, vertexEnd);

                        // The point where the condition flipped becomes the start of the next run,
                        // so consecutive tangents share that station and the profile has no gaps.
                        dato1 = dato2;
                        bTipo = dato1.MinimumSightDistance <= dato1.SightDistance;
                    }
                }

                // The reset runs even without "R", but the values are read only inside the block
                // below.
                dato1 = datiVis[0];
                bTipo = dato1.MinimumSightDistanceRampe <= dato1.SightDistance;
                if (tipoCalcolo == "R")
                {
                    // Same run-grouping as above, but judged against the DM2006 required distance
                    // MinimumSightDistanceRampe.
                    for (int j = 1; j < datiVis.Count; j++)
                    {
                        subDatiVis dato2 = datiVis[j];
                        if (bTipo != (dato2.MinimumSightDistanceRampe <= dato2.SightDistance) || j == datiVis.Count - 1)
                        {
                            if (bTipo)
                            {
                                vertexStart = new Point2d(dato1.StartStation, H);
                                vertexEnd = new Point2d(dato2.StartStation, H + 1);
                            }
                            else
                            {
                                vertexStart = new Point2d(dato1.StartStation, H + 1);
                                vertexEnd = new Point2d(dato2.StartStation, H);
                            }
                            m_VisProfileRampe.Entities.AddFixedTangent(vertexStart, vertexEnd);

                            dato1 = dato2;
                            bTipo = dato1.MinimumSightDistanceRampe <= dato1.SightDistance;
                        }
                    }
                }

                // Unlike the zig-zag, these profiles connect every consecutive pair of points,
                // with the distance itself used as the elevation. n points therefore give n-1
                // tangents on each profile.
                dato1 = datiVis[0];
                for (int j = 1; j < datiVis.Count; j++)
                {
                    subDatiVis dato2 = datiVis[j];
                    vertexStart = new Point2d(dato1.StartStation, dato1.MinimumSightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.MinimumSightDistance);
                    m_VisMinProfile.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    // The DM2006 required-distance tangent is added in the same pass and only for
                    // "R", because m_VisMinProfileRampe is opened only in that case.
                    if (tipoCalcolo == "R")
                    {
                        vertexStart = new Point2d(dato1.StartStation, dato1.MinimumSightDistanceRampe);
                        vertexEnd = new Point2d(dato2.StartStation, dato2.MinimumSightDistanceRampe);
                        m_VisMinProfileRampe.Entities.AddFixedTangent(vertexStart, vertexEnd);
                    }

                    // The actual-distance profile uses SightDistance, the same value the zig-zag
                    // compares against, so both can be read over the same stations.
                    vertexStart = new Point2d(dato1.StartStation, dato1.SightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.SightDistance);
                    m_VisEffProfile.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    dato1 = dato2;
                }
            }
            else
            {
                // With no data for this side, each profile that was found by name is erased. The
                // DM2006 ones are erased here whatever tipoCalcolo is.
                if (ProfIdVis != ObjectId.Null)
                {
                    m_VisProfile = tr.GetObject(ProfIdVis, OpenMode.ForWrite) as Profile;
                    m_VisProfile.Erase();
                }
                if (ProfIdVisRampe != ObjectId.Null)
                {
                    m_VisProfileRampe = tr.GetObject(ProfIdVisRampe, OpenMode.ForWrite) as Profile;
                    m_VisProfileRampe.Erase();
                }
                if (ProfIdEff != ObjectId.Null)
                {
                    m_VisEffProfile = tr.GetObject(ProfIdEff, OpenMode.ForWrite) as Profile;
                    m_VisEffProfile.Erase();
                }
                if (ProfIdMin != ObjectId.Null)
                {
                    m_VisMinProfile = tr.GetObject(ProfIdMin, OpenMode.ForWrite) as Profile;
                    m_VisMinProfile.Erase();
                }
                if (ProfIdMinRampe != ObjectId.Null)
                {
                    m_VisMinProfileRampe = tr.GetObject(ProfIdMinRampe, OpenMode.ForWrite) as Profile;
                    m_VisMinProfileRampe.Erase();
                }
            }


            // The SX side repeats the DX logic with its own profile names and styles, the band at
            // height 20, and a traversal from the end of the list toward its start.
            if (datiVisR != null)
            {
                string profLayer = m_Alignment.Layer;
                /// creazione profili
                if (ProfIdVisR == ObjectId.Null)
                    ProfIdVisR = Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia, m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdVisRRampe == ObjectId.Null && tipoCalcolo == "R")
                    ProfIdVisRRampe = Profile.CreateByLayout(PROFILE_NAME + " - SX DM2006" + corsia, m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VIS_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdEffR == ObjectId.Null)
                    ProfIdEffR = Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - Visibilità effettiva", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISEFF_R_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdMinR == ObjectId.Null)
                    ProfIdMinR = Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - Visibilità richiesta", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISMIN_R_NAME, PROFILE_LABELSET_VIS_NAME);
                if (ProfIdMinRRampe == ObjectId.Null && tipoCalcolo == "R")
                    ProfIdMinRRampe = Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - Visibilità richiesta DM2006", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISMIN_R_NAME_RAMPE, PROFILE_LABELSET_VIS_NAME);

                /// inizializzazione profili
                m_VisProfileR = tr.GetObject(ProfIdVisR, OpenMode.ForWrite) as Profile;
                m_VisProfileR.Entities.Clear();
                if (tipoCalcolo == "R")
                {
                    m_VisProfileRRampe = tr.GetObject(ProfIdVisRRampe, OpenMode.ForWrite) as Profile;
                    m_VisProfileRRampe.Entities.Clear();
                }
                m_VisEffProfileR = tr.GetObject(ProfIdEffR, OpenMode.ForWrite) as Profile;
                m_VisEffProfileR.Entities.Clear();
                m_VisMinProfileR = tr.GetObject(ProfIdMinR, OpenMode.ForWrite) as Profile;
                m_VisMinProfileR.Entities.Clear();
                if (tipoCalcolo == "R")
                {
                    m_VisMinProfileRRampe = tr.GetObject(ProfIdMinRRampe, OpenMode.ForWrite) as Profile;
                    m_VisMinProfileRRampe.Entities.Clear();
                }

                // Height 20 keeps the SX zig-zag in its own band, separate from the DX band at 40.
                double H = 20;

                /// creo diagramma visibilità
                Point2d vertexStart, vertexEnd;
                // Starting at the last element, the tangents run from higher list indices to lower
                // ones.
                subDatiVis dato1 = datiVisR[datiVisR.Count - 1];
                bool bTipo = dato1.MinimumSightDistance <= dato1.SightDistance;
                for (int j = datiVisR.Count - 2; j >= 0; j--)
                {
                    subDatiVis dato2 = datiVisR[j];
                    // Here j == 0 closes the final run, mirroring the last-index test on the DX
                    // side. Example with four points met, not, not, not from index 3 down: j=2
                    // flips and adds a rising tangent from the station of index 3 to index 2, then
                    // j=0 adds a falling tangent from index 2 to index 0.
                    if (bTipo != (dato2.MinimumSightDistance <= dato2.SightDistance) || j == 0)
                    {
                        if (bTipo)
                        {
                            vertexStart = new Point2d(dato1.StartStation, H);
                            vertexEnd = new Point2d(dato2.StartStation, H + 1);
                        }
                        else
                        {
                            vertexStart = new Point2d(dato1.StartStation, H + 1);
                            vertexEnd = new Point2d(dato2.StartStation, H);
                        }
                        m_VisProfileR.Entities.AddFixedTangent(vertexStart, vertexEnd);

                        // The flip point again starts the next run, so SX tangents also join end
                        // to start.
                        dato1 = dato2;
                        bTipo = dato1.MinimumSightDistance <= dato1.SightDistance;
                    }
                }
                if (tipoCalcolo == "R")
                {
                    // The DM2006 traversal restarts from the last element, independent of where
                    // the loop above stopped.
                    dato1 = datiVisR[datiVisR.Count - 1];
                    bTipo = dato1.MinimumSightDistanceRampe <= dato1.SightDistance;
                    for (int j = datiVisR.Count - 2; j >= 0; j--)
                    {
                        subDatiVis dato2 = datiVisR[j];
                        if (bTipo != (dato2.MinimumSightDistanceRampe <= dato2.SightDistance) || j == 0)
                        {
                            if (bTipo)
                            {
                                vertexStart = new Point2d(dato1.StartStation, H);
                                vertexEnd = new Point2d(dato2.StartStation, H + 1);
                            }
                            else
                            {
                                vertexStart = new Point2d(dato1.StartStation, H + 1);
                                vertexEnd = new Point2d(dato2.StartStation, H);
                            }
                            m_VisProfileRRampe.Entities.AddFixedTangent(vertexStart, vertexEnd);

                            dato1 = dato2;
                            bTipo = dato1.MinimumSightDistanceRampe <= dato1.SightDistance;
                        }
                    }
                }

                // Each consecutive pair, taken in reverse, yields one tangent per line profile,
                // matching the DX pass but from the end of the list toward its start.
                dato1 = datiVisR[datiVisR.Count - 1];
                for (int j = datiVisR.Count - 2; j >= 0; j--)
                {
                    subDatiVis dato2 = datiVisR[j];
                    vertexStart = new Point2d(dato1.StartStation, dato1.MinimumSightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.MinimumSightDistance);
                    m_VisMinProfileR.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    if (tipoCalcolo == "R")
                    {
                        vertexStart = new Point2d(dato1.StartStation, dato1.MinimumSightDistanceRampe);
                        vertexEnd = new Point2d(dato2.StartStation, dato2.MinimumSightDistanceRampe);
                        m_VisMinProfileRRampe.Entities.AddFixedTangent(vertexStart, vertexEnd);
                    }

                    vertexStart = new Point2d(dato1.StartStation, dato1.SightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.SightDistance);
                    m_VisEffProfileR.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    dato1 = dato2;
                }
            }
            else
            {
                // The SX profiles are removed in the same way when datiVisR is null, again
                // including the DM2006 ones whatever tipoCalcolo is.
                if (ProfIdVisR != ObjectId.Null)
                {
                    m_VisProfileR = tr.GetObject(ProfIdVisR, OpenMode.ForWrite) as Profile;
                    m_VisProfileR.Erase();
                }
                if (ProfIdVisRRampe != ObjectId.Null)
                {
                    m_VisProfileRRampe = tr.GetObject(ProfIdVisRRampe, OpenMode.ForWrite) as Profile;
                    m_VisProfileRRampe.Erase();
                }
                if (ProfIdEffR != ObjectId.Null)
                {
                    m_VisEffProfileR = tr.GetObject(ProfIdEffR, OpenMode.ForWrite) as Profile;
                    m_VisEffProfileR.Erase();
                }
                if (ProfIdMinR != ObjectId.Null)
                {
                    m_VisMinProfileR = tr.GetObject(ProfIdMinR, OpenMode.ForWrite) as Profile;
                    m_VisMinProfileR.Erase();
                }
                if (ProfIdMinRRampe != ObjectId.Null)
                {
                    m_VisMinProfileRRampe = tr.GetObject(ProfIdMinRRampe, OpenMode.ForWrite) as Profile;
                    m_VisMinProfileRRampe.Erase();
                }
            }
        }
        catch (System.SystemException exc) { m_Editor.WriteMessage("Errore creazione diagramma Visibilità (" + exc.Message + ")" + "\n"); }
    }

    /// <summary>
    /// A reduced version of diagrammaVis that only finds, creates, clears, refills or erases the
    /// two actual-distance profiles. It uses the same names, styles and traversal order as
    /// diagrammaVis, so it updates the profiles that method made; the step and required-distance
    /// profiles are not touched.
    /// </summary>
    public void diagrammaVisCiclo(List<subDatiVis> datiVis, List<subDatiVis> datiVisR, string tipoDiagramma, string corsia)
    {
        try
        {
            // This also depends on an open top transaction, and it also overwrites the shared
            // PROFILE_NAME.
            Transaction tr = m_TransactionManager.TopTransaction;
            PROFILE_NAME = m_Alignment.Name + " - " + PROFILE_LABEL_VIS_NAME + " - " + tipoDiagramma;

            /// creazione profili esistenti
            ObjectId ProfIdEff = getProfiloID(PROFILE_NAME + " - DX" + corsia + " - Visibilità effettiva");
            ObjectId ProfIdEffR = getProfiloID(PROFILE_NAME + " - SX" + corsia + " - Visibilità effettiva");

            // A null list erases this side's actual-distance profile if one exists; a non-empty
            // list redraws it from scratch.
            if (datiVis != null)
            {
                string profLayer = m_Alignment.Layer;
                /// creazione profili
                if (ProfIdEff == ObjectId.Null)
                    ProfIdEff = Profile.CreateByLayout(PROFILE_NAME + " - DX" + corsia + " - Visibilità effettiva", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISEFF_NAME, PROFILE_LABELSET_VIS_NAME);

                /// inizializzazione profili
                m_VisEffProfile = tr.GetObject(ProfIdEff, OpenMode.ForWrite) as Profile;
                m_VisEffProfile.Entities.Clear();

                /// creo diagramma visibilità
                Point2d vertexStart, vertexEnd;
                subDatiVis dato1 = datiVis[0];
                dato1 = datiVis[0];
                // Every consecutive pair becomes one tangent at SightDistance height, so the
                // profile follows the actual distance point by point.
                for (int j = 1; j < datiVis.Count; j++)
                {
                    subDatiVis dato2 = datiVis[j];
                    vertexStart = new Point2d(dato1.StartStation, dato1.SightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.SightDistance);
                    m_VisEffProfile.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    dato1 = dato2;
                }
            }
            else
            {
                if (ProfIdEff != ObjectId.Null)
                {
                    m_VisEffProfile = tr.GetObject(ProfIdEff, OpenMode.ForWrite) as Profile;
                    m_VisEffProfile.Erase();
                }
            }


            // The SX list is again read from its last element toward index 0, so its tangents run
            // in the same order as those from diagrammaVis.
            if (datiVisR != null)
            {
                string profLayer = m_Alignment.Layer;
                /// creazione profili
                if (ProfIdEffR == ObjectId.Null)
                    ProfIdEffR = Profile.CreateByLayout(PROFILE_NAME + " - SX" + corsia + " - Visibilità effettiva", m_CivilDoc, m_Alignment.Name, profLayer, PROFILE_STYLE_VISEFF_R_NAME, PROFILE_LABELSET_VIS_NAME);

                /// inizializzazione profili
                m_VisEffProfileR = tr.GetObject(ProfIdEffR, OpenMode.ForWrite) as Profile;
                m_VisEffProfileR.Entities.Clear();

                /// creo diagramma visibilità
                Point2d vertexStart, vertexEnd;
                subDatiVis dato1 = datiVisR[datiVisR.Count - 1];
                dato1 = datiVisR[datiVisR.Count - 1];
                // With one element the loop does not run, and the profile is left cleared but
                // empty.
                for (int j = datiVisR.Count - 2; j >= 0; j--)
                {
                    subDatiVis dato2 = datiVisR[j];
                    vertexStart = new Point2d(dato1.StartStation, dato1.SightDistance);
                    vertexEnd = new Point2d(dato2.StartStation, dato2.SightDistance);
                    m_VisEffProfileR.Entities.AddFixedTangent(vertexStart, vertexEnd);

                    dato1 = dato2;
                }
            }
            else
            {
                // Without SX data, the SX actual-distance profile is erased if one exists.
                if (ProfIdEffR != ObjectId.Null)
                {
                    m_VisEffProfileR = tr.GetObject(ProfIdEffR, OpenMode.ForWrite) as Profile;
                    m_VisEffProfileR.Erase();
                }
            }
        }
        catch (System.SystemException exc) { m_Editor.WriteMessage("Errore creazione diagramma Visibilità (" + exc.Message + ")" + "\n"); }
    }

    /// <summary>
    /// Trasforma il nome del profilo nell'ObjectId del profilo
    /// </summary>
    public ObjectId getProfiloID(string nome)
    {
        // ObjectId.Null is returned when no profile of the alignment has exactly this name, and
        // the callers treat that as the cue to create one.
        ObjectId id = ObjectId.Null;
        // Like its callers, this needs an open top transaction; it has no catch of its own, so any
        // exception reaches the caller.
        Transaction tr = m_TransactionManager.TopTransaction;
        // Only profiles belonging to m_Alignment are searched, so a profile with the same name on
        // another alignment is not matched.
        foreach (ObjectId profIds in m_Alignment.GetProfileIds())
        {
            // The string comparison is exact and case-sensitive, and each profile is opened
            // ForWrite just to read its name.
            if ((tr.GetObject(profIds, OpenMode.ForWrite) as Profile).Name == nome)
            {
                id = profIds;
                // The loop stops at the first match, so if two profiles share a name the first one
                // returned by GetProfileIds wins.
                break;
            }
        }
        return id;
    }
}
