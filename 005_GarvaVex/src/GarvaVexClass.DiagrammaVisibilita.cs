/*
 * Provides three AutoCAD commands that build visibility diagrams along a Civil alignment, for
 * roads ("S"), ramps ("R") and cycle paths ("C"), together with the helpers they use.
 * visibilityDiagram chooses the road-class XML file and the criteria name from the calculation
 * type, then loads styles and parameters and makes sure the needed style objects exist. It then
 * has the user pick an alignment and checks that the alignment's criteria file matches. After that
 * it reads the input form, loads the visibility reports and computes stopping, overtaking or
 * lane-change visibility before drawing everything inside one transaction. The XML readers each
 * rescan a class file for the class whose descrizione matches and return one child value, so
 * nomefile_classi_stradali must be set, and for ramps resolved, before they run. The tree helpers
 * turn a check result into a label, an image index, or an icon that is copied up to the root node.
 */
namespace GarvaVex
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.ApplicationServices.Core;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.DatabaseServices.Filters;
    using Autodesk.AutoCAD.EditorInput;
    using Autodesk.AutoCAD.Geometry;
    using Autodesk.AutoCAD.GraphicsInterface;
    using Autodesk.AutoCAD.Runtime;
    using Autodesk.Civil.ApplicationServices;
    using Autodesk.Civil.DatabaseServices;
    using Autodesk.Civil.DatabaseServices.Styles;

    using System.Windows.Forms;

    public partial class GarvaVexClass : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {
        //Calcolo dati d'arresto da normativa DM Strade 2006 Intersezioni
        public double datiDarresto2006(double vel)
        {
            // Thresholds are inclusive upper bounds tried in ascending order, and the first one
            // that holds picks the distance. For example, vel 45 fails 30 and 40 and stops at 50,
            // returning 50, while vel exactly 60 returns 70.
            if (vel <= 30)
            {
                return 25;
            }
            else if (vel <= 40)
            {
                return 35;
            }
            else if (vel <= 50)
            {
                return 50;
            }
            else if (vel <= 60)
            {
                return 70;
            }
            else if (vel <= 70)
            {
                return 90;
            }
            else if (vel <= 80)
            {
                return 115;
            }
            else if (vel > 80)
            {
                // Any speed above 80 gets the same 115 as the 70–80 band, so the distance is
                // capped there.
                return 115;
            }

            // Reached only when vel is NaN, because every comparison with NaN is false; the caller
            // then gets 0.
            return 0;
        }

        //calcola velocità iniziale a flutturazioni del profilo dalla WFstation
        private double calcVAtStations(Autodesk.Civil.DatabaseServices.Profile selVel, double FromStation, double Step)
        {
            // Starts at 0 so that a failed read hands the caller 0 instead of an exception.
            double VMax = 0;
            double lclStation = FromStation;
            try
            {
                // The inner catch reports a failed read at the station, and the outer one reports
                // anything else. Both only write to the command line and let the method return the
                // current VMax.
                try
                {
                    // Reads the value of the profile passed as selVel at FromStation only; no
                    // other station is sampled here.
                    VMax = selVel.ElevationAt(lclStation);
                }
                catch (SystemException errore)
                {
                    m_Editor.WriteMessage("Errore lettura calcolo velocità iniziale in un punto del profilo precedente all'inizio del grafico di veolcità!" + Convert.ToChar(10));
                }
            }
            catch (SystemException errore)
            {
                m_Editor.WriteMessage("Errore generico lettura calcolo velocità iniziale!" + Convert.ToChar(10));
            }

            return VMax;
        }

        // assegna stringa verifica
        private string returnGUIVErifica(bool risultatoVerifica)
        {
            string GUIVERIFICA = "";
            try
            {
                // A true result means the check found a problem, so true yields "Errore" and false
                // yields "OK". The empty default is returned only if the catch runs.
                if (risultatoVerifica == true)
                {
                    GUIVERIFICA = "Errore";
                }
                else
                {
                    GUIVERIFICA = "OK";
                }
            }
            catch (SystemException errore)
            {
                System.Windows.Forms.MessageBox.Show("Errore assegnazione  GUI di verifica (" + errore.Message + ")");
            }

            return GUIVERIFICA;
        }

        //assegna colore al nodeTree in funzione del GUI, risale l'albero
        private void IconaNodoErrore(System.Windows.Forms.TreeNode NodoCorrente, string icona)
        {
            // Walks from the given node up to the root and sets the same icon on every node along
            // the way. Both ImageKey and SelectedImageKey are set, so the icon does not change
            // when the node is selected. For example, a node at level 2 updates itself, its
            // level-1 parent and the level-0 root.
            do
            {
                NodoCorrente.ImageKey = icona;
                NodoCorrente.SelectedImageKey = icona;
                // Stops at the root before reading Parent, which is null for a root TreeNode;
                // without this the loop condition would dereference null.
                if (NodoCorrente.Level <= 0)
                {
                    break;
                }

                NodoCorrente = NodoCorrente.Parent;
            }
            while (NodoCorrente.Level >= 0);
        }

        // assegna indice immagine al nodeTreeView in funzione del GUI
        private int returnIMGVErifica(bool risultatoVerifica)
        {
            int IMGVERIFICA = 0;
            try
            {
                // Follows the same convention as returnGUIVErifica, so a failed check (true) gets
                // image 2 and a passed one gets image 1, matching the "Errore"/"OK" labels. Index
                // 0 is returned only if the catch runs.
                if (risultatoVerifica == true)
                {
                    IMGVERIFICA = 2;
                }
                else
                {
                    IMGVERIFICA = 1;
                }
            }
            catch (SystemException errore)
            {
                System.Windows.Forms.MessageBox.Show("Errore assegnazione  IMG di verifica  (" + errore.Message + ")");
            }

            return IMGVERIFICA;
        }

        //aggiungi nodo albero
        private System.Windows.Forms.TreeNode aggiungiNodo(string testo, System.Windows.Forms.TreeNode nodo, int colonna)
        {
            return new System.Windows.Forms.TreeNode();
        }

        //calcola velocità massima nel tratto
        private double calcVMaxBetweenStations(Autodesk.Civil.DatabaseServices.Profile selVel, double FromStation, double ToStation, double Step)
        {
            // Samples the profile from FromStation to ToStation inclusive, every Step, and keeps
            // the largest value. For example, from 0 to 100 with step 25 it reads 0, 25, 50, 75
            // and 100. Step must be positive or the loop never ends. Because the maximum starts at
            // 0, the result is 0 when every read fails, when all values are negative, or when
            // FromStation is beyond ToStation.
            double VMax = 0;
            double lclStation = FromStation;
            try
            {
                //ciclo fino alla station to con step di incremento
                while (lclStation <= ToStation)
                {
                    // A failed read at one station is dropped silently, so stations the profile
                    // cannot answer are skipped and sampling goes on.
                    try
                    {
                        if (selVel.ElevationAt(lclStation) > VMax)
                        {
                            VMax = selVel.ElevationAt(lclStation);
                        }
                    }
                    catch (SystemException errore)
                    {
                    }

                    lclStation = lclStation + Step;
                }
            }
            catch (SystemException errore)
            {
                m_Editor.WriteMessage("Errore generico lettura calcolo velocità massima!" + Convert.ToChar(10));
            }

            return VMax;
        }

        //legge Gradmax da classe stradale nel file di configurazione
        private double readGradeMaxFromXML(string roadClass)
        {
            // Returns 0 when the file cannot be read or when the class or its GradeMax element is
            // not found.
            double gradmax = 0;

            try
            {
                // The file is opened afresh on every call and closed by the using block, so each
                // lookup scans from the start of the document.
                using (var reader = new XmlTextReader(this.nomefile_classi_stradali))
                {
                    bool lclStop = false;
                    // ReadToFollowing jumps to the next classe element anywhere in the file. The
                    // outer loop stops after the first class whose descrizione matches roadClass
                    // exactly, case included.
                    while (reader.ReadToFollowing("classe") && lclStop == false)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            bool lclStop1 = false;
                            // Scans the elements after the matching class until the next classe
                            // start tag or the end of the file, so values belonging to later
                            // classes are never picked up. If GradeMax appears more than once
                            // before that point, the last one wins.
                            while (reader.Read() && lclStop1 == false)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "GradeMax":
                                            {
                                                // Parses the element text in XML number format, so
                                                // the decimal separator is a dot whatever the
                                                // machine locale.
                                                gradmax = reader.ReadElementContentAsDouble();
                                                break;
                                            }

                                        case "classe":
                                            {
                                                lclStop1 = true;
                                                break;
                                            }
                                    }
                                }
                            }

                            lclStop = true;
                        }
                    }
                }
            }
            catch (SystemException errore)
            {
                m_Editor.WriteMessage("Errore lettura GradeMax file configurazione classi stradali!" + Convert.ToChar(10));
            }

            return gradmax;
        }

        //legge Sorpasso da classe stradale nel file di configurazione
        private string readSorpassoFromXML(string roadClass)
        {
            // Uses the same class scan as readGradeMaxFromXML but keeps the Sorpasso text. It
            // returns an empty string when the class or element is missing or the file fails to
            // load.
            string sorpasso = "";

            try
            {
                using (var reader = new XmlTextReader(this.nomefile_classi_stradali))
                {
                    bool lclStop = false;
                    while (reader.ReadToFollowing("classe") && lclStop == false)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            bool lclStop1 = false;
                            while (reader.Read() && lclStop1 == false)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "Sorpasso":
                                            {
                                                // Taken as raw text with no conversion, so the
                                                // caller compares it as written in the file.
                                                sorpasso = reader.ReadElementContentAsString();
                                                break;
                                            }

                                        case "classe":
                                            {
                                                lclStop1 = true;
                                                break;
                                            }
                                    }
                                }
                            }

                            lclStop = true;
                        }
                    }
                }
            }
            catch (SystemException errore)
            {
                m_Editor.WriteMessage("Errore lettura Sorpasso file configurazione classi stradali!" + Convert.ToChar(10));
            }

            return sorpasso;
        }

        //legge TipoClasseArresto da classe stradale nel file di configurazione
        private string readTipoClasseArrestoFromXML(string roadClass)
        {
            // Uses the same class scan as readGradeMaxFromXML for the TipoClasseArresto text. It
            // returns an empty string when nothing matches or reading fails.
            string tipoClasseArresto = "";

            try
            {
                using (var reader = new XmlTextReader(this.nomefile_classi_stradali))
                {
                    bool lclStop = false;
                    while (reader.ReadToFollowing("classe") && lclStop == false)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            bool lclStop1 = false;
                            while (reader.Read() && lclStop1 == false)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "TipoClasseArresto":
                                            {
                                                tipoClasseArresto = reader.ReadElementContentAsString();
                                                break;
                                            }

                                        case "classe":
                                            {
                                                lclStop1 = true;
                                                break;
                                            }
                                    }
                                }
                            }

                            lclStop = true;
                        }
                    }
                }
            }
            catch (SystemException errore)
            {
                m_Editor.WriteMessage("Errore lettura ClasseArresto file configurazione classi stradali!" + Convert.ToChar(10));
            }

            return tipoClasseArresto;
        }

        //legge accelerazione
        private double readAcceleration(string roadClass)
        {
            // Returns 0 when the class or its Acc element is not found or the file cannot be read.
            double acc = 0;
            try
            {
                // Opens classi_stradali.xml in AssemblyDirectory rather than
                // nomefile_classi_stradali, so it reads that file whatever calculation type is
                // active.
                using (var reader = new XmlTextReader(AssemblyDirectory +"\\classi_stradali.xml"))
                {
                    bool lclStop = false;
                    while (reader.ReadToFollowing("classe") && lclStop == false)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            bool lclStop1 = false;
                            while (reader.Read() && lclStop1 == false)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "Acc":
                                            {
                                                // Parses with the invariant culture, so "0.5" reads
                                                // as 0.5 on any locale. Setting lclStop1 ends the
                                                // scan at the first Acc found.
                                                acc = System.Convert.ToDouble(reader.ReadElementContentAsString(), System.Globalization.CultureInfo.InvariantCulture);
                                                lclStop1 = true;
                                                break;
                                            }

                                        case "classe":
                                            {
                                                lclStop1 = true;
                                                break;
                                            }
                                    }
                                }
                            }

                            lclStop = true;
                        }
                    }
                }
            }
            catch (SystemException errore)
            {
                // Unlike the other readers, a failure here shows a message box instead of writing
                // to the command line.
                System.Windows.Forms.MessageBox.Show("Errore lettura file configurazione classi stradali: dato accelerazione");
            }

            return acc;
        }

        //entry point del PlugIn
        [CommandMethod("DiagrammaVisibilita")]

        public void visibilityDiagramS()
     {
         // Each command only forwards a one-letter type. "S" selects the road class file and road
         // criteria name in visibilityDiagram.
         visibilityDiagram("S");
     }
    
       [CommandMethod("DiagrammaVisibilitaRampe")]
     
        public void visibilityDiagramR()
    {
        // "R" selects the ramp class file, whose name still holds the #N# placeholder until the
        // alignment's criteria decide between 1 and 2.
        visibilityDiagram("R");
    }
    
    [CommandMethod("DiagrammaVisibilitaCiclo")]
    
    public void visibilityDiagramC()
    {
        // "C" selects the cycle-path class file. visibilityDiagram then skips the visibility
        // calculations and draws with diagrammaVisCiclo.
        visibilityDiagram("C");
    }

    public void visibilityDiagram(string tipoCalcolo)
        {
            // initGlobal runs before the file names below are assigned, so the assignments made
            // here are the ones in force for the rest of the run.
            initGlobal();//inzializzia le variabili globali
            // A type other than "S", "R" or "C" leaves nomefile_classi_stradali and nomefile_DM as
            // initGlobal left them.
            if (tipoCalcolo == "S")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
                nomefile_DM = "IT_DM-STRADE_05.11.2001";
            }
            else if (tipoCalcolo == "R")
            {
                // The #N# placeholder is replaced later with "1" or "2" once the alignment's
                // criteria file shows the intersection type. Until then the path does not name a
                // real file.
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_rampe_Tipo#N#.xml";
                nomefile_DM = "IT_DM-INTERSEZIONI_2006_Tipo#N#";
            }
            else if (tipoCalcolo == "C")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_ciclabili.xml";
                nomefile_DM = "IT_DM-CICLABILI_30.11.1999";
            }

            // The style and visibility-parameter files are the same for every calculation type.
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            nomefile_parvis = AssemblyDirectory + "\\parvis.xml";
            // errore is cleared here so that the message shown at the end reflects only this run.
            errore = "";
            m_ProfiloVel = null;
            m_ProfiloAlt = null;


            // Both leggeStili and leggeParVis must succeed before any drawing work starts.
            // Otherwise control drops straight to the Regen and the final errore message.
            if (leggeStili() == true)
            {
                if (leggeParVis() == true)
                {
                    try
                    {
                        
                        var lclDoc = CivilApplication.ActiveDocument;
                        // All work below happens in one transaction that is committed only after
                        // the diagram has been drawn. Every early exit (no alignment, criteria
                        // mismatch, form not confirmed) leaves the using block without Commit, so
                        // the transaction is aborted when it is disposed.
                        using (Transaction Tx = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                        {
                            //controllo esistenza stili
                            if (this.CreateProfileStyle() == false)
                            {
                                m_Editor.WriteMessage("Stile profilo non esistente!" + Convert.ToChar(10));
                            }

                            ObjectId labelSetStyleId = ObjectId.Null;
                            // Looking up the label set by name serves as an existence test: the
                            // lookup throwing is what triggers Add in the catch.
                            try
                            {
                                var itemLabelSetStyle = m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles[this.PROFILE_LABELSET_VIS_NAME];
                            }
                            catch (SystemException err)
                            {
                                m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles.Add(this.PROFILE_LABELSET_VIS_NAME);
                            }

                            //recupera tracciati esistenti
                            var lclTracciati = lclDoc.GetAlignmentIds();

                            //determina lnome del tracciato da disegnare la visibilità
                            int id_alignment_valid = 0;
                            // alignmentFound first records whether any selection route produced an
                            // alignment. The route depends on how many alignments the drawing
                            // holds.
                            bool alignmentFound = false;
                            if (lclTracciati.Count == 0)
                            {
                                m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));
                                System.Windows.Forms.MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else if (lclTracciati.Count == 1)
                            {
                                // With exactly one alignment it is used directly, without asking
                                // the user.
                                this.m_Alignment = Tx.GetObject(lclTracciati[0], OpenMode.ForRead) as Alignment;
                                alignmentFound = true;
                            }
                            else
                            {
                                var fm = new AlignmentSelectionDialog();
                                fm.alignmentCombo.Items.Clear();
                                // The list from comboTracciati is bound with nome shown to the
                                // user and id as the value.
                                fm.alignmentCombo.DataSource = this.comboTracciati(Tx, lclTracciati);
                                fm.alignmentCombo.DisplayMember = "nome";
                                fm.alignmentCombo.ValueMember = "id";
                                // Giving the combo the form's BindingContext lets the bound list
                                // fill before the dialog is shown, which SelectedIndex = 0 needs.
                                fm.alignmentCombo.BindingContext = fm.BindingContext;
                                fm.alignmentCombo.SelectedIndex = 0;
                                fm.Text = "Diagramma di visibilità";
                                fm.tema = this.m_tema;

                                var ret = fm.Display();
                                if (ret == AlignmentSelectionDialog.status.OK)
                                {
                                    string valoreSelezionato = fm.alignmentName;
                                    foreach (ObjectId alignmentId in lclTracciati)
                                    {
                                        // The dialog's selection is matched by comparing strings
                                        // against each ObjectId.ToString(), so alignmentName must
                                        // hold an id in that same text form.
                                        if (alignmentId.ToString() == valoreSelezionato)
                                        {
                                            m_Alignment = Tx.GetObject(alignmentId, OpenMode.ForRead) as Alignment;
                                            alignmentFound = true;
                                            break;
                                        }
                                    }
                                }
                                else if (ret == AlignmentSelectionDialog.status.MANUAL)
                                {
                                    //selezione manuale
                                    var opts = new PromptEntityOptions("\nSelezionare tracciato:");
                                    opts.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                                    // Only Alignment entities are accepted, and false excludes
                                    // derived classes.
                                    opts.AddAllowedClass(typeof(Alignment), false); //utilizza AddAllowedClass a Filter
                                    PromptEntityResult res = m_Editor.GetEntity(opts);
                                    // If the prompt is cancelled or nothing is picked, the
                                    // ObjectId is null and alignmentFound stays false, so the
                                    // command ends without committing.
                                    if (!(res.ObjectId.IsNull))
                                    {
                                        var lclTracciato = res.ObjectId;
                                        this.m_Alignment = Tx.GetObject(lclTracciato, OpenMode.ForRead) as Alignment;
                                        alignmentFound = true;
                                    }
                                }
                            }

                            //if a tracciato selected
                            if (alignmentFound == true)
                            {
                                //richiama funzione di verifica contenuto dati di visibilità del tracciato
                                alignmentFound = false;
                                // alignmentFound is now reused to mean that the alignment's
                                // criteria file matches the expected design criteria.
                                string criteria = m_Alignment.CriteriaFileName;
                                // For roads and cycle paths, the criteria file name only has to
                                // contain nomefile_DM, ignoring case.
                                if (tipoCalcolo == "S" || tipoCalcolo == "C")
                                {
                                    //verifica corrispondenza con la normativa italiana DM strade
                                    if (criteria.Contains(nomefile_DM, StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        alignmentFound = true;
                                    }
                                }
                                else if (tipoCalcolo == "R")
                                {
                                    //verifica corrispondenza con la normativa italiana DM Intersezioni
                                    //verifica tipo 1 intersezione
                                    if (criteria.Contains(nomefile_DM.Replace("#N#", "1"), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        this.nomefile_classi_stradali = this.nomefile_classi_stradali.Replace("#N#", "1");
                                        alignmentFound = true;
                                    }//verifica tipo 2 intersezione
                                    else if (criteria.Contains(nomefile_DM.Replace("#N#", "2"), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        this.nomefile_classi_stradali = this.nomefile_classi_stradali.Replace("#N#", "2");
                                        alignmentFound = true;
                                    }
                                }

                                if (alignmentFound == true)
                                {
                                    
                                    //recupera roadClass da Civil3d
                                    string roadClass = this.ReadObjectXDATA();
                                    m_Editor.WriteMessage("Classe stradale " + roadClass + " associata al tracciato " + m_Alignment.Name + Convert.ToChar(10));

                                    //form di input
                                    var fm = new FormDiagrammaVisibilita();
                                    fm.tema = this.m_tema;
                                    fm.tipoCalcolo = tipoCalcolo;
                                    // For cycle paths the lane, overtaking, widening and motorway
                                    // options are disabled and the lane width is preset to 2.5.
                                    // For ramps only the lane and overtaking choices are disabled.
                                    if (tipoCalcolo == "C")
                                    {
                                        fm.rdCorsia.Enabled = false;
                                        fm.rdSorpasso.Enabled = false;
                                        fm.ckAllarg.Enabled = false;
                                        fm.rdAutostrada.Enabled = false;
                                        fm.txtLargCorsia.Text = "2.5";
                                        fm.btDiagramma.Enabled = false;
                                        fm.btProfAlt.Enabled = false;
                                    }
                                    else if (tipoCalcolo == "R")
                                    {
                                        fm.rdCorsia.Enabled = false;
                                        fm.rdSorpasso.Enabled = false;
                                    }

                                    // Processing continues only when the form's Display returns
                                    // DialogResult.None. Any other result ends the command without
                                    // Commit.
                                    if (fm.Display() == System.Windows.Forms.DialogResult.None)
                                    {
                                        //recupero dati da form di input
                                        string tipoDiagramma = fm.tipoDiagramma;
                                        // Ramps stop by the alignment's class, which is the one the ramp class file holds.
                                        string classeStrada = tipoCalcolo == "R" ? roadClass : fm.classeStrada;
                                        string nfAndata = fm.nfAndata;
                                        string nfRitorno = fm.nfRitorno;
                                        string corsia = fm.corsia;
                                        var lclCorsia = fm.largCorsia;
                                        this.m_ProfiloVel = fm.selVel;
                                        m_ProfiloAlt = fm.selAlt;
                                        System.Collections.Generic.List<GarvaVexClass.subDatiVis> lclDVAndata = null;
                                        System.Collections.Generic.List<GarvaVexClass.subDatiVis> lclDVRitorno = null;
                                        bool calcAllarg = fm.calcAllarg;
                                        string lclNFArresto = fm.nfArresto;

                                        // A non-empty stopping-report path is created or emptied
                                        // (append is false), so later writes start from an empty
                                        // file.
                                        if (lclNFArresto != "")
                                        {
                                            var lclStreamArresto = new System.IO.StreamWriter(lclNFArresto, false);
                                            lclStreamArresto.Close();
                                        }

                                        //controllo esistenza alignment label set
                                        try
                                        {
                                            // Same lookup-then-add existence test as for the
                                            // profile label set, here for the alignment style and
                                            // then the alignment label set.
                                            var x = m_CivilDoc.Styles.AlignmentStyles[this.ALIGNMENT_STYLE];
                                        }
                                        catch (SystemException err)
                                        {

                                            m_CivilDoc.Styles.AlignmentStyles.Add(this.ALIGNMENT_STYLE);
                                        }

                                        try
                                        {
                                            var x = m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[this.ALIGNMENT_LABELSET];
                                        }
                                        catch (SystemException err)
                                        {
                                            m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(this.ALIGNMENT_LABELSET);
                                        }
                                        settaAltezze();
                                        //recupero report da file
                                        if (nfAndata != "")
                                        {
                                            lclDVAndata = this.leggeReportVis(nfAndata);
                                        }
                                        if (nfRitorno != "")
                                        {
                                            lclDVRitorno = this.leggeReportVis(nfRitorno);
                                        }

                                        // Cycle paths skip every visibility calculation, so the
                                        // report data goes to diagrammaVisCiclo unchanged.
                                        if (tipoCalcolo != "C")
                                        {
                                            //filtra i pvi 
                                            var velPVIs = m_ProfiloVel.PVIs.ToList();
                                            // tipoDiagramma picks the calculation: "Arresto" uses
                                            // both the speed and height profiles plus the road
                                            // class, "Sorpasso" uses COEF_SORPASSO, and any other
                                            // value uses COEF_CAMBIOCORSIA.
                                            if (tipoDiagramma == "Arresto")
                                            {
                                                var altPVIs = m_ProfiloAlt.PVIs.ToList();
                                            }
                                            //recupera visibilità di andata e ritorno, calcolo reale
                                            if (tipoDiagramma == "Arresto")
                                            {
                                                if (lclNFArresto != "")
                                                {
                                                    var lclStreamArresto = new System.IO.StreamWriter(lclNFArresto, false);
                                                    lclStreamArresto.Close();
                                                }

                                                //recupero velocità arresto lungo tracciato, andata
                                                if (nfAndata != "")
                                                {
                                                    // The lists are passed by ref, so the calculation
                                                    // methods may update or replace the caller's report
                                                    // data in place. The forward and return directions
                                                    // have separate methods.
                                                    this.calcolaVisibilitaArresto(ref lclDVAndata, m_ProfiloVel, m_ProfiloAlt, classeStrada, lclNFArresto);
                                                }
                                                //recupero velocità arresto lungo tracciato, ritorno
                                                if (nfRitorno != "")
                                                {
                                                    this.calcolaVisibilitaArrestoRitorno(ref lclDVRitorno, m_ProfiloVel, m_ProfiloAlt, classeStrada, lclNFArresto);
                                                }
                                            }
                                            else if (tipoDiagramma == "Sorpasso")
                                            {
                                                //recupero velocità arresto lungo tracciato, andata
                                                if (nfAndata != "")
                                                {
                                                    this.calcolaVisibilita(ref lclDVAndata, m_ProfiloVel, this.COEF_SORPASSO);
                                                }
                                                //recupero velocità arresto lungo tracciato, ritorno
                                                if (nfRitorno != "")
                                                {
                                                    this.calcolaVisibilitaRitorno(ref lclDVRitorno, m_ProfiloVel, this.COEF_SORPASSO);
                                                }
                                            }
                                            else
                                            {
                                                //recupero velocità arresto lungo tracciato, andata
                                                if (nfAndata != "")
                                                {
                                                    this.calcolaVisibilita(ref lclDVAndata, m_ProfiloVel, this.COEF_CAMBIOCORSIA);
                                                }
                                                //recupero velocità arresto lungo tracciato, ritorno
                                                if (nfRitorno != "")
                                                {
                                                    this.calcolaVisibilitaRitorno(ref lclDVRitorno, m_ProfiloVel, this.COEF_CAMBIOCORSIA);
                                                }
                                            }
                                        }
                                        
                                        //crea diagramma di visibilità
                                        if (tipoCalcolo != "C")
                                        {
                                            // Drawing runs even when both report lists are null,
                                            // that is, when no report file was given.
                                            this.diagrammaVis(lclDVAndata, lclDVRitorno, tipoDiagramma, corsia, tipoCalcolo);
                                        }
                                        else
                                        {
                                            this.diagrammaVisCiclo(lclDVAndata, lclDVRitorno, tipoDiagramma, corsia);
                                        }
                                        // The two flags tell which directions had a report file. A
                                        // true result means a profile view already existed, which
                                        // is only reported.
                                        bool visibilityProfieViewFound = CreateVisibilityProfileView((nfAndata != ""), (nfRitorno != ""), tipoDiagramma, corsia, tipoCalcolo);
                                        if (visibilityProfieViewFound)
                                        {
                                            m_Editor.WriteMessage("Profilo esistente!" + Convert.ToChar(10));
                                        }

                                        if (calcAllarg == true)
                                        {
                                            // Widening is computed only when requested on the
                                            // form, from the same report lists and the lane width
                                            // entered there.
                                            this.calcolaAllargamento(lclDVAndata, lclDVRitorno, tipoDiagramma, corsia, lclCorsia);
                                        }

                                        Tx.Commit();
                                    } //end if dialog ok
                                } //end if tipo alignment
                                else
                                {
                                    // The message shows the expected criteria name. For ramps this
                                    // still contains the #N# placeholder, since neither type
                                    // matched.
                                    m_Editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML" + Convert.ToChar(10));
                                    System.Windows.Forms.MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML", "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            } //end if alignment found
                        }//End using Transcation
                    }
                    catch (SystemException erre)
                    {
                        // Any SystemException inside the transaction is only written to the
                        // command line. The transaction is then disposed without Commit.
                        m_Editor.WriteMessage("ERRORE: " + erre.Message + Convert.ToChar(10));
                    }
                } //end if leggi parvis
            } // end leggi stili
            // The regen runs on every path, including failures and cancellations, so the display
            // reflects whatever state the drawing is left in.
            m_Editor.Regen();

            // errore was cleared at the start, so a non-empty value here was set during this run.
            if (errore != "")
            {
                System.Windows.Forms.MessageBox.Show(errore, "Diagramma Visibilità", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }//end method
        
    }// End Class

}// End Namespace
