/*
 * Builds speed diagrams for a Civil 3D alignment through three AutoCAD commands that differ only
 * in the letter passed to speedDiagram, which picks the road-class XML file and the criteria-file
 * fragment the alignment must match. speedDiagram works in one transaction: it loads styles,
 * ensures label sets exist, lets the user pick an alignment, checks its criteria file, shows the
 * options form, then draws radius, Vp and speed profiles stacked along Y. calcolaVpMax,
 * calcolaDesignSpeed and calcolaVP_RF derive speeds from the class file in the shared
 * nomefile_classi_stradali field and from m_Alignment, collecting errors in the shared errore
 * field shown at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows.Forms;
using System.Runtime.Versioning;

using Autodesk.AutoCAD;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.AutoCAD.Colors;

using XDATA = System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<Autodesk.AutoCAD.DatabaseServices.DxfCode, object>>;

namespace GarvaVex
{
    public partial class GarvaVexClass : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {
        //////////// FUNZIONI ////////////

        //funzione che legge i parametri di verifica altimetrica dal file di configurazione
        public bool leggeParAlt()
        {
            // Reads the altimetric check parameters into the COEF_* fields and returns false on
            // any SystemException, such as a missing file or a value that does not parse as a
            // number; fields read before the failure keep their new values, since nothing is
            // rolled back.
            bool letturaOK = true;
            try
            {
                // nomefile_paralt must be set before the call; it is not assigned in this method.
                using (System.Xml.XmlTextReader xmlreader = new System.Xml.XmlTextReader(nomefile_paralt))
                {
                    // With no resolver, external DTDs or entities referenced by the file are not
                    // fetched.
                    xmlreader.XmlResolver = null;
                    // Reading starts after the first paralt element; the loop below then walks
                    // every later node to the end of the file, so a matching element name anywhere
                    // after that point overwrites its field.
                    xmlreader.ReadToFollowing("paralt");

                    //ciclo di lettura del file dei parametri
                    while (xmlreader.Read())
                    {
                        //inizio gestione dell'elemento corrente
                        if (xmlreader.NodeType == System.Xml.XmlNodeType.Element)
                        {
                            // Element names not listed are ignored and a repeated name keeps the
                            // last value read; names are matched case-sensitively and exactly as
                            // written.
                            switch (xmlreader.Name)
                            {
                                case "RminDossi":
                                    COEF_RMINDOSSI = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "RminSacche":
                                    COEF_RMINSACCHE = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "PassoVeolocitaMT":
                                    COEF_PASSOVELOCITAMT = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AccelerazioneVertMax":
                                    COEF_ACCELERAZIONEVERTMAX = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOcchioH1":
                                    COEF_ALTEZZAOCCHIOH1 = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOstacoloH2Arresto":
                                    COEF_ALTEZZAOSTACOLOH2ARRESTO = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOstacoloH2Sorpasso":
                                    COEF_ALTEZZAOSTACOLOH2SORPASSO = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaFari":
                                    COEF_ALTEZZAFARI = xmlreader.ReadElementContentAsDouble();
                                    break;
                                case "AngoloTeta":
                                    COEF_ANGOLOTETA = xmlreader.ReadElementContentAsDouble();
                                    // The file gives the angle in degrees and the field keeps it
                                    // in radians; for example 1.5 becomes 1.5 · π / 180 ≈ 0.02618.
                                    COEF_ANGOLOTETA = COEF_ANGOLOTETA * System.Math.PI / 180;
                                    break;
                                case "TipoRaccordo":
                                    // The four Tipo* values are kept as raw strings with no
                                    // validation here.
                                    COEF_TIPORACCORDO = xmlreader.ReadElementContentAsString();
                                    break;
                                case "TipoLivelletta":
                                    COEF_TIPOLIVELLETTA = xmlreader.ReadElementContentAsString();
                                    break;
                                case "TipoDosso":
                                    COEF_TIPODOSSO = xmlreader.ReadElementContentAsString();
                                    break;
                                case "TipoSacca":
                                    COEF_TIPOSACCA = xmlreader.ReadElementContentAsString();
                                    break;
                            }
                        }
                        //fine gestione dell'elemento corrente
                    }//fine ciclo di lettura dei record del file dei parametri
                }
            }
            catch (System.SystemException)
            {
                // The failure is reported on the command line only; callers learn of it through
                // the false result.
                m_Editor.WriteMessage("Errore lettura file configurazione parametri di verifica altimetrica!\n");
                letturaOK = false;
            }
            return letturaOK;
        }

        //carica il combo delle classi stradali
        public DataTable comboClassi()
        {
            // Builds the data source for the road-class combo: a placeholder row with an empty
            // nome first, then one row per classe element. Errors opening or parsing the file are
            // not caught here and propagate to the caller; in speedDiagram they land in its outer
            // catch.
            DataTable classeTable = new DataTable();
            classeTable.Clear();
            classeTable.Columns.Add("nome");
            classeTable.Columns.Add("descrizione");

            DataRow classeRow = classeTable.NewRow();
            // The empty nome marks the placeholder, which speedDiagram selects when the alignment
            // carries no saved class.
            classeRow["nome"] = "";
            classeRow["descrizione"] = "Selezionare la classe";
            classeTable.Rows.Add(classeRow);

            // The file is whichever path nomefile_classi_stradali holds at call time, so for ramps
            // speedDiagram must replace the #N# token before calling this.
            using (System.Xml.XmlTextReader xmlreader = new System.Xml.XmlTextReader(nomefile_classi_stradali))
            {
                xmlreader.XmlResolver = null;
                //ciclo di lettura del file classi_stradali.xml
                while (xmlreader.ReadToFollowing("classe"))
                {
                    //lettura dati dalla tabella o creazione pagine di visualizzazione
                    classeRow = classeTable.NewRow();
                    // Both columns take the descrizione attribute, so the combo's value and text
                    // are the same string; that string is what the saved XDATA class is matched
                    // against, and what calcolaVpMax and calcolaVP_RF compare with descrizione in
                    // the file.
                    classeRow["nome"] = xmlreader.GetAttribute("descrizione");
                    classeRow["descrizione"] = xmlreader.GetAttribute("descrizione");

                    classeTable.Rows.Add(classeRow);
                }//fine ciclo di lettura dei record del file classi_stradali.xml
            }
            return classeTable;
        }
        //carica il combo dei tracciati
        private DataTable comboTracciati(Transaction ts, ObjectIdCollection ALM_IDS)
        {
            // Builds the alignment combo source: a placeholder row with an empty id, then one row
            // per ObjectId in ALM_IDS holding the id text and the alignment name. Each object is
            // opened for read in the caller's transaction ts, which must still be active.
            DataTable tracciatiTable = new DataTable();
            tracciatiTable.Clear();
            tracciatiTable.Columns.Add("id");
            tracciatiTable.Columns.Add("nome");

            DataRow tracciatoRow = tracciatiTable.NewRow();
            tracciatoRow["id"] = "";
            tracciatoRow["nome"] = "Selezionare il tracciato";
            tracciatiTable.Rows.Add(tracciatoRow);

            foreach (ObjectId AL_ID in ALM_IDS)
            {
                Autodesk.Civil.DatabaseServices.Alignment tracciato = ts.GetObject(AL_ID, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;

                tracciatoRow = tracciatiTable.NewRow();
                // The id column holds ObjectId.ToString(); speedDiagram finds the chosen alignment
                // by comparing this same text, so both sides must keep using ToString().
                tracciatoRow["id"] = tracciato.Id.ToString();
                tracciatoRow["nome"] = tracciato.Name;
                tracciatiTable.Rows.Add(tracciatoRow);
            }

            return tracciatiTable;
        }

        // chiama una procedura per tipo di calcolo: siccome non si è riusciti a
        // passare il parametro tramite comando, sono stati create 3 procedure distinte
        [CommandMethod("DiagrammaVelocita")]
        public void speedDiagramS()
        {
            // Each of the three commands only fixes the calculation letter passed to speedDiagram;
            // this one passes S.
            speedDiagram("S");
        }

        [CommandMethod("DiagrammaVelocitaRampe")]
        public void speedDiagramR()
        {
            // Ramp variant: R makes speedDiagram resolve the numbered ramp class file from the
            // alignment's criteria file.
            speedDiagram("R");
        }

        [CommandMethod("DiagrammaVelocitaCiclo")]
        public void speedDiagramC()
        {
            // Cycle-path variant: C also disables some options on the form.
            speedDiagram("C");
        }

        //genera il diagramma di velocità del tracciato e lo visualizza in modo grafico
        public void speedDiagram(string tipoCalcolo)
        {
            // initGlobal is called before the paths are set, so for S, R and C any value it gives
            // these fields is overwritten; any other letter leaves nomefile_classi_stradali and
            // nomefile_DM as initGlobal left them.
            initGlobal();
            if (tipoCalcolo == "S")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml"; 
                nomefile_DM = "IT_DM-STRADE_05.11.2001";
            }
            else if (tipoCalcolo == "R")
            {
                // For ramps #N# is a token in both names; it is replaced further down with 1 or 2
                // according to the alignment's criteria file.
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_rampe_Tipo#N#.xml";
                nomefile_DM = "IT_DM-INTERSEZIONI_2006_Tipo#N#";
            }
            else if (tipoCalcolo == "C")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_ciclabili.xml";
                nomefile_DM = "IT_DM-CICLABILI_30.11.1999";
            }

            // stili.xml is loaded by leggeStili; when that returns false nothing else runs except
            // the regen and the errore message box.
            nomefile_stili = AssemblyDirectory + "\\stili.xml";

            // errore is cleared here so the message box at the end shows only errors raised during
            // this command, such as the radius-below-RMin text from calcolaVP_RF.
            errore = "";
            if (leggeStili())
            {
                try
                {
                    Autodesk.Civil.ApplicationServices.CivilDocument civilDoc = Autodesk.Civil.ApplicationServices
                    .CivilApplication.ActiveDocument;

                    // Work done through this transaction is committed only after the user confirms
                    // the options form; on every other path the using block disposes it without
                    // Commit, and AutoCAD aborts an uncommitted transaction on disposal.
                    using (Transaction ts =
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.
                    Database.TransactionManager.StartTransaction())
                    {
                        // import the profile style
                        if (!CreateProfileStyle())
                        {
                            // A failed CreateProfileStyle is only reported; the command continues
                            // with the label set and the alignment choice.
                            m_Editor.WriteMessage("Stile profilo non esistente!\n");
                        }

                        // create the profile label set
                        //Collection of the profile label sets
                        LabelSetStyleCollection misLabelSetStyleCollection
                            = m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles;

                        //Check if the label set <PROFILE_LABELSET_NAME> already exist
                        ObjectId misLabelSetStyleId = ObjectId.Null;
                        try
                        {
                            // Any SystemException from the named lookup is taken to mean the label
                            // set is missing, and the set is then added under that name.
                            misLabelSetStyleId = misLabelSetStyleCollection[PROFILE_LABELSET_NAME];
                        }
                        catch (System.SystemException)
                        {
                            //in caso di errore si assume che il profilo da utilizzare non sia presente 
                            misLabelSetStyleCollection.Add(PROFILE_LABELSET_NAME);
                        }

                        // Get the alignments collection (all the alignments within the given context)
                        ObjectIdCollection ALM_IDS = civilDoc.GetAlignmentIds();
                        // sceltaEseguita tracks whether an alignment was chosen; it is reused
                        // below for the length confirmation and again for the criteria-file check.
                        bool sceltaEseguita = false;

                        if (ALM_IDS.Count == 0)
                        {
                            m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!\n");
                            // With no alignment in the drawing the user gets both a command-line
                            // message and a box, and the transaction ends without commit.
                            MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        { 
                            // With exactly one alignment no dialog is shown; it is opened for
                            // write directly.
                            if (ALM_IDS.Count == 1)
                            {
                                m_Alignment = ts.GetObject(ALM_IDS[0], OpenMode.ForWrite)
                               as Autodesk.Civil.DatabaseServices.Alignment;
                                sceltaEseguita = true;
                            }
                            else
                            {
                                // With several alignments a dialog lists them from comboTracciati,
                                // index 0 being the placeholder. OK returns the selected id text,
                                // MANUAL lets the user pick in the drawing, and any other result
                                // leaves sceltaEseguita false so nothing is drawn.
                                AlignmentSelectionDialog selAligForm = new AlignmentSelectionDialog();
                                selAligForm.alignmentCombo.Items.Clear();
                                selAligForm.alignmentCombo.DataSource = comboTracciati(ts, ALM_IDS);
                                selAligForm.alignmentCombo.DisplayMember = "nome";
                                selAligForm.alignmentCombo.ValueMember = "id";
                                // Giving the combo the form's BindingContext makes the DataSource
                                // bind at once, so SelectedIndex can be set before the form is
                                // shown.
                                selAligForm.alignmentCombo.BindingContext = selAligForm.BindingContext;
                                selAligForm.alignmentCombo.SelectedIndex = 0;
                                selAligForm.Text = "Diagramma di velocità";
                                selAligForm.tema = m_tema;
                                AlignmentSelectionDialog.status esito = selAligForm.Display();
                                if (esito == AlignmentSelectionDialog.status.OK)
                                {
                                    string alignmentName = selAligForm.alignmentName;
                                    foreach (ObjectId AL_ID in ALM_IDS)
                                    {
                                        // The selection is matched on ObjectId.ToString(), the
                                        // same text comboTracciati stored in its id column; if no
                                        // id matches, sceltaEseguita stays false.
                                        if (AL_ID.ToString() == alignmentName)
                                        {
                                            m_Alignment = ts.GetObject(AL_ID, OpenMode.ForWrite)
                                           as Autodesk.Civil.DatabaseServices.Alignment;
                                            sceltaEseguita = true;
                                            break;
                                        }
                                    }
                                }
                                else if (esito == AlignmentSelectionDialog.status.MANUAL)
                                {
                                    PromptEntityOptions promptOptions =
                                    new PromptEntityOptions("\nSelezionare tracciato:");

                                    promptOptions.SetRejectMessage(("\nLa selezione deve essere un tracciato:\n"));

                                    // Passing false also accepts classes derived from Alignment.
                                    promptOptions.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);

                                    PromptEntityResult selElement = m_Editor.GetEntity(promptOptions);

                                    // A cancelled or failed pick leaves ObjectId null, so no
                                    // alignment is taken.
                                    if (!selElement.ObjectId.IsNull)
                                    {
                                        ObjectId selExtObId = selElement.ObjectId;
                                        m_Alignment = ts.GetObject(selExtObId, OpenMode.ForWrite)
                                       as Autodesk.Civil.DatabaseServices.Alignment;
                                        sceltaEseguita = true;
                                    }
                                }
                            }

                            // An alignment longer than 15000 needs a Yes from the user, and any
                            // other answer cancels; for example Length 16000 prompts while 14000
                            // proceeds at once.
                            if (sceltaEseguita && m_Alignment.Length>15000)
                            {
                                if (Prompt.ShowDialog("Il tracciato è composto da un grande numero di entità per cui il processo potrà richiedere molto tempo: "
                                    +"procedere comunque?","Attenzione!"
                                      ) != DialogResult.Yes)
                                    sceltaEseguita = false;
                            }

                            if (sceltaEseguita)
                            {
                                // The flag is reset and set again only when the alignment's
                                // CriteriaFileName contains the expected fragment, compared
                                // ignoring case.
                                sceltaEseguita = false;

                                //verifica della correttezza del file di parametri
                                string fileDM = m_Alignment.CriteriaFileName;
                                // For S and C the fragment is nomefile_DM as set above; for
                                // example a criteria name containing IT_DM-CICLABILI_30.11.1999
                                // passes for C but not for S.
                                if ((tipoCalcolo == "S" || tipoCalcolo == "C")
                                && fileDM.Contains(nomefile_DM, StringComparison.InvariantCultureIgnoreCase)
                                        )
                                    sceltaEseguita = true;
                                else if (tipoCalcolo == "R")
                                {//rampe
                                    // For R the name is tried with #N# as 1 and then as 2, and the
                                    // class file path gets the same number; for example a criteria
                                    // name containing IT_DM-INTERSEZIONI_2006_Tipo2 selects
                                    // classi_stradali_rampe_Tipo2.xml.
                                    if (fileDM.Contains(nomefile_DM.Replace("#N#", "1"), StringComparison.InvariantCultureIgnoreCase))
                                    { 
                                        nomefile_classi_stradali = nomefile_classi_stradali.Replace("#N#", "1");
                                        sceltaEseguita = true;
                                    }
                                    else
                                        if (fileDM.Contains(nomefile_DM.Replace("#N#", "2"), StringComparison.InvariantCultureIgnoreCase))
                                    { 
                                        nomefile_classi_stradali = nomefile_classi_stradali.Replace("#N#", "2");
                                        sceltaEseguita = true;
                                    }
                                   
                                }

                                if (sceltaEseguita)
                                {
                                    //lettura classe stradale associata al tracciato salvata in x_data
                                    string roadClass = ReadObjectXDATA();
                                    FormDiagrammaVelocita FormDiagVel = new FormDiagrammaVelocita();
                                    FormDiagVel.roadclassCombo.Items.Clear();
                                    // comboClassi is called only now, after the ramp number has
                                    // been put into the path, so the list comes from the numbered
                                    // file.
                                    FormDiagVel.roadclassCombo.DataSource = comboClassi();
                                    FormDiagVel.roadclassCombo.DisplayMember = "descrizione";
                                    FormDiagVel.roadclassCombo.ValueMember = "nome";
                                    FormDiagVel.roadclassCombo.BindingContext = FormDiagVel.BindingContext;
                                    FormDiagVel.tema = m_tema;
                                    // The form receives the resolved class file path, with no #N#
                                    // token left for ramps.
                                    FormDiagVel.nomefile_classi_stradali = nomefile_classi_stradali;

                                    if (roadClass == "")
                                        FormDiagVel.roadclassCombo.SelectedIndex = 0;
                                    else
                                        FormDiagVel.roadclassCombo.SelectedValue = roadClass;

                                    FormDiagVel.sepdec = m_sepdec;
                                    // For cycle paths the design-speed recalculation is forced
                                    // off, and its checkbox, the Vp and radius checkboxes and the
                                    // acceleration box are disabled so the user cannot change
                                    // them.
                                    if(tipoCalcolo == "C")
                                    {
                                        // nascondere alcuni dati non utilizzabili nei calcoli su piste ciclabili
                                        FormDiagVel.recalculateCheckBox.Checked = false;
                                        FormDiagVel.recalculateCheckBox.Enabled = false;
                                        FormDiagVel.VpCheckBox.Enabled = false;
                                        FormDiagVel.raggiCheckBox.Enabled = false;
                                        FormDiagVel.accelerationTextBox.Enabled = false;
                                    }

                                    // Only OK goes on to drawing; any other result leaves the
                                    // transaction uncommitted.
                                    if (FormDiagVel.Display() == FormDiagrammaVelocita.status.OK)
                                    {
                                        // These shared fields take the form values before the
                                        // diagram routines below are called.
                                        ROAD_CLASS = FormDiagVel.roadClass;
                                        ACCELERATION = FormDiagVel.acceleration;
                                        RECALCULATEDS = FormDiagVel.recalcDesignSpeed;
                                        bool showVel, showVp, showRadius;
                                        
                                        showVel = FormDiagVel.showVel;
                                        showVp = FormDiagVel.showVp;
                                        showRadius = FormDiagVel.showRadius;

                                        // save x_data on tracciato
                                        if (WriteObjectXDATA(ROAD_CLASS))
                                            m_Editor.WriteMessage("Classe stradale " + ROAD_CLASS + " associata al tracciato "
                                            + m_Alignment.Name + "\n");

                                        //Check if the style <ALIGNMENT_STYLE> already exist
                                        try
                                        {
                                            // The discard only tests that the alignment style
                                            // exists; a SystemException from the lookup is taken
                                            // as absence and the style is added.
                                            _ = m_CivilDoc.Styles.AlignmentStyles[ALIGNMENT_STYLE];
                                        }
                                        catch (System.SystemException)
                                        {
                                            //in caso di errore si assume che il tracciato da utilizzare non sia presente
                                            m_CivilDoc.Styles.AlignmentStyles.Add(ALIGNMENT_STYLE);
                                        }

                                        //Crea o modifica nome etichetta lunga su tracciato
                                        try
                                        {
                                            // Same pattern for the alignment label set: a failed
                                            // lookup leads to adding it.
                                            _ = m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[ALIGNMENT_LABELSET];
                                        }
                                        catch (System.SystemException)
                                        {
                                            //in caso di errore si assume che il profilo da utilizzare non sia presente
                                            m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(ALIGNMENT_LABELSET);
                                        }

                                        // settaAltezze runs before either calculation;
                                        // diagrammaVpRaggi serves both the Vp and the radius
                                        // views, so it runs when either is wanted, and
                                        // diagrammaVel runs only for the speed view.
                                        settaAltezze();
                                        //calcola e visualizza il/i diagrammi
                                       
                                        if (showVp || showRadius)
                                            diagrammaVpRaggi(tipoCalcolo);
                                        if (showVel)
                                            diagrammaVel(tipoCalcolo);
                                        
                                        // The spacing values are fixed in code; traslaY is
                                        // recomputed after each of the first two views.
                                        double traslaY = 0.0d; //quantità di cui traslare a Y
                                        double altezzaprofV = 10.0d;
                                        double altezzaprofP = 3.0d;
                                        double distanzadaprofili = 100.0d; //fà riferimento a quanto devono allontanarsi a Y i punti su cui collocare i successivi profili (inizio!)
                                        double distanzatraprofili = 1.5d; //fà riferimento a quanto devono allontanarsi a Y i punti su cui collocare i successivi profili (fine!)
                                        //vengono fissati a mano

                                        m_position = new Point3d(0, 0, 0);
                                        // Views are created in the order radius, Vp, speed, each
                                        // named by its suffix; a false return is reported as an
                                        // existing profile and the command goes on.
                                        if (showRadius)
                                        {
                                            if (!CreateProfileView("_Radius"))
                                                m_Editor.WriteMessage("Profilo esistente!\n");
                                        }

                                        // The shift runs only when m_position is away from the
                                        // origin after the radius step.
                                        if (m_position.X != 0
                                           || m_position.Y != 0
                                           || m_position.Z != 0)
                                        {
                                            // Shift = 10 · (ElevationMax + 20) − 1.5 ·
                                            // (ElevationMin − 20) + 100 over the radius profile's
                                            // range; for example max 120 and min 40 give 10 · 140
                                            // − 1.5 · 20 + 100 = 1470.
                                            traslaY = (altezzaprofV * (m_RadiusProfile.ElevationMax + 20) - (m_RadiusProfile.ElevationMin - 20) * distanzatraprofili) + distanzadaprofili;
                                            m_position = new Point3d(m_position.X, m_position.Y + traslaY, 0);
                                        }

                                        // The Vp view gets the position reached after the radius
                                        // shift, so when both are drawn it sits at a higher Y.
                                        if (showVp)
                                        {
                                            if (!CreateProfileView("_Vp"))
                                                m_Editor.WriteMessage("Profilo esistente!\n");
                                        }

                                        if (m_position.X != 0
                                           || m_position.Y != 0
                                           || m_position.Z != 0)
                                        {
                                            // Same formula with height factor 3 over the Vp
                                            // profile; for example max 100 and min 40 give 3 · 120
                                            // − 1.5 · 20 + 100 = 430.
                                            traslaY = (altezzaprofP * (m_VpProfile.ElevationMax + 20) - (m_VpProfile.ElevationMin - 20) * distanzatraprofili) + distanzadaprofili;
                                            m_position = new Point3d(m_position.X, m_position.Y + traslaY, 0);
                                        }
                                        
                                        // The speed view is placed at the position reached after
                                        // both shifts.
                                        if (showVel)
                                        {
                                            if (!CreateProfileView("_Speed"))
                                                m_Editor.WriteMessage("Profilo esistente!\n");
                                        }
                                        
                                        // Commit happens only here, after every requested view is
                                        // created; an exception before this point reaches the
                                        // outer catch and the transaction is discarded.
                                        ts.Commit();
                                    }
                                }
                                else
                                {
                                // Reached when the criteria file name lacks the expected fragment;
                                // the message names nomefile_DM as the required parameter file
                                // prefix.
                                m_Editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri "
                                    +nomefile_DM+"-(v.*).XML\n")
                                    ;
                                    MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri "
                            + nomefile_DM + "-(v.*).XML", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                            }
                        }
                    }
                }

                catch (System.SystemException e)
                {
                    // Any SystemException in the transaction block is only reported on the command
                    // line; the regen and the errore box below still run.
                    m_Editor.WriteMessage("ERRORE: " + e.Message + "\n");
                }
            }
            //refresh autocad display
            m_Editor.Regen();
            // errore can be non-empty even after a successful commit, because calcolaVP_RF records
            // an undersized radius there and returns 0 rather than throwing.
            if (errore != "")
            {
                MessageBox.Show(errore, "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        //calcolo dati per i diagrammi
        //calcolo velocità di progetto ammissibili
        public double calcolaVpMax(string roadClass, bool recalculateSpeed, double V1, double V2)
        {
            //Se 'recalculateSpeed' == false non è necessario calcolare la Vp Max
            double VpMax = 0;

            // With recalculation on, VpMax is read from the class whose descrizione equals
            // roadClass; otherwise it is the larger of V1 and V2, for example 60 and 80 give 80. A
            // class absent from the file, or one with no VpMax before the next classe element,
            // gives 0.
            if (recalculateSpeed)
            {
                //estrazione dati classi stradali da file
                try
                {
                    // nomefile_classi_stradali must already be resolved by speedDiagram; for ramps
                    // the #N# token is replaced there.
                    using (System.Xml.XmlTextReader xmlreader = new System.Xml.XmlTextReader(nomefile_classi_stradali))
                    {
                        xmlreader.XmlResolver = null;
                        // Only the first classe with a matching descrizione is used; classeTrovata
                        // ends the outer loop after it.
                        bool classeTrovata = false;

                        //ciclo di lettura del file classi_stradali.xml
                        while (xmlreader.ReadToFollowing("classe") && classeTrovata == false)
                        {
                            //verifica della classe a cui appartiene l'intervallo di stazioni
                            if (xmlreader.GetAttribute("descrizione") == roadClass)
                            {
                                bool EndElementFound = false;
                                //ciclo di lettura dei dati relativi all'elemento corrente
                                while (xmlreader.Read() && EndElementFound == false)
                                {
                                    //elaborazione singolo elemento
                                    if (xmlreader.NodeType == System.Xml.XmlNodeType.Element)
                                    {
                                        // Reading of the class stops at VpMax or at the next
                                        // classe start tag, so a VpMax belonging to a later class
                                        // is never taken.
                                        switch (xmlreader.Name)
                                        {
                                            //tag relativi alla velocità di progetto e ai raggi di curvatura
                                            case "VpMax":
                                                VpMax = xmlreader.ReadElementContentAsDouble();
                                                EndElementFound = true;
                                                break;
                                            case "classe":
                                                EndElementFound = true;
                                                break;
                                        }
                                    }
                                    //fine elaborazione singolo elemento
                                }//fine ciclo di lettura dati relativi all'elemento corrente
                                classeTrovata = true;
                            }//fine verifica della classe a cui appartiene l'intervallo di stazioni
                        }//fine ciclo di lettura del file classi_stradali.xml
                    }
                }
                catch (System.SystemException)
                {
                    // A read or parse error is reported and gives 0, the same result as a missing
                    // class, so callers cannot tell the two apart from the value.
                    m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!\n");
                    VpMax = 0;
                }
            }
            else
            {
                VpMax = System.Math.Max(V1, V2);
            }
            return VpMax;
        }
        //Calcola velocità di progetto
        public double calcolaDesignSpeed(double myStation)
        {
            // Returns the design speed of the interval holding myStation, taking the alignment's
            // DesignSpeeds as consecutive pairs: entry i applies from its station up to, but not
            // including, the station of entry i + 1. Stations are rounded to decimalPosition
            // digits before comparing, so tiny floating differences at a boundary do not move a
            // station into the neighbouring interval.
            double designSpeed = 0;

            for (int i = 0; i < m_Alignment.DesignSpeeds.Count - 1; i++)
            {

                // Example: entries at 0 (60), 500 (80) and 1200 (50); station 700 returns 80, and
                // station 500 also returns 80 since the lower bound is inclusive. If several pairs
                // match, the later pair wins.
                if (System.Math.Round(m_Alignment.DesignSpeeds[i].Station, decimalPosition) <= System.Math.Round(myStation, decimalPosition)
                  && System.Math.Round(m_Alignment.DesignSpeeds[i + 1].Station, decimalPosition) > System.Math.Round(myStation, decimalPosition))
                {
                    designSpeed = m_Alignment.DesignSpeeds[i].Value;
                }
            }
            //punto corrente è l'ultimo punto del tracciato
            if (designSpeed == 0)
            {
                // No interval matched, as at or beyond the last entry's station or before the
                // first one, so the last entry's value is used; station 1200 or 1500 in the
                // example returns 50. A matched interval whose value is 0 also ends here. At least
                // one design speed entry must exist, otherwise the index is −1.
                designSpeed = m_Alignment.DesignSpeeds[m_Alignment.DesignSpeeds.Count - 1].Value;
            }
            return designSpeed;
        }
        //Calcola velocità di progetto fni da raggio
        public double calcolaVP_RF(double Radius, string roadClass)
        {
            //calcolo la velocità
            double VP_RF = 0, fni = 0, VpMax = 0, RMin = 0, RMax25 = 0, Vp25 = 0, QMin = 0, QMax = 0, RMax = 0;
            // Derives the speed a curve radius allows for roadClass: it reads the class limits and
            // its r/f table from the class file, picks the side friction factor fni for the
            // radius, then applies the lateral-equilibrium formula. listaRaggi keeps the table
            // rows in file order, which the fni lookup below relies on.
            System.Collections.Generic.List<raggio> listaRaggi = new System.Collections.Generic.List<raggio>();
            //estrazione dati classi stradali da file
            try
            {
                using (System.Xml.XmlTextReader xmlreader = new System.Xml.XmlTextReader(nomefile_classi_stradali))
                {
                    xmlreader.XmlResolver = null;
                    bool classeTrovata = false;

                    //ciclo di lettura del file classi_stradali.xml
                    while (xmlreader.ReadToFollowing("classe") && classeTrovata == false)
                    {
                        //verifica della classe a cui appartiene l'intervallo di stazioni
                        if (xmlreader.GetAttribute("descrizione") == roadClass)
                        {
                            bool EndElementFound = false;
                            //ciclo di lettura dei dati relativi all'elemento corrente
                            while (xmlreader.Read() && EndElementFound == false)
                            {
                                //elaborazione singolo elemento
                                if (xmlreader.NodeType == System.Xml.XmlNodeType.Element)
                                {
                                    switch (xmlreader.Name)
                                    {
                                        //tag relativi alla velocità di progetto e ai raggi di curvatura
                                        case "VpMin":
                                            double temp = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax":
                                            VpMax = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "RMin":
                                            RMin = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax25":
                                            RMax25 = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax25":
                                            Vp25 = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "QMin":
                                            QMin = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "QMax":
                                            QMax = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax":
                                            RMax = xmlreader.ReadElementContentAsDouble();
                                            break;
                                        case "rf":
                                            // An rf element holds valore children, each with a
                                            // nome attribute and r and f values; the inner loop
                                            // collects them until it meets any other element, and
                                            // a classe element there also ends the class loop.
                                            bool goRead = false;

                                            while (xmlreader.Read() && goRead == false)
                                            {
                                                if (xmlreader.NodeType == System.Xml.XmlNodeType.Element)
                                                {
                                                    if (xmlreader.Name == "valore")
                                                    {
                                                        raggio MiValue = new raggio();
                                                        MiValue.num = xmlreader.GetAttribute("nome");
                                                        // ReadToFollowing moves forward to the next r and
                                                        // then to the next f, so each valore must list r
                                                        // before f.
                                                        xmlreader.ReadToFollowing("r");
                                                        MiValue.r = xmlreader.ReadElementContentAsDouble();
                                                        xmlreader.ReadToFollowing("f");
                                                        MiValue.f = xmlreader.ReadElementContentAsDouble();
                                                        listaRaggi.Add(MiValue);

                                                    }
                                                    else if (xmlreader.Name == "classe")
                                                    {
                                                        goRead = true;
                                                        EndElementFound = true;
                                                    }
                                                    else
                                                        goRead = true;

                                                }
                                            }
                                            break;
                                        case "classe":
                                            EndElementFound = true;
                                            break;
                                    }
                                }
                                //fine elaborazione singolo elemento
                            }//fine ciclo di lettura dati relativi all'elemento corrente
                            classeTrovata = true;
                        }//fine verifica della classe a cui appartiene l'intervallo di stazioni
                    }//fine ciclo di lettura del file classi_stradali.xml
                }
            }
            catch (System.SystemException)
            {
                // On a read error the message is written but the calculation goes on with whatever
                // limits were already read, the rest staying 0.
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!\n");
            }

            // Radius 0 returns the class VpMax directly, without the table lookup.
            if (Radius == 0)
                VP_RF = VpMax;
            else
            {

                // Below RMin the speed is 0 and errore is set for the message box at the end of
                // speedDiagram.
                if (Radius < RMin)
                {
                    VP_RF = 0;
                    errore = "Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString()
                              + ") inferiore a normativa ("
                              + RMin.ToString()
                              + "), velocità = 0\n";
                    m_Editor.WriteMessage("Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString()
                              + ") inferiore a normativa ("
                              + RMin.ToString()
                              + "), velocità = 0!" + '\n');

                }
                else
                {//ricavo il coefficiente di aderenza fni dalla tabella dei raggi
                    // fni comes from the first row whose r exceeds the radius, or from the last
                    // row if none does. Example: rows r 150 f 0.25, r 300 f 0.2, r 600 f 0.15;
                    // radius 200 gives 0.2 and radius 800 gives 0.15. With an empty table fni
                    // stays 0.
                    int index = 1;
                    foreach (raggio miovalore in listaRaggi)
                    {
                        if (Radius < miovalore.r || index == listaRaggi.Count)
                        {
                            fni = miovalore.f;
                            break;
                        }
                        index++;
                    }
                }

                // A radius below RMin stays 0, because the error branch above
                // already set it.
                if (Radius < RMax && Radius >= RMin)
                {//calcolo speed per Vp:V=127.Rmax = (Qmax/100+fni)*(raggio*127.098)
                    // Lateral-equilibrium formula V = sqrt(127 · R · (q + f)): QMax is a
                    // percentage, so it is divided by 100 before being added to fni. Example: QMax
                    // 7, fni 0.22, R 200 gives sqrt(0.29 · 200 · 127.098) ≈ 85.9. Only radii
                    // from RMin up to, but not including, RMax reach this branch.
                    VP_RF = System.Math.Sqrt((QMax / 100 + fni) * (Radius * 127.098));


                }
                else
                if (Radius >= RMax)
                    VP_RF = VpMax;//oltre RMax si assume la velocità massima della classe
            }
            // When roadClass is missing from the file every limit stays 0: a positive radius then
            // passes the RMin test, reaches the RMax test with RMax 0 and returns VpMax, which is
            // also 0.
            return VP_RF;
        }
    }
}
