/*
 * Holds shared alignment, assembly and profile references for the plugin's analyses, and provides
 * two editing routines on a Civil 3D drawing. One takes a sub-entity id from the static vertical
 * profile, asks the user for a new radius in an input box and writes it back to that parabolic
 * curve in a transaction. The other, run as the VerificaSopraelevazione command, picks one
 * alignment: the only one present, one chosen in a dialog, or one clicked on screen. For each
 * superelevation curve it then limits the spacing between chained critical stations to 25 units,
 * and it commits only if some spacing was clamped. System exceptions are caught in both routines:
 * the command reports them in a message box, while the radius edit drops them silently.
 */
using System;
using GarvaVex;
using BCmn = Autodesk.AutoCAD.Runtime;
using BApl = Autodesk.AutoCAD.ApplicationServices.Core;
using BDbs = Autodesk.AutoCAD.DatabaseServices;
using BEdt = Autodesk.AutoCAD.EditorInput;
using BWnd = Autodesk.AutoCAD.Windows;
using BGem = Autodesk.AutoCAD.Geometry;
using BExc = Autodesk.AutoCAD.Runtime.Exception;
using BXdt = Autodesk.AutoCAD.EditorInput;
using BGrf = Autodesk.AutoCAD.GraphicsInterface;
using BRtm = Autodesk.AutoCAD.Runtime;
using BLys = Autodesk.AutoCAD.LayerManager;

using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Internal;
using Autodesk.Civil;
using AcGe = Autodesk.AutoCAD.Geometry;
using AcGeIn = Autodesk.AutoCAD.Internal;
using System.ComponentModel;
using Autodesk.Civil.ApplicationServices;

using System.Runtime.Hosting;
using BDgf = Autodesk.AutoCAD.DatabaseServices.Filters;
using Microsoft.VisualBasic; 

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {
        // /variabili globali x picchettamento
        public Autodesk.Civil.DatabaseServices.Alignment m_Alignment;
        public Autodesk.Civil.DatabaseServices.Assembly m_Assembly;
        public Autodesk.Civil.DatabaseServices.Profile m_ProfiloVel;
        /// <summary>
        /// Static, unlike the other profiles, so one value is shared by every instance of the
        /// class; modificaRaggioAltimetria looks its entities up here, so it must be assigned first
        /// or the lookup throws and the exception is swallowed.
        /// </summary>
        public static Autodesk.Civil.DatabaseServices.Profile m_ProfiloAlt;
        public Autodesk.Civil.DatabaseServices.Profile m_RadiusProfile;
        public Autodesk.Civil.DatabaseServices.Profile m_VpProfile; // profilo pendenze
        public Autodesk.Civil.DatabaseServices.Profile m_VdiagramProfile; // profilo del diagramma di velocistica
        public Autodesk.Civil.DatabaseServices.Profile m_VProfile; // profilo velocità stimata
        public Autodesk.Civil.DatabaseServices.Profile m_SpeedProfile; // profilo velocità stimata al variare del tempo
        public Autodesk.Civil.DatabaseServices.Profile m_VisProfile;//profilo visibilità
        public Autodesk.Civil.DatabaseServices.Profile m_VisProfileR; //profilo visibilità di ritorno
        public Autodesk.Civil.DatabaseServices.Profile m_VisEffProfile;//profilo visibilità effettiva
        public Autodesk.Civil.DatabaseServices.Profile m_VisMinProfile;//profilo visibilità minima
        public Autodesk.Civil.DatabaseServices.Profile m_VisEffProfileR;//profilo visibilità effettiva di ritorno
        public Autodesk.Civil.DatabaseServices.Profile m_VisMinProfileR;//profilo visibilità minima di ritorno
        public Autodesk.Civil.DatabaseServices.Profile m_CuttingProfile;//linea dell'eventuale piano orizzontale su cui verificare la visibilità
        public string m_sepdec;

        private const int colAndata = 140;			//colore di andata
        private const int colAndataCorsia = 50;		//colore di andata (visibilità corsia specifica)
        private const int colRitorno = 210;			//colore di ritorno
        private const int colRitornoCorsia = 140;	//colore di ritorno (visibilità corsia specifica)
        private const double magnitudo = 1000.0;	//arrotondamento decimali per confronti nei cicli forEach

        // /converte un click su un raccordo altimetrico specifico in un raccordo parabolico simmetrico standard e modifica il relativo raggio
        public void modificaRaggioAltimetria(uint eTag)
        {
            // Every failure inside ends in the empty catch below, so the method returns with the
            // radius unchanged and no message: a cast exception when the entity is not a symmetric
            // parabola, a FormatException from a non-numeric entry, or a null static profile.
            try
            {
                //leggiamo l'entity su cui si è cliccato
                Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric raccordo = (Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric)(m_ProfiloAlt.Entities.EntityAtId(eTag));
                // The current radius is shown rounded to one decimal in the prompt, so 1234.56
                // appears as 1234.6; the input box itself starts empty.
                string raggio = raccordo.Radius.ToString("0.0");
                string output = Microsoft.VisualBasic.Interaction.InputBox("Nuovo raggio (" + raggio + ")", "Modifica raggio raccordo altimetrico circolare", "", -1, -1);
                if ((output != "") && (System.Convert.ToDouble(output) > 0.0))
                {
                    Autodesk.AutoCAD.ApplicationServices.Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
                    Autodesk.AutoCAD.DatabaseServices.Database db = doc.Database;
                    Autodesk.AutoCAD.EditorInput.Editor ed = doc.Editor;

                    // The radius is set inside a transaction that is committed at once; if the
                    // conversion or the setter throws, the using block disposes the transaction
                    // uncommitted and the change is rolled back.
                    using (Autodesk.AutoCAD.DatabaseServices.Transaction trans = db.TransactionManager.StartTransaction())
                    {
                        raccordo.Radius = System.Convert.ToDouble(output);
                        trans.Commit();
                    }
                }
            }
            catch (System.SystemException)
            {
            }
        }
        /// <summary>
        /// Registered as the VerificaSopraelevazione command; after selecting an alignment it walks
        /// every superelevation curve and moves critical stations so the checked neighbouring pairs
        /// are at most 25 station units apart.
        /// </summary>
        [Autodesk.AutoCAD.Runtime.CommandMethodAttribute("VerificaSopraelevazione")]
        public void sopraelevationCheck()
        {
            // /Corregge le tangenze e gli intervalli delle sopraelevazioni
            initGlobal();
            // errore is a field, so it is cleared first to keep a message from an earlier run from
            // reaching the final message box.
            errore = "";
            // Set once for the whole command, not per curve, and decides the commit at the end;
            // after one curve is clamped, later curves also go through the rewrite loops, which
            // leave stations alone when they already match within 0.1.
            bool modificato = false;
            try
            {
                CivilDocument civDoc = CivilApplication.ActiveDocument;
                // One transaction spans selection and edits; the alignment is opened ForWrite so
                // its superelevation stations can be changed, and if no commit happens, disposing
                // the transaction discards everything.
                using (Autodesk.AutoCAD.DatabaseServices.Transaction myT = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                {
                    Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection alignIds = civDoc.GetAlignmentIds(); //Returns ObjectIdCollection of Alignment ObjectIds in the current Civil Docuement.
                    bool daAnalizzare = false;
                    // Three paths follow: with no alignment the command only reports it, exactly
                    // one is taken without asking, and several open the selection dialog.
                    if (alignIds.Count == 0)
                    {
                        m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));
                        System.Windows.Forms.MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Verifica Sopraelevazione", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);

                    }
                    else if (alignIds.Count == 1)
                    {

                        m_Alignment = myT.GetObject(alignIds[0], Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Alignment; //Opens Alignment located in the Document with specified ObjectId and creates an instance of that entity in this transaction.
                        daAnalizzare = true;
                    }
                    else
                    {
                        AlignmentSelectionDialog d = new AlignmentSelectionDialog();
                        d.alignmentCombo.Items.Clear();
                        // The combo is filled from comboTracciati with items exposing nome for
                        // display and id as value.
                        d.alignmentCombo.DataSource = comboTracciati(myT, alignIds);
                        d.alignmentCombo.DisplayMember = "nome";
                        d.alignmentCombo.ValueMember = "id";
                        // Giving the combo the dialog's BindingContext lets the data source bind
                        // before the form is shown, so setting SelectedIndex to 0 takes effect.
                        d.alignmentCombo.BindingContext = d.BindingContext;
                        d.alignmentCombo.SelectedIndex = 0;
                        d.Text = "Verifica Sopraelevazione";
                        AlignmentSelectionDialog.status ris = d.Display();
                        if (ris == AlignmentSelectionDialog.status.OK)
                        {
                            // alignmentName is compared with each ObjectId's string form, so only
                            // a value equal to an id's text finds a match; with no match
                            // daAnalizzare stays false and no check runs.
                            string al = d.alignmentName;
                            foreach (Autodesk.AutoCAD.DatabaseServices.ObjectId id in alignIds)
                            {
                                if (id.ToString() == al)
                                {
                                    m_Alignment = myT.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Alignment; //Opens Alignment located in the Document with specified ObjectId and creates an instance of that entity in this transaction.
                                    daAnalizzare = true;
                                    break;
                                }
                            }

                        }
                        else if (ris == AlignmentSelectionDialog.status.MANUAL)
                        {
                            Autodesk.AutoCAD.EditorInput.PromptEntityOptions peo = new Autodesk.AutoCAD.EditorInput.PromptEntityOptions("\nSelezionare tracciato:");
                            peo.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                            // Passing false accepts Alignment objects exactly, not derived
                            // classes; other picks get the reject message and the prompt repeats.
                            peo.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);
                            Autodesk.AutoCAD.EditorInput.PromptEntityResult res = m_Editor.GetEntity(peo);
                            // A cancelled or failed pick returns a null ObjectId, which leaves
                            // daAnalizzare false.
                            if (!res.ObjectId.IsNull)
                            {
                                Autodesk.AutoCAD.DatabaseServices.ObjectId id = res.ObjectId;
                                m_Alignment = myT.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Alignment; //Opens Alignment located in the Document with specified ObjectId and creates an instance of that entity in this transaction.
                                daAnalizzare = true;
                            }
                        }

                    }
                    //se almeno un tracciato è stato correttamente selezionato procedo alla verifica
                    if (daAnalizzare)
                    {
                        // Each superelevation curve is handled on its own: its stations are read
                        // into six variables, checked against the 25-unit limit and written back.
                        foreach (Autodesk.Civil.DatabaseServices.SuperelevationCurve seCurve in m_Alignment.SuperelevationCurves)
                        {
                            double sp1, sp2, sp3;
                            double sp2Fst, sp1Lst, sp2Lst;
                            // All six reset to zero for each curve, so a station type absent from
                            // the curve keeps 0 and takes part in the comparisons with that value.
                            sp1 = sp2 = sp3 = 0.0;
                            sp2Fst = sp1Lst = sp2Lst = 0.0;

                            foreach (Autodesk.Civil.DatabaseServices.SuperelevationCriticalStation criticalStation in seCurve.CriticalStations)
                            {
                                // TransitionIn stations form the entry chain EndNormalCrown (sp1),
                                // LevelCrown (sp2), ReverseCrown (sp3); every other region type
                                // feeds the exit chain ReverseCrown (sp2Fst), LevelCrown (sp1Lst),
                                // BeginNormalCrown (sp2Lst); with several stations of one kind,
                                // the last one enumerated wins.
                                if (criticalStation.TransitionRegionType == SuperelevationTransitionRegionType.TransitionIn)
                                {
                                    switch (criticalStation.StationType)
                                    {
                                        case SuperelevationCriticalStationType.EndNormalCrown:
                                            sp1 = criticalStation.Station;
                                            break;
                                        case SuperelevationCriticalStationType.LevelCrown:
                                            sp2 = criticalStation.Station;
                                            break;
                                        case SuperelevationCriticalStationType.ReverseCrown:
                                            sp3 = criticalStation.Station;
                                            break;
                                    }
                                }
                                else
                                {
                                    if (criticalStation.StationType == SuperelevationCriticalStationType.ReverseCrown)
                                        sp2Fst = criticalStation.Station;
                                    else if (criticalStation.StationType == SuperelevationCriticalStationType.LevelCrown)
                                        sp1Lst = criticalStation.Station;
                                    else if (criticalStation.StationType == SuperelevationCriticalStationType.BeginNormalCrown)
                                        sp2Lst= criticalStation.Station;


                                }

                            }
                            // The entry side is clamped forward from EndNormalCrown: sp1 = 100 and
                            // sp2 = 140 give 40 > 25, so sp2 becomes 125; then sp3 = 170 is
                            // checked against the new sp2, 45 > 25, so sp3 becomes 150. The order
                            // matters because each check uses the value the previous one moved.
                            if (System.Math.Abs(sp2 - sp1) > 25.0)
                            {
                                sp2 = sp1 + 25.0;
                                modificato = true;
                            }
                            if (System.Math.Abs(sp3 - sp2) > 25.0)
                            {
                                sp3 = sp2 + 25.0;
                                modificato = true;
                            }
                            // The exit side is clamped backward from BeginNormalCrown: sp2Lst =
                            // 500 and sp1Lst = 460 give 40, so sp1Lst becomes 475; sp2Fst = 430
                            // against the new 475 gives 45, so sp2Fst becomes 450. EndNormalCrown
                            // and BeginNormalCrown themselves are never moved.
                            if (System.Math.Abs(sp2Lst - sp1Lst) > 25.0)
                            {
                                sp1Lst = sp2Lst - 25.0;
                                modificato = true;
                            }
                            if (System.Math.Abs(sp1Lst - sp2Fst) > 25.0)
                            {
                                sp2Fst = sp1Lst - 25.0;
                                modificato = true;
                            }

                            // The write-back only reassigns stations that differ from the computed
                            // value by more than 0.1, so stations the clamps left alone keep their
                            // exact values.
                            if (modificato)
                            {
                                foreach (Autodesk.Civil.DatabaseServices.SuperelevationCriticalStation criticalStation in seCurve.CriticalStations)
                                {
                                    if (criticalStation.TransitionRegionType == SuperelevationTransitionRegionType.TransitionIn)
                                    {
                                        switch (criticalStation.StationType)
                                        {
                                            case SuperelevationCriticalStationType.LevelCrown:
                                                if (System.Math.Abs(criticalStation.Station - sp2) > 0.1)
                                                    criticalStation.Station = sp2;
                                                break;
                                            case SuperelevationCriticalStationType.ReverseCrown:
                                                if (System.Math.Abs(criticalStation.Station - sp3) > 0.1)
                                                    criticalStation.Station = sp3;
                                                break;
                                        }
                                    }
                                    else
                                    {
                                        // The LevelCrown of any region other than TransitionIn
                                        // receives sp1Lst, mirroring how it was read.
                                        if(criticalStation.StationType == SuperelevationCriticalStationType.LevelCrown)
                                            if (System.Math.Abs(criticalStation.Station - sp1Lst) > 0.1)
                                                criticalStation.Station = sp1Lst;
                                    }
                                }
                                // The exit ReverseCrown is written in a separate pass limited to
                                // TransitionOut, after the LevelCrown pass above has finished.
                                foreach (Autodesk.Civil.DatabaseServices.SuperelevationCriticalStation criticalStation in seCurve.CriticalStations)
                                {
                                    if (criticalStation.TransitionRegionType == SuperelevationTransitionRegionType.TransitionOut)
                                    {
                                        if (criticalStation.StationType == SuperelevationCriticalStationType.ReverseCrown)
                                            if (System.Math.Abs(criticalStation.Station - sp2Fst) > 0.1)
                                                criticalStation.Station = sp2Fst;

                                    }

                                }
                            }


                        }


                    }
                    // Committing only when a spacing was clamped leaves the drawing untouched
                    // otherwise, since the uncommitted transaction is rolled back when the using
                    // block disposes it.
                    if (modificato) myT.Commit();
                }

            }
            catch (System.SystemException Ex)
            {
                // An exception skips the commit, so station changes made so far are discarded with
                // the transaction; the message is echoed to the command line and also stored for
                // the box below.
                m_Editor.WriteMessage("ERRORE: " + Ex.Message + Convert.ToChar(10));
                errore = "ERRORE: " + Ex.Message;
            }
            // Regen runs on every path, redrawing the view whether or not anything changed.
            m_Editor.Regen();
            // The text in errore, which a caught exception above sets, is shown if it is not
            // empty. Otherwise the success message appears.
            if (errore != "")
            { System.Windows.Forms.MessageBox.Show(errore, "Verifica Sopraelevazione", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information); }
            else
            {
                // This text appears whenever errore stayed empty: when the limits were already
                // met, when stations were clamped and committed, and on the paths where no
                // alignment was analysed.
                m_Editor.WriteMessage("Sopraelevazione verificata correttamente");
                System.Windows.Forms.MessageBox.Show("Sopraelevazione verificata correttamente", "Verifica Sopraelevazione", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }


    }
}
