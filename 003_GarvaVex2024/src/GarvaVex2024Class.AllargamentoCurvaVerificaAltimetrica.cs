/*
 * Two AutoCAD commands and two helpers for Civil 3D. The AllargamentoCurva command applies curve
 * widening to a chosen alignment, and VerificaAltimetrica runs a vertical-profile check and shows
 * the result in a palette. Both commands first pick an alignment, store it in the shared
 * m_Alignment field and fill other class fields from dialogs or parameter files. Then they hand
 * over to worker methods: leggeTracciato for the widening, and the odProfileCheckControl's
 * verifica for the profile check. The helpers getLinksSezioniOLD and getCodiciSezioni also read
 * m_Alignment, so it must be set before they are called. They walk each sample line group and each
 * corridor section of that alignment.
 */
using System;
using GarvaVex;
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.PlottingServices;

//C3D API
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;

using System.Security.Cryptography;

using System.Windows.Forms;
using Color = System.Drawing.Color;
using Tuple = System.Tuple;
using DataTable = System.Data.DataTable;
using PoliceItem = System.Drawing.Font;
using SystemColour = System.Drawing.SystemColors;
using SystemFont = System.Drawing.SystemFonts;
using Point = Autodesk.AutoCAD.Geometry.Point3d;
using View = Autodesk.AutoCAD.GraphicsInterface.View;
using AecObjs = Autodesk.Aec.DatabaseServices;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        /// <summary>
        /// For every corridor section of m_Alignment, and for each comma-separated code in codici,
        /// adds one datiSezione holding the section, the code and the links of the applied assembly
        /// that carry that code. A section with three codes "A,B,C" therefore adds three entries.
        /// Any System.SystemException is written to the editor, and the entries gathered up to that
        /// point are returned.
        /// </summary>
        private List<datiSezione> getLinksSezioniOLD(string codici)
        {
            List<datiSezione> links = new List<datiSezione>();
            try
            {
                // Splits on the comma only, with no trimming. So "A, B" yields "A" and " B", and
                // an empty string yields a single empty code.
                string[] aCodici = codici.Split(",".ToCharArray()[0]);
                CivilDocument m_Civil3DDoc = CivilApplication.ActiveDocument;
                //Studio la geometria dei collegamenti in corrispondenza di ogni sezione
                using (Transaction m_transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                {
                    // m_Alignment must already be set by a command. If it is null, the resulting
                    // NullReferenceException is caught below and an empty list is returned.
                    ObjectIdCollection m_SampleLineIdList = m_Alignment.GetSampleLineGroupIds();
                    for (int j = 0; j < m_SampleLineIdList.Count; j++)
                    {
                        // The transaction is used only for reads and is never committed, so
                        // disposing it at the end of the using block leaves the drawing unchanged.
                        SampleLineGroup m_SampleLineGroup = (m_transaction.GetObject(m_SampleLineIdList[j], OpenMode.ForRead) as SampleLineGroup);
                        foreach (SectionSource source in m_SampleLineGroup.GetSectionSources())
                        {
                            // A null id has no object behind it, so the check that follows skips
                            // it before GetObject is called.
                            ObjectIdCollection m_SectionIdList = source.GetSectionIds();
                            for (int k = 0; k < m_SectionIdList.Count; k++)
                            {
                                if (!m_SectionIdList[k].IsNull)
                                {
                                    // This is an exact type comparison, so only sections whose
                                    // runtime type is exactly CorridorSection are processed;
                                    // sections from other sources are skipped. The object is
                                    // fetched again on the next line to get it as a typed
                                    // reference.
                                    if (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead).GetType() == typeof(CorridorSection))
                                    {
                                        Corridor m_referenceCorridor;
                                        CorridorSection m_section = (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead) as CorridorSection);
                                        ObjectId m_corrId = m_section.GetCorridor();
                                        m_referenceCorridor = m_transaction.GetObject(m_corrId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Corridor;
                                        // Only the first baseline of the corridor is used to find
                                        // the assembly applied at the section's station. If the
                                        // corridor has no baselines, First throws an
                                        // InvalidOperationException, which is a SystemException
                                        // and is caught below.
                                        AppliedAssembly m_assembly = m_referenceCorridor.Baselines.First().GetAppliedAssemblyAtStation(m_section.Station);
                                        foreach (string codice in aCodici)
                                        {
                                            datiSezione xDati = new datiSezione();
                                            xDati.sezione = m_section;
                                            xDati.codice = codice;
                                            // GetLinksByCode is called for every code, including
                                            // codes the assembly does not use, so each section
                                            // always adds exactly one entry per code.
                                            xDati.links = m_assembly.GetLinksByCode(codice);
                                            links.Add(xDati);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
           }
            catch (System.SystemException ex)
            {
                // Character 10 is a line feed, used here and below to end each editor message.
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10).ToString());
            }
            return links;
        }
        /// <summary>
        /// Collects every distinct corridor code found on the links of the applied assemblies at
        /// all corridor sections of m_Alignment. Codes are kept in the order they are first met. On
        /// a SystemException the codes gathered so far are returned after the message is printed.
        /// </summary>
        private List<string> getCodiciSezioni()
        {
            List<string> listaCodici = new List<string>();
            try
            {
                // The traversal matches getLinksSezioniOLD, but it starts the transaction from the
                // m_TransactionManager field instead of the active document's database.
                CivilDocument m_Civil3DDoc = CivilApplication.ActiveDocument;
                //Studio la geometria dei collegamenti in corrispondenza di ogni sezione
                using (Transaction m_transaction = m_TransactionManager.StartTransaction())
                {
                    ObjectIdCollection m_SampleLineIdList = m_Alignment.GetSampleLineGroupIds();
                    for (int j = 0; j < m_SampleLineIdList.Count; j++)
                    {
                        // The sample line group and each corridor section are wrapped in using
                        // blocks, so they are disposed as soon as their iteration ends.
                        using (SampleLineGroup m_SampleLineGroup = (m_transaction.GetObject(m_SampleLineIdList[j], OpenMode.ForRead) as SampleLineGroup))
                        {
                            foreach (SectionSource source in m_SampleLineGroup.GetSectionSources())
                            {
                                ObjectIdCollection m_SectionIdList = source.GetSectionIds();
                                for (int k = 0; k < m_SectionIdList.Count; k++)
                                {
                                    if (!m_SectionIdList[k].IsNull)
                                    {
                                        if (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead).GetType() == typeof(CorridorSection))
                                        {
                                            using (CorridorSection m_section = (m_transaction.GetObject(m_SectionIdList[k], OpenMode.ForRead) as CorridorSection))
                                            {
                                                ObjectId m_corrId = m_section.GetCorridor();
                                                Corridor m_referenceCorridor = m_transaction.GetObject(m_corrId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Corridor;
                                                // As in getLinksSezioniOLD, only the first baseline
                                                // is consulted, at the station of the section.
                                                AppliedAssembly m_assembly = m_referenceCorridor.Baselines.First().GetAppliedAssemblyAtStation(m_section.Station);
                                                foreach (CalculatedLink link in m_assembly.Links)
                                                {
                                                    foreach (string codice in link.CorridorCodes)
                                                    {
                                                        // List.Contains is a linear check that keeps each
                                                        // code only once. If "EP" appears on links in many
                                                        // sections, it is added the first time only.
                                                        if (!listaCodici.Contains(codice))
                                                            listaCodici.Add(codice);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10).ToString());
            }
            return listaCodici;
        }

        //Procedura per l'allargamento in curva
        [CommandMethod("AllargamentoCurva")]
        public void allargamentoCurva()
        {
            // Logs the command name, then resets the shared globals before this run starts using
            // them.
            scriveLog("AllargamentoCurva", false);
            //valorizzo variabili globali
            initGlobal();
            // The road-class and style XML paths are built next to the plugin assembly, so those
            // files must sit in the same folder as the DLL.
            nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            // errore is cleared so that only messages set during this run are shown in the box at
            // the end.
            errore = "";
            try
            {
                // One transaction covers the alignment choice, the class write and the widening
                // calculation, so a single Commit or Abort decides whether any of it is kept.
                CivilDocument m_Civil3DDoc = CivilApplication.ActiveDocument;
                using (Transaction m_Transaction = m_MdiActiveDoc.Database.TransactionManager.StartTransaction())
                {
                    //Leggo l'elenco dei tracciati e mi faccio select dell'asse su cui devo operare
                    ObjectIdCollection ALM_IDS = m_Civil3DDoc.GetAlignmentIds();
                    // sel becomes true only when an alignment has actually been opened into
                    // m_Alignment. Every later step is gated on it.
                    bool sel = false;
                    if (ALM_IDS.Count == 0)
                    {
                        m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + System.Convert.ToChar(10).ToString());
                        MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    else if (ALM_IDS.Count == 1)
                    {
                        // With a single alignment no dialog is shown. It is opened ForWrite
                        // because the command writes data to it.
                        m_Alignment = (m_Transaction.GetObject(ALM_IDS[0], OpenMode.ForWrite) as Alignment);
                        sel = true;
                    }
                    else
                    {
                        // With several alignments the user picks from a combo bound to
                        // comboTracciati. Items show "nome" and carry "id" as their value, and the
                        // first one is preselected.
                        AlignmentSelectionDialog AlignmentSelection = new AlignmentSelectionDialog();
                        AlignmentSelection.alignmentCombo.Items.Clear();
                        AlignmentSelection.alignmentCombo.DataSource = comboTracciati(m_Transaction, ALM_IDS);
                        AlignmentSelection.alignmentCombo.DisplayMember = "nome";
                        AlignmentSelection.alignmentCombo.ValueMember = "id";
                        AlignmentSelection.alignmentCombo.BindingContext = AlignmentSelection.BindingContext;
                        AlignmentSelection.alignmentCombo.SelectedIndex = 0;
                        AlignmentSelection.Text = "Allargamento in curva";
                        AlignmentSelectionDialog.status ris = AlignmentSelection.Display();
                        if (ris == AlignmentSelectionDialog.status.OK)
                        {
                            // alignmentName is compared with objectId.ToString(), so the dialog
                            // must return the id in its string form. If nothing matches, sel stays
                            // false and the command ends quietly.
                            string ALM_SEL = AlignmentSelection.alignmentName;
                            foreach (ObjectId objectId in ALM_IDS)
                            {
                                if (objectId.ToString() == ALM_SEL)
                                {
                                    m_Alignment = (m_Transaction.GetObject(objectId, OpenMode.ForWrite) as Alignment);
                                    sel = true;
                                    break;
                                }
                            }
                        }
                        else if (ris == AlignmentSelectionDialog.status.MANUAL)
                        {
                            // In MANUAL mode the user picks the entity in the drawing. The
                            // allowed-class filter rejects anything that is not an Alignment, and
                            // a cancelled prompt returns a null ObjectId, so nothing is selected.
                            PromptEntityOptions peOpts = new PromptEntityOptions("\nSelezionare tracciato:");
                            peOpts.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                            peOpts.AddAllowedClass(typeof(Alignment), false);
                            PromptEntityResult per = m_Editor.GetEntity(peOpts);
                            if (per.ObjectId != ObjectId.Null)
                            {
                                ObjectId idalm = per.ObjectId;
                                m_Alignment = (m_Transaction.GetObject(idalm, OpenMode.ForWrite) as Alignment);
                                sel = true;
                            }
                        }
                    }
                    //Mi assicuro abbia un file di parametri assegnato, nel nome del quale c'è il riferimento alla normativa. Se non c'è do un avviso
                    if (sel)
                    {
                        // Both sides are upper-cased, so the match on the criteria file name
                        // ignores case. A null CriteriaFileName would throw and end in the catch
                        // block.
                        if (m_Alignment.CriteriaFileName.ToUpper().Contains("IT_DM-STRADE_05.11.2001"))
                        {
                            //Leggo il Road_calss, dalla Table o da XDATA
                            string roadC = ReadObjectXDATA();
                            //Avvio il dialogo di richiesta dati
                            AllargamentoCurvaDialog AllargamentoCurva = new AllargamentoCurvaDialog();
                            // The road-class combo shows "descrizione" and uses "nome" as its
                            // value. So the class read from XDATA must equal a "nome" entry to be
                            // preselected.
                            AllargamentoCurva.roadclassCombo.Items.Clear();
                            AllargamentoCurva.roadclassCombo.DataSource = comboClassi();
                            AllargamentoCurva.roadclassCombo.DisplayMember = "descrizione";
                            AllargamentoCurva.roadclassCombo.ValueMember = "nome";
                            AllargamentoCurva.roadclassCombo.BindingContext = AllargamentoCurva.BindingContext;
                            // An empty stored class means none has been saved yet, so the first
                            // class in the list is used as the default.
                            if (roadC == "")
                                AllargamentoCurva.roadclassCombo.SelectedIndex = 0;
                            else
                                AllargamentoCurva.roadclassCombo.SelectedValue = roadC;
                            if (AllargamentoCurva.Display() == AllargamentoCurvaDialog.status.OK)
                            {
                                // The dialog values are copied into class fields before
                                // leggeTracciato runs, because that method reads the widening
                                // parameters from these fields.
                                ROAD_CLASS = AllargamentoCurva.roadClass;
                                LARG_CORSIA = AllargamentoCurva.largCorsia;
                                NUM_CORSIE = AllargamentoCurva.numCorsie;
                                RIDUZ_ALL = AllargamentoCurva.riduzAllargCorsia;
                                DIST_CARR = AllargamentoCurva.distCarr;
                                //Scrivo Class su oggetto tracciato
                                if (WriteObjectXDATA(ROAD_CLASS))
                                    m_Editor.WriteMessage("Classe stradale " + ROAD_CLASS + " associata al tracciato " + m_Alignment.Name + System.Convert.ToChar(10).ToString());
                                // leggeTracciato returning false is reported as "widening not
                                // needed". In that case the transaction is aborted, not committed.
                                if (leggeTracciato())
                                {
                                    // Commit makes permanent every change made through this
                                    // transaction. That is why the success message is shown only
                                    // after it.
                                    m_Transaction.Commit();
                                    m_Editor.WriteMessage("Allargamento in curva calcolato correttamente" + System.Convert.ToChar(10).ToString());
                                    MessageBox.Show("Allargamento in curva calcolato correttamente", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                else
                                {
                                    // Abort discards every change made through this transaction.
                                    m_Transaction.Abort();
                                    m_Editor.WriteMessage("Allargamento in curva non necessario" + System.Convert.ToChar(10).ToString());
                                    MessageBox.Show("Allargamento in curva non necessario", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                            }
                        }
                        else
                        {
                            // Without a criteria file from the Italian road standard named in the
                            // check, the command stops here and shows the required file pattern.
                            m_Editor.WriteMessage("ERRORE: per la creazione dell'allargamento in curva si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML" + System.Convert.ToChar(10).ToString());
                            MessageBox.Show("ERRORE: per la creazione dell'allargamento in curva si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
            }
            catch (System.SystemException ex)
            {
                // Only exceptions derived from System.SystemException are caught. The Regen and
                // the errore box below still run after one.
                m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10).ToString());
            }
            // Regen runs on every path, including after an error or a cancel, so that any geometry
            // changed before the exit is redrawn.
            m_Editor.Regen();
            if (errore != "")
            {
                MessageBox.Show(errore, "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
       }

        //Procedura per la verifica altimetrica
        [CommandMethod("VerificaAltimetrica")]
        public void ProfileCheck()
        {
            //valorizzo variabili globali
            initGlobal();
            // Four XML files are expected next to the plugin assembly: road classes, styles,
            // visibility parameters and vertical-alignment parameters.
            nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            nomefile_parvis = AssemblyDirectory + "\\parvis.xml";
            nomefile_paralt = AssemblyDirectory + "\\paralt.xml";
            errore = "";
            // Both profile fields are cleared so that a cancelled or failed selection cannot reuse
            // the profiles from an earlier run.
            m_ProfiloVel = null;
            m_ProfiloAlt = null;
            string roadC = "";
            // The files are read in a fixed order: styles, then visibility, then
            // vertical-alignment parameters. Each failure stops the command and names the file
            // that could not be read.
            if (leggeStili())
            {
                if (leggeParVis())
                {
                    if (leggeParAlt())
                    {
                        try
                        {
                            CivilDocument m_Civil3DDoc = CivilApplication.ActiveDocument;
                            // Leggere lista dei tracciati
                            ObjectIdCollection ALM_IDS = m_Civil3DDoc.GetAlignmentIds();
                            if (ALM_IDS.Count == 0)
                            {
                                m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + System.Convert.ToChar(10).ToString());
                                MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Verifica Altimetrica", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else
                            {
                                Boolean sel = false;
                                // This transaction is used only to fill the combo and open the
                                // alignment ForRead. It ends without a commit when the using block
                                // closes, before the verification runs.
                                using (Transaction m_Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                                {
                                    // Richiedere Tracciato e Profili
                                    VerificaAltimetricaDialog ProfileCheckCommand = new VerificaAltimetricaDialog();
                                    // The dialog gets the editor, the database and the full id
                                    // list, so it can work with the drawing itself while it is
                                    // open.
                                    ProfileCheckCommand.editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
                                    ProfileCheckCommand.db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;
                                    ProfileCheckCommand.ALM_IDS = ALM_IDS;
                                    ProfileCheckCommand.alignmentCombo.Items.Clear();
                                    ProfileCheckCommand.alignmentCombo.DataSource = comboTracciati(m_Transaction, ALM_IDS);
                                    ProfileCheckCommand.alignmentCombo.DisplayMember = "nome";
                                    ProfileCheckCommand.alignmentCombo.ValueMember = "id";
                                    ProfileCheckCommand.alignmentCombo.BindingContext = ProfileCheckCommand.BindingContext;
                                    if (ALM_IDS.Count == 1)
                                        ProfileCheckCommand.alignmentCombo.SelectedIndex = 1;
                                    else
                                        ProfileCheckCommand.alignmentCombo.SelectedIndex = 0;
                                    if (ProfileCheckCommand.Display() == VerificaAltimetricaDialog.status.OK)
                                    {
                                        // As in AllargamentoCurva, the chosen alignment is found
                                        // by comparing the dialog's alignmentName with each
                                        // objectId's string form.
                                        string ALM_SEL = ProfileCheckCommand.alignmentName;
                                        foreach (ObjectId objectId in ALM_IDS)
                                        {
                                            if (objectId.ToString() == ALM_SEL)
                                            {
                                                m_Alignment = (m_Transaction.GetObject(objectId, OpenMode.ForRead) as Alignment);
                                                // The road class and both profiles are read from the
                                                // dialog only after a matching alignment is found,
                                                // so they stay empty or null when no alignment is
                                                // selected.
                                                roadC = (string)ProfileCheckCommand.roadclassCombo.SelectedValue ;
                                                m_ProfiloAlt = ProfileCheckCommand.selAlt;
                                                m_ProfiloVel = ProfileCheckCommand.selVel;
                                                sel = true;
                                                break;
                                            }
                                        }
                                    }
                                }

                                if (sel)
                                {
                                    // The palette control reads its inputs from its own fields.
                                    // Every file path and coefficient is therefore copied onto it
                                    // before verifica is called.
                                    odProfileCheckControl.nomefile_classi_stradali = nomefile_classi_stradali;
                                    odProfileCheckControl.nomefile_paralt = nomefile_paralt;
                                    // The COEF_ values are class fields, which leggeParAlt and
                                    // leggeParVis are expected to have filled from the parameter
                                    // files just read.
                                    odProfileCheckControl.COEF_RMINDOSSI = COEF_RMINDOSSI;
                                    odProfileCheckControl.COEF_RMINSACCHE = COEF_RMINSACCHE;
                                    odProfileCheckControl.COEF_PASSOVELOCITAMT = COEF_PASSOVELOCITAMT;
                                    odProfileCheckControl.COEF_ACCELERAZIONEVERTMAX = COEF_ACCELERAZIONEVERTMAX;
                                    odProfileCheckControl.COEF_ALTEZZAOCCHIOH1 = COEF_ALTEZZAOCCHIOH1;
                                    odProfileCheckControl.COEF_ALTEZZAOSTACOLOH2ARRESTO = COEF_ALTEZZAOSTACOLOH2ARRESTO;
                                    odProfileCheckControl.COEF_ALTEZZAOSTACOLOH2SORPASSO = COEF_ALTEZZAOSTACOLOH2SORPASSO;
                                    odProfileCheckControl.COEF_ALTEZZAFARI = COEF_ALTEZZAFARI;
                                    odProfileCheckControl.COEF_ANGOLOTETA = COEF_ANGOLOTETA;
                                    odProfileCheckControl.COEF_SORPASSO = COEF_SORPASSO;
                                    odProfileCheckControl.COEF_TIPORACCORDO = COEF_TIPORACCORDO;
                                    odProfileCheckControl.COEF_TIPOLIVELLETTA = COEF_TIPOLIVELLETTA;
                                    odProfileCheckControl.COEF_TIPODOSSO = COEF_TIPODOSSO;
                                    odProfileCheckControl.COEF_TIPOSACCA = COEF_TIPOSACCA;
                                    // The table style name is passed on as well, so the control
                                    // can build its result table with the configured style.
                                    odProfileCheckControl.TABLE_PROFILECHECK_STYLE_NAME = TABLE_PROFILECHECK_STYLE_NAME;
                                    odProfileCheckControl.selTra = m_Alignment;
                                    odProfileCheckControl.roadClass = roadC;
                                    odProfileCheckControl.selAlt = m_ProfiloAlt;
                                    odProfileCheckControl.selVel = m_ProfiloVel;
                                    // verifica runs the check on the control with the values set
                                    // above. The palette is only shown after it returns.
                                    odProfileCheckControl.verifica();
                                    // The palette set is a shared field that keeps its content
                                    // between runs. The control is added and the layout set only
                                    // the first time; later runs reuse the same control and just
                                    // show the palette again.
                                    if (m_PaletteSet_ProfileCheck.Count == 0)
                                    {
                                        m_PaletteSet_ProfileCheck.Add("Verifica Altimetrica", odProfileCheckControl);
                                        // Width is at least 500 and height at least 350. For
                                        // example, a control 420 wide on a palette 300 high gives
                                        // a size of 500 by 350, while a control 640 wide keeps
                                        // 640.
                                        m_PaletteSet_ProfileCheck.Size = new System.Drawing.Size(Math.Max(500, odProfileCheckControl.Size.Width), Math.Max(350, m_PaletteSet_ProfileCheck.Size.Height));
                                        // Docking is allowed on the left, top and bottom edges
                                        // only. The palette opens docked at the top and not rolled
                                        // up.
                                        m_PaletteSet_ProfileCheck.DockEnabled = DockSides.Left | DockSides.Top | DockSides.Bottom;
                                        m_PaletteSet_ProfileCheck.Visible = true;
                                        m_PaletteSet_ProfileCheck.Dock = DockSides.Top;
                                        m_PaletteSet_ProfileCheck.RolledUp = false;
                                    }
                                    else
                                        m_PaletteSet_ProfileCheck.Visible = true;
                                }
                            }
                        }
                        catch (System.SystemException ex)
                        {
                            // A SystemException from the selection or the verification is written
                            // to the editor, and the code then goes on to the final Regen.
                            m_Editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10).ToString());
                        }
                    }
                    else
                    {
                        // Failures to read any of the three parameter files are shown with an
                        // information icon and the title "Verifica Sopraelevazione".
                        m_Editor.WriteMessage("ERRORE:  impossibile leggere file di parametri Altimetria " + nomefile_paralt + System.Convert.ToChar(10).ToString());
                        MessageBox.Show("ERRORE:  impossibile leggere file di parametri Altimetria " + nomefile_paralt, "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
                else
                {
                    m_Editor.WriteMessage("ERRORE:  impossibile leggere file di parametri Visibilità " + nomefile_parvis + System.Convert.ToChar(10).ToString());
                    MessageBox.Show("ERRORE:  impossibile leggere file di parametri Visibilità " + nomefile_parvis, "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            else
            {
                m_Editor.WriteMessage("ERRORE:  impossibile leggere i parametri di stile: " + nomefile_stili + System.Convert.ToChar(10).ToString());
                MessageBox.Show("ERRORE:  impossibile leggere i parametri di stile: " + nomefile_stili, "Verifica Sopraelevazione", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            // Regen and the final errore check run on every path, including the early exits when a
            // parameter file could not be read.
            m_Editor.Regen();
            if (errore != "")
            {
                MessageBox.Show(errore, "Verifica altimetrica", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
    }
}
