/*
 * Carries out road design checks on AutoCAD Civil alignments and profiles: one command tightens
 * the superelevation critical stations of a chosen alignment, and two commands run
 * perditaTracciato in its "S" and "R" forms. Alongside these are an edit of a vertical curve's
 * radius, plane geometry helpers, and readers for two XML tables of speeds and distances. The
 * superelevation command finds an alignment, opens it for write in one transaction, caps the gaps
 * between critical stations at 25 station units, and commits only if something moved. The XML
 * readers work as a pair: leggeDistanzeRicomparsa returns a list sorted by speed, and
 * leggeDistanzaRicomparsaStazione picks an entry from that list using the design speed of
 * m_Alignment at a station. The crest helpers sample m_VProfile in steps of PASSOCALCOLO, and
 * state passes between methods through fields such as m_Alignment, m_ProfiloAlt, m_VProfile,
 * m_Editor and errore.
 */
using System;
using System.Data;
using System.Collections.Generic;

using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using System.Linq;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.Settings;

using Autodesk.Civil.ApplicationServices;

namespace GarvaVex
{
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// Set by sopraelevationCheck when it picks an alignment, and read by
        /// leggeDistanzaRicomparsaStazione for the design speeds. It must hold an alignment before
        /// that method is called.
        /// </summary>
        public Alignment m_Alignment;
        public System.Reflection.Assembly m_Assembly;
        
        public Profile m_ProfiloVel;
        /// <summary>
        /// Static, so one profile is shared by every instance of the class.
        /// modificaRaggioAltimetria looks entities up in it by tag.
        /// </summary>
        public static Profile m_ProfiloAlt;
        
        public Profile m_RadiusProfile;
        public Profile m_VpProfile;
        
        public Profile m_VdiagramProfile;
        
        /// <summary>
        /// Profile whose entities getTangentiDossi, getTangentiDossiRitorno and checkDossi scan for
        /// crests and sample for grade and elevation.
        /// </summary>
        public Profile m_VProfile;
        public List<datiEnt> m_listaDati;
        
        public Profile m_SpeedProfile;
        
        public Profile m_VisProfile;
        public Profile m_VisProfileRampe;
        public Profile m_VisProfileR;
        public Profile m_VisProfileRRampe;
        
        public Profile m_VisEffProfile;
        
        public Profile m_VisMinProfile;
        public Profile m_VisMinProfileRampe;
        
        public Profile m_VisEffProfileR;
        
        public Profile m_VisMinProfileR;
        public Profile m_VisMinProfileRRampe;
        
        public Profile m_CuttingProfile;
        
        /// <summary>
        /// Separatore decimali
        /// </summary>
        public string m_sepdec;
        
        /// <summary>
        /// Larghezza Tracciato
        /// </summary>
        const int colAndata = 140;
        
        /// <summary>
        /// Larghezza Tracciato Corsia
        /// </summary>
        const int colAndataCorsia = 50;
        
        /// <summary>
        /// Larghezza Tracciato Ritorno
        /// </summary>
        const int colRitorno = 210;
        
        /// <summary>
        /// Larghezza Tracciato Ritorno Corsia
        /// </summary>
        const int colRitornoCorsia = 140;
        
        /// <summary>
        /// Coefficiente da m/s a km/h
        /// </summary>
        const double coefVel = 3.6;
        
        /// <summary>
        /// Accelerazione
        /// </summary>
        public double ACCELERATION;

        /// <summary>
        /// Ricalcola una tantum le distanze di visibilità in base alle velocità
        /// </summary>
        public bool RECALCULATEDS;

        /// <summary>
        /// Accelerazione di gravitò
        /// </summary>
        const double accG = 9.81;

        /// <summary>
        /// Coefficiente da m/s2 a km/h^s2
        /// </summary>
        const double coefArr = 2.8;

        /// <summary>
        /// Coefficiente minimo fra m/s2 e km/h^s2
        /// </summary>
        const double coefArr2 = 0.01;

        /// <summary>
        /// coefficiente traduzione mt --> km
        /// </summary>
        const double magnitudo = 1000.0;

        /// <summary>
        /// Larghezza Corsia
        /// </summary>
        public double LARG_CORSIA;
        
        /// <summary>
        /// Numero Corsie
        /// </summary>
        public int NUM_CORSIE;
        
        /// <summary>
        /// Riduzione Velocità max tracciato
        /// </summary>
        public int RIDUZ_ALL;
        
        /// <summary>
        /// Distanza dal centro carreggiata
        /// </summary>
        public double DIST_CARR;

        /// <summary>
        /// Returns the simple name of the assembly holding this code, with a dot appended. An
        /// assembly named Abc gives "Abc.".
        /// </summary>
        public static string AssemblyName()
        {
            System.Reflection.Assembly myAssembly = System.Reflection.Assembly.GetExecutingAssembly();
            return myAssembly.GetName().Name + ".";
        }
        /// <summary>
        /// Modifica Raggio Altimetria
        /// </summary>
        /// <param name="eTag">Tag Entità</param>
        /// <param name="nRaggio">Raggio</param>
        public void modificaRaggioAltimetria(uint eTag, string nRaggio)
        {
            try
            {
                //Leggere Entità
                ProfileEntity profEntity = m_ProfiloAlt.Entities.EntityAtId(eTag);

                // Example: nRaggio "2500" on a circular entity sets its radius to 2500; "-5" or
                // "0" leaves the old radius in place.
                if (profEntity.EntityType == ProfileEntityType.Circular)
                {
                    ProfileCircular pCur = (ProfileCircular)profEntity;
                    if (nRaggio != "" && System.Convert.ToDouble(nRaggio) > 0)
                    {
                        // The radius is assigned between StartTransaction and Commit on the active
                        // document's database. Without the Commit the transaction would be
                        // disposed and the change dropped.
                        Document acDoc = Autodesk.AutoCAD.ApplicationServices.
                            Core.Application.DocumentManager.MdiActiveDocument;
                        Database acCurDb = acDoc.Database;
                        Editor acEd = acDoc.Editor;

                        // Start a transaction
                        using (Transaction trans = acCurDb.TransactionManager.StartTransaction())
                        {
                            // Request for objects to be opened for write
                            pCur.Radius = System.Convert.ToDouble(nRaggio);

                            // Save the changes
                            trans.Commit();
                        }
                    }
                }
                else if (profEntity.EntityType == ProfileEntityType.ParabolaSymmetric)
                {
                    // Same steps as the circular branch, applied to a symmetric parabola through
                    // its Radius property.
                    ProfileParabolaSymmetric pCur = (ProfileParabolaSymmetric)profEntity;
                    if (nRaggio != "" && System.Convert.ToDouble(nRaggio) > 0)
                    {
                        Document acDoc = Autodesk.AutoCAD.ApplicationServices.
                            Core.Application.DocumentManager.MdiActiveDocument;
                        Database acCurDb = acDoc.Database;
                        Editor acEd = acDoc.Editor;

                        // Start a transaction
                        using (Transaction trans = acCurDb.TransactionManager.StartTransaction())
                        {
                            // Request for objects to be opened for write
                            pCur.Radius = System.Convert.ToDouble(nRaggio);

                            // Save the changes
                            trans.Commit();
                        }
                    }
                }
            }
            catch (SystemException)
            {
                // Shown for any SystemException raised above, whether from the entity lookup, the
                // cast or the parsing of nRaggio.
                MessageBox.Show("Soluzione impossibile", "Verifica altimetrica", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Registers the VerificaSopraelevazione command. It chooses one alignment and, for each
        /// superelevation curve, keeps consecutive critical stations no more than 25 apart by
        /// moving the later station of each pair. It then writes the moved stations back and
        /// reports the outcome in a message box.
        /// </summary>
        [CommandMethod("VerificaSopraelevazione")]
        public void sopraelevationCheck()
        {
            // initGlobal runs before m_Editor and m_tema are used below.
            initGlobal();

            // errore is cleared so that the final message reflects only this run.
            errore = "";
            // A single flag covers the whole alignment. Once one curve sets it, the write-back
            // block runs for every later curve as well, but it still writes only stations that
            // differ by more than 0.1.
            bool modificato = false;

            try
            {
                CivilDocument civDoc = CivilApplication.ActiveDocument;

                Document doc = Autodesk.AutoCAD.ApplicationServices.
                        Core.Application.DocumentManager.MdiActiveDocument;
                Database db = doc.Database;
                using (Transaction CTrans = db.TransactionManager.StartTransaction())
                {
                    // Holds every alignment in the drawing. The count decides the path: none gives
                    // a message, one is used directly, and more than one opens the selection
                    // dialog.
                    ObjectIdCollection idCol = civDoc.GetAlignmentIds();
                    bool trovato = false;
                    // With no alignments nothing is opened, errore stays empty, and the success
                    // message at the end still appears.
                    if (idCol.Count == 0)
                    {
                        m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + System.Convert.ToChar(10));
                        MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    else
                    {
                        // A single alignment is opened for write with no dialog shown.
                        if (idCol.Count == 1)
                        {
                            m_Alignment = CTrans.GetObject(idCol[0], OpenMode.ForWrite) as Alignment;
                            trovato = true;
                        }
                        else
                        {
                            // The combo is bound to the list from comboTracciati, showing "nome"
                            // and holding "id". Giving it the dialog's BindingContext lets the
                            // DataSource fill the items before the form is shown, so SelectedIndex
                            // 0 can preselect the first alignment.
                            AlignmentSelectionDialog alignmentDialog = new AlignmentSelectionDialog();
                            alignmentDialog.alignmentCombo.Items.Clear();
                            alignmentDialog.alignmentCombo.DataSource = comboTracciati(CTrans, idCol);
                            alignmentDialog.alignmentCombo.DisplayMember = "nome";
                            alignmentDialog.alignmentCombo.ValueMember = "id";
                            alignmentDialog.alignmentCombo.BindingContext = alignmentDialog.BindingContext;
                            alignmentDialog.alignmentCombo.SelectedIndex = 0;
                            alignmentDialog.Text = "Verifica Sopraelevazione";
                            alignmentDialog.tema = m_tema;
                            var dialogResult = alignmentDialog.Display();

                            // alignmentName is compared with ObjectId.ToString() of each id, so
                            // the dialog has to return the id's string form rather than the
                            // display name. The first match is used.
                            if (dialogResult == AlignmentSelectionDialog.status.OK)
                            {
                                string name = alignmentDialog.alignmentName;
                                foreach (ObjectId alId in idCol)
                                {
                                    if (alId.ToString() == name)
                                    {
                                        m_Alignment = CTrans.GetObject(alId, OpenMode.ForWrite) as Alignment;
                                        trovato = true;
                                        break;
                                    }
                                }
                            }
                            else if (dialogResult == AlignmentSelectionDialog.status.MANUAL)
                            {
                                PromptEntityOptions peo2 = new PromptEntityOptions("\nSelezionare tracciato:");
                                peo2.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                                peo2.AddAllowedClass(typeof(Alignment), false);

                                PromptEntityResult acSSPrompt = m_Editor.GetEntity(peo2);
                                if (acSSPrompt.ObjectId.IsNull == false)
                                {
                                    ObjectId acSSObj = acSSPrompt.ObjectId;
                                    m_Alignment = CTrans.GetObject(acSSObj, OpenMode.ForWrite) as Alignment;
                                    trovato = true;
                                }
                            }
                        }
                        // When no alignment was chosen (a dialog result other than OK or MANUAL,
                        // or no match), no curve is examined and the transaction is not committed.
                        if (trovato)
                        {
                            foreach (SuperelevationCurve superelevationCurve in m_Alignment.SuperelevationCurves)
                            {
                                double NormalCrownStartStation = 0;
                                double SECriticalStartStation = 0;
                                double FullSuperElevationReached = 0;
                                double FullSuperElevationEnded = 0;
                                double NormalCrownEndStation = 0;
                                double LevelRoadwayStation = double.NaN;
                                // Stations are sorted into runin (Normal region) and runout (any
                                // other region) by region type first and station type second. A
                                // station type that is missing from the curve leaves its value at
                                // 0, and the caps below still run against that 0. A missing level
                                // roadway stays NaN, so its cap is skipped.
                                foreach (SuperelevationCriticalStation superElevation in superelevationCurve.CriticalStations)
                                {
                                    if (superElevation.TransitionRegionType == SuperelevationTransitionRegionType.Normal)
                                    {
                                        if (superElevation.StationType == SuperelevationCriticalStationType.NormalCrownStart)
                                            NormalCrownStartStation = superElevation.Station;
                                        else if (superElevation.StationType == SuperelevationCriticalStationType.SECriticalStart)
                                            SECriticalStartStation = superElevation.Station;
                                        else if (superElevation.StationType == SuperelevationCriticalStationType.FullSuperElevationReached)
                                            FullSuperElevationReached = superElevation.Station;
                                    }
                                    else
                                    {
                                        // In the runout the station types feed these variables:
                                        // DaylightFullSuperElevationEnded gives
                                        // LevelRoadwayStation, SECriticalStart gives
                                        // FullSuperElevationEnded, and FullSuperElevationReached
                                        // gives NormalCrownEndStation.
                                        if (superElevation.StationType == SuperelevationCriticalStationType.DaylightFullSuperElevationEnded)
                                            LevelRoadwayStation = superElevation.Station;
                                        else if (superElevation.StationType == SuperelevationCriticalStationType.SECriticalStart)
                                            FullSuperElevationEnded = superElevation.Station;
                                        else if (superElevation.StationType == SuperelevationCriticalStationType.FullSuperElevationReached)
                                            NormalCrownEndStation = superElevation.Station;
                                    }
                                }

                                // The runin is capped forward from NormalCrownStart. Example:
                                // NormalCrownStart 100 and SECriticalStart 140 give a gap of 40,
                                // so SECriticalStart becomes 125. A station 40 before the start,
                                // at 60, also becomes 125, because only the absolute gap is
                                // tested.
                                if (Math.Abs(SECriticalStartStation - NormalCrownStartStation) > 25)
                                {
                                    SECriticalStartStation = NormalCrownStartStation + 25;
                                    modificato = true;
                                }

                                // This uses SECriticalStart after the cap above, so the caps
                                // chain. Continuing the example, FullSuperElevationReached 180 is
                                // 55 past 125 and becomes 150. Swapping the two tests would
                                // measure against the old value.
                                if (Math.Abs(FullSuperElevationReached - SECriticalStartStation) > 25)
                                {
                                    FullSuperElevationReached = SECriticalStartStation + 25;
                                    modificato = true;
                                }

                                // The runout is capped backward from the level roadway. Example:
                                // level roadway 500 and runout SECriticalStart 440 give a gap of
                                // 60, so FullSuperElevationEnded becomes 475. A NaN level roadway
                                // makes the difference NaN, the comparison is false, and nothing
                                // changes.
                                if (Math.Abs(LevelRoadwayStation - FullSuperElevationEnded) > 25.0)
                                {
                                    FullSuperElevationEnded = LevelRoadwayStation - 25;
                                    modificato = true;
                                }

                                // This is measured from the possibly moved
                                // FullSuperElevationEnded. Continuing: 475 against a
                                // NormalCrownEnd of 400 is a gap of 75, so NormalCrownEnd becomes
                                // 450.
                                if (Math.Abs(FullSuperElevationEnded - NormalCrownEndStation) > 25)
                                {
                                    NormalCrownEndStation = FullSuperElevationEnded - 25;
                                    modificato = true;
                                }

                                // NormalCrownStart and the level roadway are never written back;
                                // they act only as anchors for the caps.
                                if (modificato)
                                {
                                    // The first pass writes the runin SECriticalStart and
                                    // FullSuperElevationReached. In any non-Normal region it also
                                    // writes SECriticalStart from FullSuperElevationEnded. The 0.1
                                    // tolerance skips stations that already sit at their capped
                                    // value.
                                    foreach (SuperelevationCriticalStation superElevation in superelevationCurve.CriticalStations)
                                    {
                                        if (superElevation.TransitionRegionType == SuperelevationTransitionRegionType.Normal)
                                        {
                                            if (superElevation.StationType == SuperelevationCriticalStationType.SECriticalStart)
                                            {
                                                if (Math.Abs(superElevation.Station - SECriticalStartStation) > 0.1)
                                                    superElevation.Station = SECriticalStartStation;
                                            }
                                            else if (superElevation.StationType == SuperelevationCriticalStationType.FullSuperElevationReached)
                                            {
                                                if (Math.Abs(superElevation.Station - FullSuperElevationReached) > 0.1)
                                                    superElevation.Station = FullSuperElevationReached;
                                            }
                                        }
                                        else
                                        {
                                            if (superElevation.StationType == SuperelevationCriticalStationType.SECriticalStart)
                                            {
                                                if (Math.Abs(superElevation.Station - FullSuperElevationEnded) > 0.1)
                                                    superElevation.Station = FullSuperElevationEnded;
                                            }
                                        }
                                    }
                                    // The second pass touches only the Backward region, moving its
                                    // FullSuperElevationReached to NormalCrownEndStation.
                                    foreach (SuperelevationCriticalStation superElevation in superelevationCurve.CriticalStations)
                                    {
                                        if (superElevation.TransitionRegionType == SuperelevationTransitionRegionType.Backward)
                                        {
                                            if (superElevation.StationType == SuperelevationCriticalStationType.FullSuperElevationReached)
                                            {
                                                if (Math.Abs(superElevation.Station - NormalCrownEndStation) > 0.1)
                                                    superElevation.Station = NormalCrownEndStation;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // The transaction is committed only when at least one station moved. Otherwise
                    // it is disposed without a commit, and the opens of the alignment are discarded.
                    if (modificato)
                    {
                        CTrans.Commit();
                    }
                }
            }
            catch (SystemException ex)
            {
                // Leaving the using block through an exception disposes the transaction without a
                // commit, so no station change from this run is kept. The message is kept in
                // errore for the dialog below.
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10));
                errore = "ERRORE: " + ex.Message;
            }


            // The editor is regenerated after every run, whatever the outcome, so any moved
            // stations show on screen.
            m_Editor.Regen();
            // The message chosen depends only on errore, which a caught exception above sets.
            if (errore != "")
            {
                MessageBox.Show(errore, "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                m_Editor.WriteMessage("Sopraelevazione verificata correttamente");
                MessageBox.Show("Sopraelevazione verificata correttamente", "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// The two commands differ only in the letter passed to perditaTracciato: "S" here and "R"
        /// for PerditaTracciatoRampe.
        /// </summary>
        [CommandMethod("PerditaTracciato")]
        public void perditaTracciatoS()
        {
            perditaTracciato("S");
        }
        [CommandMethod("PerditaTracciatoRampe")]
        public void perditaTracciatoR()
        {
            perditaTracciato("R");
        }

        /// <summary>
        /// FUNZIONI UTILI
        /// </summary>
        /// <param name="prf">Profilo</param>
        /// <param name="pt">Punto</param>
        /// <returns></returns>
        public static ObjectId FindProfileViewAtPoint(Profile prf, Point3d pt)
        {
            // Searches the profile views of the profile's own alignment and returns the first one
            // whose FindStationAndElevationAtXY accepts the point. If none does, it returns
            // ObjectId.Null. ObjectId.GetObject uses the top transaction, so the caller must
            // already have one open. The station and elevation found are discarded.
            var value = ObjectId.Null;
            ObjectId aliId = prf.AlignmentId;
            ObjectIdCollection prfViewIds = (aliId.GetObject(OpenMode.ForRead) as Alignment).GetProfileViewIds();
            ProfileView prfView;
            double station, elevation;
            station = 0;
            elevation = 0;

            foreach (ObjectId id in prfViewIds)
            {
                prfView = id.GetObject(OpenMode.ForRead) as ProfileView;

                if (prfView.FindStationAndElevationAtXY(pt.X, pt.Y, ref station, ref elevation))
                {
                    value = prfView.ObjectId;
                    break;
                }
            }

            return value;
        }
        /// <summary>
        /// Intersezione fra segmenti
        /// </summary>
        /// <param name="p1">punto iniziale primo segmento</param>
        /// <param name="p2">punto finale primo segmento</param>
        /// <param name="p3">punto iniziale secondo segmento</param>
        /// <param name="p4">punto finale secondo segmento</param>
        /// <returns></returns>
        public Point3d getIntersect(Point3d p1, Point3d p2, Point3d p3, Point3d p4)
        {
            // Intersects the infinite lines through p1-p2 and p3-p4 in the XY plane; Z is ignored
            // and the result has Z 0. Lines whose direction cross product is under 0.0001 count as
            // parallel and give the origin. Example: (0,0)-(2,2) and (0,2)-(2,0) give coeff 2, m
            // 2, coeff2 -2 and m2 2, so the denominator is 8, x = 8/8 = 1, and y = 0 + (2/2)*(1-0)
            // = 1, giving (1,1,0).
            Point3d pRes = new Point3d();
            double coeff, m;
            try
            {
                coeff = p2.Y - p1.Y;
                m = p2.X - p1.X;
                double coeff2 = p4.Y - p3.Y;
                double m2 = p4.X - p3.X;

                if (Math.Abs(coeff * m2 - coeff2 * m) < 0.0001)
                {
                    pRes = new Point3d(0, 0, 0);
                }
                else
                {
                    // This comes from setting the two point-slope line equations equal and
                    // multiplying through by m*m2. y is then taken from the first line's slope.
                    double x = ((p3.Y - p1.Y) * m * m2 + coeff * m2 * p1.X - coeff2 * m * p3.X) / (coeff * m2 - coeff2 * m);
                    double y = p1.Y + (coeff / m) * (x - p1.X);

                    pRes = new Point3d(x, y, 0);
                }
            }
            catch (SystemException) { }

            return pRes;
        }
        /// <summary>
        /// Controllo se il punto testato appartiene o meno al segmento definito da p1 e p2
        /// </summary>
        /// <param name="pTest">punto da testare</param>
        /// <param name="p1">estremo sx segmento</param>
        /// <param name="p2">estremo dx segmento</param>
        /// <param name="pVer3D">se attivo il controllo avviene su tre dimensioni</param>
        /// <returns></returns>
        public bool isAppartieneSegmento(Point3d pTest, Point3d p1, Point3d p2, bool pVer3D)
        {
            bool pAppartiene = false;
            try
            {
                // An endpoint match within 0.001 in X and Y returns at once. With pVer3D set, Z
                // must also match within 0.001, so the 3D check further down never runs for
                // endpoints.
                if (Math.Abs(pTest.X - p1.X) <= 0.001 & Math.Abs(pTest.Y - p1.Y) <= 0.001)
                {
                    if (pVer3D)
                        pAppartiene = (Math.Abs(pTest.Z - p1.Z) <= 0.001);
                    else
                        pAppartiene = true;
                    return pAppartiene;
                }
                else if (Math.Abs(pTest.X - p2.X) <= 0.001 & Math.Abs(pTest.Y - p2.Y) <= 0.001)
                {
                    if (pVer3D)
                        pAppartiene = (Math.Abs(pTest.Z - p2.Z) <= 0.001);
                    else
                        pAppartiene = true;
                    return pAppartiene;
                }
                else
                {
                    // For near-vertical or near-horizontal segments one coordinate is tested against
                    // the line, and the other against the span between the endpoints.
                    if (Math.Abs(p2.X - p1.X) < 0.001)
                    {
                        pAppartiene = Math.Abs(pTest.X - p1.X) <= 0.001
                            && pTest.Y >= Math.Min(p1.Y, p2.Y) - 0.001 && pTest.Y <= Math.Max(p1.Y, p2.Y) + 0.001;
                    }
                    else if (Math.Abs(p2.Y - p1.Y) < 0.001)
                    {
                        pAppartiene = Math.Abs(pTest.Y - p1.Y) <= 0.001
                            && pTest.X >= Math.Min(p1.X, p2.X) - 0.001 && pTest.X <= Math.Max(p1.X, p2.X) + 0.001;
                    }
                    else
                    {
                        // Otherwise the point is on the line when its parametric position along X
                        // and along Y agree within 0.001, and its X must lie between the endpoints.
                        pAppartiene = Math.Abs(Math.Abs((pTest.Y - p1.Y) / (p2.Y - p1.Y) - (pTest.X - p1.X) / (p2.X - p1.X))) < 0.001
                            && pTest.X >= Math.Min(p1.X, p2.X) - 0.001 && pTest.X <= Math.Max(p1.X, p2.X) + 0.001;
                    }
                }

                // For a sloping segment the point's height fraction along the segment must match
                // its horizontal distance fraction from the lower endpoint. Example: p1 (0,0,0),
                // p2 (10,0,5) and pTest (4,0,2) pass the horizontal XY test. Then dist12 = 10,
                // dist1a = 4, dh = 2 and dH = 5, so 0.4 equals 0.4 and the result is true.
                if (pAppartiene && pVer3D)
                {
                    if (Math.Abs(p1.Z - p2.Z) <= 0.001)
                    {
                        pAppartiene = Math.Abs(pTest.Z - p1.Z) <= 0.001;
                    }
                    else
                    {
                        if (pTest.Z <= Math.Min(p2.Z, p1.Z) - Math.Abs(0.0005) ||
                            pTest.Z >= Math.Max(p2.Z, p1.Z) + Math.Abs(0.0005))
                        {
                            pAppartiene = false;
                        }
                        else
                        {
                            double dist12 = GetDist2Point(p1, p2, false);
                            double dist1a = GetDist2Point(pTest, (p1.Z < p2.Z) ? p1 : p2, false);
                            double dh = pTest.Z - Math.Min(p1.Z, p2.Z);
                            double dH = Math.Max(p1.Z, p2.Z) - Math.Min(p1.Z, p2.Z);

                            pAppartiene = Math.Abs(dh / dH - dist1a / dist12) < 0.001;
                        }
                    }

                }
            }
            catch (System.Exception)
            {
                // Any exception during the tests gives false rather than propagating.
                pAppartiene = false;
            }

            return pAppartiene;
        }
        /// <summary>
        /// Distanza fra due punti
        /// </summary>
        /// <param name="p1">punto 1</param>
        /// <param name="p2">punto 1</param>
        /// <param name="pVer3D">distanza 3D</param>
        /// <returns></returns>
        public double GetDist2Point(Point3d p1, Point3d p2, bool pVer3D)
        {
            // The -1 is returned only if the computation throws. With pVer3D false Z is ignored.
            // Example: (0,0,0) to (3,4,12) gives 5 in 2D and 13 in 3D.
            double dist = -1.0;

            try
            {
                if (pVer3D)
                {
                    dist = Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2) + Math.Pow(p2.Z - p1.Z, 2));
                }
                else
                {
                    dist = Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2));
                }

            }
            catch (SystemException) { }

            return dist;
        }
        /// <summary>
        /// Lettura classi stradali
        /// </summary>
        /// <param name="roadClass">classe stradale</param>
        /// <returns></returns>
        public double leggeVpMax(string roadClass)
        {
            // Reads nomefile_classi_stradali, finds the first classe element whose descrizione
            // attribute equals roadClass, and returns the first VpMax element read after it. An
            // unknown class, or reaching another classe before any VpMax, returns 0. A file or XML
            // error is caught, reported and also returns 0.
            double res = 0;
            try
            {
                using (XmlTextReader xmlRead = new XmlTextReader(nomefile_classi_stradali))
                {
                    // With a null resolver the reader does not fetch external DTDs or entities
                    // referenced by the file.
                    xmlRead.XmlResolver = null;
                    bool stopRead = false;
                    while (xmlRead.ReadToFollowing("classe") && !stopRead)
                    {
                        if (xmlRead.GetAttribute("descrizione") == roadClass)
                        {
                            bool stopDescent = false;
                            while (xmlRead.Read() && !stopDescent)
                            {
                                if (xmlRead.NodeType == XmlNodeType.Element)
                                {
                                    switch (xmlRead.Name)
                                    {
                                        case "VpMax":
                                            // ReadElementContentAsDouble parses the XML number
                                            // format, so the file uses '.' as its decimal
                                            // separator whatever the machine's culture.
                                            res = xmlRead.ReadElementContentAsDouble();
                                            //Interrompi lettura
                                            stopDescent = true;
                                            break;

                                        case "classe":
                                            //Interrompi lettura
                                            stopDescent = true;
                                            break;

                                        default:
                                            break;
                                    }
                                }
                            }
                            //Interrompi lettura
                            stopRead = true;
                        }
                    }

                }
            }
            catch (SystemException) 
            {
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + System.Convert.ToChar(10));
                res = 0;
            }

            return res;
        }
        /// <summary>
        /// Legge distanza minima per ogni stazione
        /// </summary>
        /// <param name="stazione">Stazione da leggere</param>
        /// <returns></returns>
        public double leggeDistanzaRicomparsaStazione(double stazione, List<distRicomparsa> listaDistRicomparsa)
        {
            // Finds the design speed in effect at stazione: the loop keeps the last entry whose
            // Station is not past stazione and stops at the first one beyond it, so DesignSpeeds
            // is taken in station order. If that gives 0, for example a station before the first
            // entry, the last entry's speed is used instead. An empty DesignSpeeds makes Last
            // throw, which is caught and returns 0.
            double res = 0;
            try
            {
                double VpMax = 0;

                //Controllo velocità progetto alignment
                foreach (DesignSpeed item in m_Alignment.DesignSpeeds)
                {
                    if (item.Station > stazione)
                    {
                        break;
                    }
                    VpMax = item.Value;
                }

                //Nel caso non ci siano distanze di ricomparsa ipotizzo massimo vista
                if (VpMax == 0)
                {
                    VpMax = m_Alignment.DesignSpeeds.Last().Value;
                }
                
                // Relies on listaDistRicomparsa being sorted by vel ascending, as
                // leggeDistanzeRicomparsa returns it. It takes the distance of the highest entry
                // not above VpMax. Example with (60,50), (80,70), (100,100): VpMax 90 gives 70,
                // VpMax 50 gives the first entry's 50, and VpMax 120 finds no larger entry and
                // falls to the last, 100.
                for (int i = 0; i < listaDistRicomparsa.Count; i++)
                {
                    if (listaDistRicomparsa[i].vel > VpMax)
                    {
                        if (i > 0)
                        {
                            res = listaDistRicomparsa[i - 1].dist;
                            break;
                        }
                        else
                        {
                            res = listaDistRicomparsa[0].dist;
                            break;
                        }
                    }
                }
                    
                // A res of 0 covers both no entry above VpMax and a chosen distance that is itself
                // 0. Either way the last, highest-speed distance is used, and an empty list throws
                // here and is caught.
                if (res == 0)
                {
                    res = listaDistRicomparsa.Last().dist;
                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore lettura distanza minima stazione!" + System.Convert.ToChar(10));
                res = 0;
            }

            return res;
        }

        /// <summary>
        /// Lettura distanze di ricomparsa
        /// </summary>
        /// <returns></returns>
        public List<distRicomparsa> leggeDistanzeRicomparsa()
        {
            // Builds one entry per dato element of nomefile_distanze_ricomparsa from its VpMax and
            // Distanza children. A child that is not found leaves 0 in that field.
            List<distRicomparsa> res = new List<distRicomparsa>();
            try
            {
                using (XmlTextReader xmlRead = new XmlTextReader(nomefile_distanze_ricomparsa))
                {
                    xmlRead.XmlResolver = null;
                    double VpMax = 0;
                    double distance = 0;
                    while (xmlRead.ReadToFollowing("dato"))
                    {
                        // The inner loop reads the children of the current dato and stops when the
                        // reader lands on an end tag.
                        while (xmlRead.Read() && xmlRead.NodeType != XmlNodeType.EndElement)
                        {
                            if (xmlRead.NodeType == XmlNodeType.Element)
                            {
                                switch (xmlRead.Name)
                                {
                                    case "VpMax":
                                        VpMax = xmlRead.ReadElementContentAsDouble();
                                        break;

                                    case "Distanza":
                                        distance = xmlRead.ReadElementContentAsDouble();
                                        break;

                                    default:
                                        break;
                                }
                            }
                        }
                        distRicomparsa app;
                        app.vel = VpMax;
                        app.dist = distance;
                        res.Add(app);
                        // Both values are reset so that one dato's numbers never carry into the
                        // next.
                        VpMax = 0;
                        distance = 0;
                    }
                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione distanze ricomparsa!" + System.Convert.ToChar(10));
            }

            // The list is sorted ascending by speed, which leggeDistanzaRicomparsaStazione needs.
            // After a read error the entries gathered so far are still returned sorted.
            return res.OrderBy(x => x.vel).ToList();
        }

        public double leggeDistanzaRicomparsaOLD(double VpMax)
        {
            // Walks the dato elements in file order and returns the Distanza of the first one
            // whose VpMax equals the requested speed within 0.001. If none matches, or the file
            // cannot be read, it returns 0.
            double res = 0;
            try
            {
                using (XmlTextReader xmlRead = new XmlTextReader(nomefile_distanze_ricomparsa))
                {
                    xmlRead.XmlResolver = null;
                    bool stopRead = false;
                    double VpMaxXML = 0;
                    double distance = 0;
                    while (xmlRead.ReadToFollowing("dato") && !stopRead)
                    {
                        bool stopDescent = false;
                        while (xmlRead.Read() && !stopDescent)
                        {
                            if (xmlRead.NodeType == XmlNodeType.Element)
                            {
                                switch (xmlRead.Name)
                                {
                                    case "VpMax":
                                        VpMaxXML = xmlRead.ReadElementContentAsDouble();
                                        break;

                                    case "Distanza":
                                        distance = xmlRead.ReadElementContentAsDouble();
                                        break;

                                    case "dato":
                                        //Interrompi lettura
                                        stopDescent = true;
                                        break;

                                    default:
                                        break;
                                }
                            }
                        }
                        // VpMaxXML and distance are not reset between dato elements, so a dato
                        // that lacks one child reuses the value read before it.
                        if ((Math.Abs(VpMaxXML - VpMax) < 0.001))
                        {
                            res = distance;

                            //Interrompi lettura
                            stopRead = true;
                        }
                    }
                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione distanze ricomparsa!" + System.Convert.ToChar(10));
                res = 0;
            }

            return res;
        }

        private List<tangente> getTangentiDossi()
        {
            // For each crest entity of m_VProfile in station order, it samples from StartStation
            // to EndStation every PASSOCALCOLO and keeps the samples with grade of 0 or more.
            // These form the rising side of each crest. Each sample stores (station, elevation) in
            // profile terms together with the grade. PASSOCALCOLO must be above zero or the loop
            // never ends. Example: a crest from 100 to 130 with step 10 samples 100, 110, 120 and
            // 130.
            List<tangente> res = new List<tangente>();

            try
            {
                foreach (ProfileEntity item in m_VProfile.Entities)
                {
                    if (checkDosso(item))
                    {
                        double actualStaz = item.StartStation;
                        while (actualStaz <= item.EndStation)
                        {
                            if (m_VProfile.GradeAt(actualStaz) >= 0.0)
                            {
                                tangente app;
                                app.pStazione = new Point3d(actualStaz, m_VProfile.ElevationAt(actualStaz), 0);
                                app.coeff = m_VProfile.GradeAt(actualStaz);
                                res.Add(app);
                            }
                            actualStaz += PASSOCALCOLO;
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10));
            }
            return res;
        }

        private List<tangente> getTangentiDossiRitorno()
        {
            // The mirror of getTangentiDossi: entities are taken in reverse order and sampled from
            // EndStation down to StartStation, keeping grades of 0 or less. A sample with a grade
            // of exactly 0 at a crest top appears in both lists.
            List<tangente> res = new List<tangente>();

            try
            {
                foreach (ProfileEntity item in m_VProfile.Entities.Reverse())
                {
                    if (checkDosso(item))
                    {
                        double actualStaz = item.EndStation;
                        while (actualStaz >= item.StartStation)
                        {
                            if (m_VProfile.GradeAt(actualStaz) <= 0.0)
                            {
                                tangente app;
                                app.pStazione = new Point3d(actualStaz, m_VProfile.ElevationAt(actualStaz), 0);
                                app.coeff = m_VProfile.GradeAt(actualStaz);
                                res.Add(app);
                            }
                            actualStaz -= PASSOCALCOLO;
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10));
            }
            return res;
        }
        private bool checkDossi()
        {
            // Stops at the first crest entity found. An exception while enumerating is swallowed,
            // leaving the result as it was at that point.
            bool res = false;
            try
            {
                foreach (ProfileEntity item in m_VProfile.Entities)
                {
                    if (checkDosso(item))
                    {
                        res = true;
                        break;
                    }
                }
            }
            catch (System.Exception) { }
            return res;
        }
        /// <summary>
        /// Returns true only when the entity is a symmetric parabola, an asymmetric parabola or a
        /// circular curve whose CurveType is Crest (a "dosso"). Tangents and any other entity type
        /// give false. A failed cast or property read is caught and also gives false.
        /// </summary>
        private bool checkDosso(ProfileEntity pEnt)
        {
            bool res = false;
            try
            {
                //Controllo se è un dosso
                switch (pEnt.EntityType)
                {
                    case (ProfileEntityType.ParabolaAsymmetric):
                        if (((ProfileParabolaAsymmetric)pEnt).CurveType == Autodesk.Civil.VerticalCurveType.Crest)
                        {
                            res = true;
                        }
                        break;

                    case (ProfileEntityType.ParabolaSymmetric):
                        if (((ProfileParabolaSymmetric)pEnt).CurveType == Autodesk.Civil.VerticalCurveType.Crest)
                        {
                            res = true;
                        }
                        break;

                    case (ProfileEntityType.Circular):
                        if (((ProfileCircular)pEnt).CurveType == Autodesk.Civil.VerticalCurveType.Crest)
                        {
                            res = true;
                        }
                        break;

                    default:
                        break;
                }
            }
            catch (System.Exception) { }

            return res;
        }
    }
}
