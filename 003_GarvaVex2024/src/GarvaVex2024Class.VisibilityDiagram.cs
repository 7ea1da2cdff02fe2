/*
 * Implements a drawing command that builds a visibility diagram for a road alignment in Civil 3D.
 * It reads style and visibility-parameter XML files from the assembly folder and picks an
 * alignment. The pick is automatic, from a list or on screen. It requires the alignment's criteria
 * file to match a given standard, then asks a dialog for the diagram type, per-direction report
 * files, speed and height profiles and lane data. The reports are read and visibility distances
 * computed per direction, then anomaly points and a profile view are drawn, with optional
 * widening. Work shares class fields such as m_Alignment, m_ProfiloVel, m_ProfiloAlt and errore,
 * all inside one transaction.
 */
using System;
using GarvaVex;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using System.Windows.Forms;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices.Core;

using Autodesk.Civil.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using System.Media;
using Autodesk.Civil.Settings;
using Autodesk.Civil.Runtime;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        [CommandMethod("DiagrammaVisibilita")]
        public void visibilityDiagram()
        {
            // initGlobal runs first so that shared fields such as m_Editor and m_CivilDoc, used
            // below, are set before anything else touches them.
            initGlobal();

            // The three XML paths are built from the assembly folder, so the files must sit beside
            // the plug-in DLL for leggeStili and leggeParVis to find them.
            nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            nomefile_parvis = AssemblyDirectory + "\\parvis.xml";

            // Called methods append their problems to errore; clearing it here means the message
            // box at the end reports only this run.
            errore = "";

            // Both profile fields are cleared so a profile chosen in a previous run cannot leak
            // into this one before the dialog sets them again.
            m_ProfiloVel = null;
            m_ProfiloAlt = null;

            // Each reader returns false on failure, and the whole command is then skipped apart
            // from the final regeneration.
            if (leggeStili())
            {
                if (leggeParVis())
                {
                    try
                    {
                        CivilDocument civilDoc = CivilApplication.ActiveDocument;

                        // Every database change below runs inside this transaction, and Commit is
                        // reached only after a complete diagram run. On any other path the using
                        // block disposes it without Commit, which the platform treats as an abort.
                        using (Transaction trans = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                        {
                            // A false return is only reported, and execution continues with
                            // whatever profile style exists.
                            if (!CreateProfileStyle())
                            {
                                m_Editor.WriteMessage("Stile profilo non esistente!" + Convert.ToChar(10));
                            }

                            ObjectId objIdLabelSetStyle = ObjectId.Null;
                            // The style collection indexer throws when the name is missing, so the
                            // catch creates the label set style instead. Either way the named
                            // style exists afterwards.
                            try { objIdLabelSetStyle = (m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles[PROFILE_LABELSET_VIS_NAME]); }
                            catch (SystemException) { m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles.Add(PROFILE_LABELSET_VIS_NAME); }

                            ObjectIdCollection alignmentIds = civilDoc.GetAlignmentIds();                         // lettura tracciati presenti

                            bool ok = false;
                            // With no alignments, ok stays false, so nothing after the selection
                            // block runs and the transaction is not committed.
                            if (alignmentIds.Count == 0)
                            {
                                m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));

                                MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else
                            {
                                //-------------------------------------------------------------------------------------
                                if (alignmentIds.Count == 1) // se vi è un solo tracciato -> non si apre dialogo di scelta 
                                {
                                    // A single alignment is opened for write directly, skipping
                                    // the selection dialog.
                                    m_Alignment = trans.GetObject(alignmentIds[0], OpenMode.ForWrite) as Alignment;

                                    ok = true;
                                }
                                else
                                {
                                    //------------------------------------- dialog selezione tracciato

                                    AlignmentSelectionDialog dlg = new AlignmentSelectionDialog();

                                    dlg.alignmentCombo.Items.Clear();                                   
                                    // The combo is bound to the list from comboTracciati, showing
                                    // its "nome" member and keeping "id" as the value. Index 0
                                    // preselects the first alignment.
                                    dlg.alignmentCombo.DataSource = comboTracciati(trans, alignmentIds);
                                    dlg.alignmentCombo.DisplayMember = "nome";
                                    dlg.alignmentCombo.ValueMember = "id";
                                    dlg.alignmentCombo.BindingContext = dlg.BindingContext;
                                    dlg.alignmentCombo.SelectedIndex = 0;

                                    dlg.Text = "Diagramma di visibilità";

                                    // Display returns OK for a list choice, MANUAL for an
                                    // on-screen pick, and any other status leaves ok false.
                                    AlignmentSelectionDialog.status dlgStatus = dlg.Display();

                                    if (dlgStatus == AlignmentSelectionDialog.status.OK)
                                    {
                                        string alignmentName = dlg.alignmentName;
                                        
                                        foreach (ObjectId idAlign in alignmentIds)
                                        {
                                            // The match is on the ObjectId's string form, so
                                            // dlg.alignmentName has to carry that text rather than
                                            // the alignment's name. If nothing matches, ok stays
                                            // false and the command ends silently.
                                            if (idAlign.ToString() == alignmentName)
                                            {
                                                m_Alignment = trans.GetObject(idAlign, OpenMode.ForWrite) as Alignment;
                                                ok = true;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if(dlgStatus == AlignmentSelectionDialog.status.MANUAL)
                                        {
                                            PromptEntityOptions entOpts = new PromptEntityOptions("\nSelezionare tracciato:");                                            
                                            entOpts.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");                                          
                                            // Passing false for exact match also accepts classes
                                            // derived from Alignment. Other entity types get the
                                            // reject message and the prompt repeats.
                                            entOpts.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);                                         
                                            PromptEntityResult entSel = m_Editor.GetEntity(entOpts);
                                            // A cancelled pick returns a null ObjectId, which
                                            // leaves ok false.
                                            if(entSel.ObjectId.IsNull==false)
                                            {
                                                ObjectId idAlign = entSel.ObjectId;
                                                m_Alignment = trans.GetObject(idAlign, OpenMode.ForWrite) as Alignment;
                                                ok = true;
                                            }
                                        }
                                    }
                                }

                                //-------------------------------------------------------------------------------------

                                if (ok)
                                {
                                    // The check is case-insensitive because the criteria file name
                                    // is upper-cased before searching for the standard's name.
                                    if (m_Alignment.CriteriaFileName.ToUpper().Contains("IT_DM-STRADE_05.11.2001"))
                                    {
                                        // The road class read from the alignment's extended data
                                        // is only echoed to the command line. The class used in
                                        // the calculations comes from the dialog below.
                                        string classeStradale = ReadObjectXDATA();
                                        m_Editor.WriteMessage("Classe stradale " + classeStradale + " associata al tracciato " + m_Alignment.Name + Convert.ToChar(10));

                                        VisibilityDiagramDialog dlg1 = new VisibilityDiagramDialog();

                                        if (dlg1.Display() == VisibilityDiagramDialog.status.OK)
                                        {
                                            string tipoDiagramma = dlg1.tipoDiagramma;

                                            string classeStrada = dlg1.classeStrada;

                                            string nomeVisAndata = dlg1.nfAndata;
                                            string nomeVisRitorno = dlg1.nfRitorno;

                                            string corsia = dlg1.corsia;
                                            // The lane width is used only by the widening
                                            // calculation at the end.
                                            double largCorsia = dlg1.largCorsia; // larghezza di un corsia

                                            // The profiles chosen in the dialog go into class
                                            // fields so that the calculation and drawing methods
                                            // below can reach them as well.
                                            m_ProfiloVel = dlg1.selVel;
                                            m_ProfiloAlt = dlg1.selAlt;

                                            List<subDatiVis> xmlDatiVisAndata = null;
                                            List<subDatiVis> xmlDatiVisRitorno = null;                                            
                                            List<ProfilePVI> profilePVIs_vel = null;
                                            List<ProfilePVI> profilePVIs_alt = null;

                                            bool calcAllarg = dlg1.calcAllarg;

                                            string nfArresto = dlg1.nfArresto;
                                            if (nfArresto != "")
                                            {
                                                // Opening the stop-report file with append set to
                                                // false creates it or truncates it to empty, then
                                                // closes it at once.
                                                StreamWriter streamWriteArr = new StreamWriter(nfArresto, false);
                                                streamWriteArr.Close();
                                            }

                                            //-------------   crea stili migliorativi

                                            try { ObjectId idStyle = m_CivilDoc.Styles.AlignmentStyles[ALIGNMENT_STYLE]; }
                                            catch (SystemException) { m_CivilDoc.Styles.AlignmentStyles.Add(ALIGNMENT_STYLE); }

                                            // The same lookup-or-add pattern as for the profile
                                            // label set guarantees the alignment style and label
                                            // set exist before drawing.
                                            try { ObjectId objLabelSetStyle = (m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[ALIGNMENT_LABELSET]); }
                                            catch (SystemException) { m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(ALIGNMENT_LABELSET); }


                                            //---------------------------------------------  altezze

                                            settaAltezze();

                                            // The speed profile is needed for every diagram type,
                                            // while the height profile's vertices are taken only
                                            // for the stop type.
                                            profilePVIs_vel = m_ProfiloVel.PVIs.ToList();

                                            if (tipoDiagramma == "Arresto")
                                                profilePVIs_alt = m_ProfiloAlt.PVIs.ToList();

                                            // A report is read only when its file name was given.
                                            // Otherwise the list stays null, and every following
                                            // per-direction call is skipped by the same test.
                                            if (nomeVisAndata != "") xmlDatiVisAndata = leggeReportVis(nomeVisAndata);
                                            if (nomeVisRitorno != "") xmlDatiVisRitorno = leggeReportVis(nomeVisRitorno);

                                            //---------------------------------------------   calcolo diatnze visibilità

                                            if (tipoDiagramma == "Arresto")
                                            {
                                                //----- pulizia file h1 --- prima di tutto
                                                StreamWriter streamWriteArr = null;
                                                // Emptied again here so that the stop-report file
                                                // starts blank just before calcolaVisibilitaArresto
                                                // receives its name.
                                                if (nfArresto != "")
                                                {
                                                    streamWriteArr = new StreamWriter(nfArresto, false);
                                                    streamWriteArr.Close();
                                                }

                                                // The forward and return directions have separate
                                                // routines. Each receives its report list by
                                                // reference, together with the speed and height
                                                // profiles, the road class and the report file name.
                                                if (nomeVisAndata != "") calcolaVisibilitaArresto(ref xmlDatiVisAndata, m_ProfiloVel, m_ProfiloAlt, classeStrada, nfArresto);

                                                if (nomeVisRitorno != "") calcolaVisibilitaArrestoRitorno(ref xmlDatiVisRitorno, m_ProfiloVel, m_ProfiloAlt, classeStrada, nfArresto);

                                            }
                                            else
                                            {
                                                // Only the exact string "Sorpasso" selects the
                                                // overtaking coefficient. Any type other than
                                                // "Arresto" or "Sorpasso" falls through to the
                                                // lane-change coefficient.
                                                if (tipoDiagramma == "Sorpasso")
                                                {
                                                    if (nomeVisAndata != "") calcolaVisibilita(ref xmlDatiVisAndata, m_ProfiloVel, COEF_SORPASSO);

                                                    if (nomeVisRitorno != "") calcolaVisibilitaRitorno(ref xmlDatiVisRitorno, m_ProfiloVel, COEF_SORPASSO);
                                                }
                                                else
                                                {
                                                    if (nomeVisAndata != "") calcolaVisibilita(ref xmlDatiVisAndata, m_ProfiloVel, COEF_CAMBIOCORSIA);

                                                    if (nomeVisRitorno != "") calcolaVisibilitaRitorno(ref xmlDatiVisRitorno, m_ProfiloVel, COEF_CAMBIOCORSIA);
                                                }
                                            }
                                            //---------------------------------------------   punti anomalia di visibilità

                                            diagrammaVis(xmlDatiVisAndata, xmlDatiVisRitorno, tipoDiagramma, corsia);
                                            //---------------------------------------------   creazione vista di profilo con diagramma visibilità disegnato

                                            if (!CreateVisibilityProfileView(nomeVisAndata != "" ? true : false, nomeVisRitorno != "" ? true : false, tipoDiagramma, corsia))
                                            {
                                                // A false return is only reported as an existing
                                                // profile. The run still goes on to the widening
                                                // step and the commit.
                                                m_Editor.WriteMessage("Profilo esistente!" + Convert.ToChar(10));
                                            }

                                            //----------------------------------------------------- calcola allargamento per sal e svl
                                            if (calcAllarg)
                                                calcolaAllargamento(xmlDatiVisAndata, xmlDatiVisRitorno, tipoDiagramma, corsia, largCorsia);

                                            // This is the only Commit, so styles, profile views
                                            // and other drawing changes persist only when the full
                                            // diagram path completes.
                                            trans.Commit();

                                        }
                                    }
                                    else
                                    {
                                        m_Editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML" + Convert.ToChar(10));
                                        MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML", "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    }
                                }
                            }
                        }
                    }
                    catch (System.SystemException e1)                                                                 // visualizza situazioni di errore    
                    {
                        m_Editor.WriteMessage("ERRORE: " + e1.Message + Convert.ToChar(10));
                    }
                }
            }
            // The drawing is regenerated on every path, including when style or parameter reading
            // failed.
            m_Editor.Regen();

            if (errore != "")
            {
                // Messages that the called methods collected in errore are shown together in one
                // box at the end, rather than one by one.
                MessageBox.Show(errore, "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
    }
}
