/*
 * ProfileCheck runs a vertical-profile check on a Civil 3D alignment. It picks parameter file
 * paths from the calculation type, then loads the style, minimum vertical radius, visibility and
 * elevation parameters in that order. Each load gates the next, and the first failure writes an
 * error to the command line and shows a message box. If everything loads, a form lets the user
 * pick an alignment, profiles and road class, and the choices are stored in shared fields for
 * verificaAltimetrica. The editor is always regenerated at the end, and any text collected in
 * errore is shown once.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.ComponentModel;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// tipoCalcolo selects the file set: "S", "R" or "C". Any other value leaves
        /// nomefile_classi_stradali and nomefile_DM as this method found them after initGlobal.
        /// </summary>
        public void ProfileCheck(string tipoCalcolo)
        {
            initGlobal();

            if (tipoCalcolo == "S")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
                nomefile_DM = "IT_DM-STRADE_05.11.2001";
            }
            else if (tipoCalcolo == "R")
            {
                // The "#N#" token is kept literally in both names here. Both values are passed to
                // the form, and the form's possibly changed values are copied back once the user
                // confirms.
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_rampe_Tipo#N#.xml";
                nomefile_DM = "IT_DM-INTERSEZIONI_2006_Tipo#N#";
            }
            else if (tipoCalcolo == "C")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_ciclabili.xml";
                nomefile_DM = "IT_DM-CICLABILI_30.11.1999";
            }
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            nomefile_parvis = AssemblyDirectory + "\\parvis.xml";
            nomefile_paralt = AssemblyDirectory + "\\paralt.xml";
            // These resets clear the error text and the selected profiles of an earlier run, so a
            // cancelled dialog cannot leave stale profiles behind.
            errore = "";
            m_ProfiloVel = null;
            GarvaVexClass.m_ProfiloAlt = null;
            string sel = "";
            if (leggeStili())
            {
                List<rmv> ramps_rmv = leggeParRMV();
                // For "S" an empty radius list is accepted. For "R" and "C" an empty list is
                // reported as a failure to read nomefile_parrmv.
                if (tipoCalcolo == "S" || ramps_rmv.Count > 0)
                {
                    if (leggeParVis())
                    {
                        if (leggeParAlt())
                        {
                            try
                            {
                                ObjectIdCollection IDS = CivilApplication.ActiveDocument.GetAlignmentIds();
                                // With no alignments in the drawing, the user gets an information
                                // message and no form is shown.
                                if (IDS.Count == 0)
                                {
                                    m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));
                                    System.Windows.Forms.MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Verifica Altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                }
                                else
                                {
                                    bool elabora = false;
                                    // The transaction spans the form display and the alignment
                                    // lookup. comboTracciati reads alignment names through it, and
                                    // the chosen alignment is opened through it.
                                    using (Transaction tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                                    {
                                        FormVerificaAltimetrica frm = new FormVerificaAltimetrica();
                                        frm.editor = Application.DocumentManager.MdiActiveDocument.Editor;
                                        frm.db = (Database)Application.DocumentManager.MdiActiveDocument.Database;
                                        frm.ALM_IDS = IDS;
                                        //----------------------------
                                        frm.alignmentCombo.Items.Clear();
                                        // The combo binds to the list built by comboTracciati,
                                        // showing each item's "nome" and returning its "id" as the
                                        // value. Setting the BindingContext lets the binding take
                                        // effect before the form is displayed.
                                        frm.alignmentCombo.DataSource = comboTracciati(tr, IDS);
                                        frm.alignmentCombo.DisplayMember = "nome";
                                        frm.alignmentCombo.ValueMember = "id";
                                        frm.alignmentCombo.BindingContext = frm.BindingContext;
                                        //----------------------------
                                        frm.tema = m_tema;
                                        frm.tipoCalcolo = tipoCalcolo;
                                        frm.nomefile_DM = nomefile_DM;
                                        frm.nomefile_classi_stradali = nomefile_classi_stradali;
                                        // The initial index depends only on IDS.Count: 1 when
                                        // there is exactly one alignment, 0 otherwise. The index
                                        // refers to the combo's bound list, not to IDS.
                                        if (IDS.Count == 1)
                                        {
                                            frm.alignmentCombo.SelectedIndex = 1;
                                        }
                                        else
                                        {
                                            frm.alignmentCombo.SelectedIndex = 0;
                                        }
                                        // The form signals confirmation with DialogResult.None, so
                                        // any other result skips the processing and leaves elabora
                                        // false.
                                        if ((System.Windows.Forms.DialogResult)frm.Display() == System.Windows.Forms.DialogResult.None)
                                        {
                                            // alignmentName is compared with ObjectId.ToString(),
                                            // so it must hold the id text rather than a display
                                            // name.
                                            string sel_id = frm.alignmentName;
                                            foreach (ObjectId ALM_ID in IDS)
                                            {
                                                if (ALM_ID.ToString() == sel_id)
                                                {
                                                    // The first matching id wins and the loop breaks. If
                                                    // no id matches, nothing is stored and elabora stays
                                                    // false, so no check runs. The alignment is opened
                                                    // for write and kept in m_Alignment, along with the
                                                    // class, profiles and file names from the form.
                                                    m_Alignment = tr.GetObject(ALM_ID, OpenMode.ForWrite) as Alignment;
                                                    sel = (string)frm.roadclassCombo.SelectedValue;
                                                    m_ProfiloAlt = frm.selAlt;
                                                    m_ProfiloVel = frm.selVel;
                                                    nomefile_classi_stradali = frm.nomefile_classi_stradali;
                                                    nomefile_DM = frm.nomefile_DM;
                                                    elabora = true;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                    if (elabora)
                                    {
                                        // The check runs after the using block has ended. It gets
                                        // the selected road class and the calculation type, and
                                        // reads the rest from the shared fields set above.
                                        verificaAltimetrica(sel, tipoCalcolo);
                                    }
                                }
                            }
                            catch (System.SystemException ex)
                            {
                                // Only System.SystemException is caught, and its message goes to
                                // the command line only, with no message box. Execution then
                                // continues to the regen and the errore display.
                                m_Editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10));
                            }
                        }
                        else
                        {
                            m_Editor.WriteMessage("ERRORE:  impossibile leggere file di parametri Altimetria " + nomefile_paralt + Convert.ToChar(10));
                            System.Windows.Forms.MessageBox.Show("ERRORE:  impossibile leggere file di parametri Altimetria " + nomefile_paralt, "Verifica Altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                        }
                    }
                    else
                    {
                        m_Editor.WriteMessage("ERRORE:  impossibile leggere file di parametri Visibilità " + nomefile_parvis + Convert.ToChar(10));
                        System.Windows.Forms.MessageBox.Show("ERRORE:  impossibile leggere file di parametri Visibilità " + nomefile_parvis, "Verifica Altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }
                }
                else
                {
                    m_Editor.WriteMessage("ERRORE:  impossibile leggere file di parametri Raggi minimi verticali " + nomefile_parrmv + Convert.ToChar(10));
                    System.Windows.Forms.MessageBox.Show("ERRORE:  impossibile leggere file di parametri Raggi minimi verticali " + nomefile_parrmv, "Verifica Altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                }
            }
            else
            {
                m_Editor.WriteMessage("ERRORE:  impossibile leggere i parametri di stile: " + nomefile_stili + Convert.ToChar(10));
                System.Windows.Forms.MessageBox.Show("ERRORE:  impossibile leggere i parametri di stile: " + nomefile_stili, "Verifica Altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
            // Regen runs on every path, including after a read failure or a cancelled form.
            m_Editor.Regen();
            // errore was cleared at the start, so any text here was set during this run, such as
            // by the check, and it is shown in one final message box.
            if (errore != "")
            {
                System.Windows.Forms.MessageBox.Show(errore, "Verifica altimetrica", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

    }
}
