/*
 * Runs the DiagrammaVelocita command in Civil 3D. It picks one alignment, checks that its criteria
 * file is the required one, asks for a road class and drawing options, and stores the class on the
 * alignment. It then makes sure the needed styles exist, resets existing profile views, builds the
 * diagrams and stacks new profile views upward from the origin, all inside one transaction that is
 * committed only at the end. calcolaVpMax, calcolaVP_RF and calcolaVP read the road-class XML
 * named by nomefile_classi_stradali, so the command sets that path first. calcolaVP_RF and
 * calcolaVP turn a curve radius into a speed and report an under-minimum radius through the shared
 * errore field, which the command shows once when it finishes; calcolaVP refines its speed by
 * repeated friction lookups through leggeFT.
 */
using System;
using GarvaVex;
using System.Xml;
using System.Windows.Forms;
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Settings;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        #region Funzioni di inizializzazione

        /// <summary>
        /// Comando di tracciatura diagrammi
        /// </summary>
        [CommandMethod("DiagrammaVelocita")]
        public void speedDiagram()
        {
            initGlobal();

            // Both configuration files are looked up next to the plug-in assembly.
            // nomefile_classi_stradali is also handed to the road-class dialog and read by the
            // speed helpers, so it has to be set before any of them run.
            nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
            nomefile_stili = AssemblyDirectory + "\\stili.xml";

            // errore is cleared here because the helpers only overwrite it. Whatever is left at
            // the end of the command is the last radius error of this run, shown in one message
            // box.
            errore = "";

            // When the styles file cannot be read, everything up to the regeneration is skipped
            // and no transaction is started.
            if (leggeStili())
            {
                try
                {
                    CivilDocument civilDoc = CivilApplication.ActiveDocument;
                    // Every GetObject below goes through this one transaction, and settaAltezze
                    // reaches it as the top transaction. Work done through it is kept only if the
                    // Commit near the end runs; leaving the using block any other way disposes it
                    // uncommitted, which AutoCAD treats as an abort.
                    using (Transaction trans = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        // A false result only prints a notice, and the command carries on.
                        if (!CreateProfileStyle())
                        {
                            // stile non esiste, utilizza quello di default
                            m_Editor.WriteMessage("Stile profilo non esistente!" + (Convert.ToChar(10)).ToString());
                        }

                        // verifica stile di annotazione profili
                        ObjectId profileLabelSetStyleId = ObjectId.Null;
                        try
                        {
                            // The style collection indexer throws when the name is missing, so the
                            // catch acts as the not-found branch: it adds a label set style under
                            // PROFILE_LABELSET_NAME and the command continues.
                            profileLabelSetStyleId = m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles[PROFILE_LABELSET_NAME];
                        }
                        catch (System.SystemException)
                        {
                            /* il controllo serve ad evitare il crash del programma.
						     in caso di errore viene creato uno stile generico */
                            m_CivilDoc.Styles.LabelSetStyles.ProfileLabelSetStyles.Add(PROFILE_LABELSET_NAME);
                        }

                        // lettura del tracciato
                        ObjectIdCollection ids = civilDoc.GetAlignmentIds();
                        // selezione gates all remaining work. It turns true only when an alignment
                        // has actually been opened.
                        bool selezione = false;

                        if (ids.Count == 0)
                        {
                            // With no alignments, the notice goes both to the command line and to
                            // a message box, and selezione stays false, so nothing else happens
                            // inside the transaction.
                            m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + (Convert.ToChar(10)).ToString());
                            MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else if (ids.Count == 1)
                        {
                            // se ho un solo tracciato lo seleziono facilmente
                            m_Alignment = trans.GetObject(ids[0], OpenMode.ForWrite) as Alignment;
                            selezione = true;
                        }
                        else
                        {
                            // creo la window dialog per la selezione
                            AlignmentSelectionDialog windialog = new AlignmentSelectionDialog();

                            windialog.alignmentCombo.Items.Clear();
                            // The combo lists what comboTracciati builds from the alignment ids,
                            // showing each item's nome and using its id as the value.
                            windialog.alignmentCombo.DataSource = comboTracciati(trans, ids);
                            windialog.alignmentCombo.DisplayMember = "nome";
                            windialog.alignmentCombo.ValueMember = "id";
                            windialog.alignmentCombo.BindingContext = windialog.BindingContext;
                            // This branch runs only with two or more alignments, so index 0 always
                            // exists.
                            windialog.alignmentCombo.SelectedIndex = 0;
                            windialog.Text = "Diagramma di velocità";

                            // display the dialog
                            AlignmentSelectionDialog.status result = windialog.Display();
                            // Any dialog result other than OK or MANUAL leaves selezione false, so
                            // the command ends without changes.
                            if (result == AlignmentSelectionDialog.status.OK)
                            {
                                string dropdownSelection = windialog.alignmentName;
                                foreach (ObjectId tracciato in ids)
                                {
                                    // The match is textual: an alignment is chosen only when
                                    // alignmentName equals the ObjectId's ToString() text. If none
                                    // matches, selezione stays false and the command ends quietly.
                                    if (tracciato.ToString() == dropdownSelection)
                                    {
                                        m_Alignment = trans.GetObject(tracciato, OpenMode.ForWrite) as Alignment;
                                        selezione = true;
                                        break;
                                    }
                                }
                            }
                            else if (result == AlignmentSelectionDialog.status.MANUAL)
                            {
                                // manual track selection
                                PromptEntityOptions peo = new PromptEntityOptions("\nSelezionare tracciato:");
                                // AutoCAD requires the reject message to be set before
                                // AddAllowedClass is called.
                                peo.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                                // Passing false for the exact-match argument also accepts classes
                                // derived from Alignment.
                                peo.AddAllowedClass(typeof(Alignment), false);

                                PromptEntityResult per = m_Editor.GetEntity(peo);
                                // A cancelled or failed pick returns a null ObjectId, which leaves
                                // selezione false.
                                if (!per.ObjectId.IsNull)
                                {
                                    ObjectId selectedTrack = per.ObjectId;

                                    m_Alignment = trans.GetObject(selectedTrack, OpenMode.ForWrite) as Alignment;
                                    selezione = true;
                                }
                            }
                        }

                        // avviso per molti dati (in particolare su singoli tratti di definizione)
                        if (selezione == true && m_Alignment.Length > 15000)
                        {
                            // Alignments longer than 15000 drawing units ask for confirmation, and
                            // any answer other than OK clears selezione. For example, a length of
                            // 20000 followed by Cancel ends the command with nothing built.
                            DialogResult selscelta = Prompt.ShowDialog("Il tracciato è composto da un grande numero di entità per cui il processo potrà richiedere molto tempo: procedere comunque?", "Attenzione!");
                            if (selscelta != DialogResult.OK)
                            {
                                selezione = false;
                            }
                        }

                        // Past this point m_Alignment is open for write. The next check requires
                        // its criteria file name to contain the marker text, compared after
                        // upper-casing so letter case does not matter.
                        if (selezione == true)
                        {
                            // lettura file parametri
                            if (m_Alignment.CriteriaFileName.ToUpper().Contains("IT_DM-STRADE_05.11.2001"))
                            {
                                // The returned text is used as a combo value below. An empty
                                // string selects the first class; anything else selects the item
                                // whose nome matches.
                                string roadclass = ReadObjectXDATA();

                                // apre window dialog per selezione parametri
                                FormDiagrammaVelocita windialog = new FormDiagrammaVelocita();
                                // The dialog gets the same classes file path that the speed
                                // helpers read.
                                windialog.nomefile_classi_stradali = nomefile_classi_stradali;

                                //Bind the Combobox
                                windialog.roadclassCombo.Items.Clear();
                                windialog.roadclassCombo.DataSource = comboClassi();
                                windialog.roadclassCombo.DisplayMember = "descrizione";
                                // Items show their descrizione, but SelectedValue works on nome,
                                // so a stored road class has to be a nome value to be preselected.
                                windialog.roadclassCombo.ValueMember = "nome";
                                // Set the BindingContext property of the ComboBox. This will ensure that SelectedValue will not be null.
                                windialog.roadclassCombo.BindingContext = windialog.BindingContext;
                                if (roadclass == "")
                                {
                                    windialog.roadclassCombo.SelectedIndex = 0;
                                }
                                else
                                {
                                    windialog.roadclassCombo.SelectedValue = roadclass;
                                }
                                windialog.sepdec = m_sepdec;

                                // display the dialog
                                if (windialog.Display() == FormDiagrammaVelocita.status.OK)
                                {
                                    // The dialog's choices are copied into class fields so that
                                    // steps after the dialog closes can use them.
                                    ROAD_CLASS = windialog.roadClass;
                                    ACCELERATION = windialog.acceleration;
                                    RECALCULATEDS = windialog.recalcDesignSpeed;

                                    // scrittura classe stradale in tracciato
                                    if (WriteObjectXDATA(ROAD_CLASS))
                                    {
                                        // A false result from WriteObjectXDATA only skips this
                                        // notice; the diagrams are still built.
                                        m_Editor.WriteMessage("Classe stradale " + ROAD_CLASS + " associata al tracciato " + m_Alignment.Name + (Convert.ToChar(10)).ToString());
                                    }

                                    // individua stili in base a classe
                                    // verifica stile di annotazione tracciati 
                                    try
                                    {
                                        // As with the profile label set, a missing style is
                                        // detected by the indexer throwing. tmp exists only to
                                        // force the lookup.
                                        ObjectId tmp = m_CivilDoc.Styles.AlignmentStyles[ALIGNMENT_STYLE];
                                    }
                                    catch (System.SystemException)
                                    {
                                        /* il controllo serve ad evitare il crash del programma.
								           in caso di errore viene creato uno stile generico */
                                        m_CivilDoc.Styles.AlignmentStyles.Add(ALIGNMENT_STYLE);
                                    }

                                    // verifica stile di annotazione tracciati
                                    try
                                    {
                                        // This is the same lookup-or-add pattern, applied to the
                                        // alignment label set named by ALIGNMENT_LABELSET.
                                        ObjectId tmp = m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles[ALIGNMENT_LABELSET];
                                    }
                                    catch (System.SystemException)
                                    {
                                        /* il controllo serve ad evitare il crash del programma.
								           in caso di errore viene creato uno stile generico */
                                        m_CivilDoc.Styles.LabelSetStyles.AlignmentLabelSetStyles.Add(ALIGNMENT_LABELSET);
                                    }

                                    // a questo punto modifico l'altezza dei profili esistenti allo stato iniziale
                                    settaAltezze();
                                    // The three display flags are read after settaAltezze. Each
                                    // one decides both whether its diagram is computed and whether
                                    // its profile view is placed.
                                    bool showVel = windialog.showVel;
                                    bool showVp = windialog.showVp;
                                    bool showRadius = windialog.showRadius;

                                    // A questo punto procedo a creare i diagrammi: raggi - velocità
                                    if (showVp | showRadius)
                                    {
                                        // One call covers both the Vp and radius diagrams, so it
                                        // runs when either is wanted.
                                        diagrammaVpRaggi();
                                    }

                                    if (showVel)
                                    {
                                        diagrammaVel();
                                    }
                                    // Fine diagrammi

                                    // parametri orizzontali
                                    double delta_v = 0.0;
                                    // These fixed values size the vertical gap between stacked
                                    // views. delta_v is recomputed each time it is used.
                                    double scala_verticale = 10.0;
                                    double scala_orizzontale = 3.0;
                                    double distanza_tavole = 100.0;
                                    double rapp_altezze = 1.5;

                                    // inserisco i profili
                                    m_position = new Point3d(0, 0, 0);

                                    if (showRadius)
                                    {
                                        if (!CreateProfileView("_Radius"))
                                        {
                                            // A false return only prints that the profile already
                                            // exists; placement continues with the next view.
                                            m_Editor.WriteMessage("Profilo esistente!" + (Convert.ToChar(10)).ToString());
                                        }
                                    }

                                    // calcola delta_v
                                    if ((m_position.X != 0 || m_position.Y != 0) || m_position.Z != 0)
                                    {
                                        // The gap is the radius profile's padded elevation range,
                                        // scaled, plus a fixed spacing. For example, ElevationMax
                                        // 80 and ElevationMin 0 give 10*(80+20) - (0-20)*1.5 + 100
                                        // = 1000 + 30 + 100 = 1130, which is added to Y.
                                        delta_v = (scala_verticale * (m_RadiusProfile.ElevationMax + 20) - (m_RadiusProfile.ElevationMin - 20) * rapp_altezze + distanza_tavole);
                                        m_position = new Point3d(m_position.X, m_position.Y + delta_v, 0);
                                    }

                                    if (showVp)
                                    {
                                        if (!CreateProfileView("_Vp"))
                                        {
                                            m_Editor.WriteMessage("Profilo esistente!" + (Convert.ToChar(10)).ToString());
                                        }
                                    }
                                    // calcola delta_v
                                    if ((m_position.X != 0 || m_position.Y != 0) || m_position.Z != 0)
                                    {
                                        // This uses the same spacing with factor 3 and the Vp
                                        // profile's range. For example, ElevationMax 100 and
                                        // ElevationMin 40 give 3*120 - 20*1.5 + 100 = 360 - 30 +
                                        // 100 = 430.
                                        delta_v = (scala_orizzontale * (m_VpProfile.ElevationMax + 20) - (m_VpProfile.ElevationMin - 20) * rapp_altezze + distanza_tavole);
                                        m_position = new Point3d(m_position.X, m_position.Y + delta_v, 0);
                                    }

                                    if (showVel)
                                    {
                                        // The speed view goes last, at the position reached after
                                        // the shifts above.
                                        if (!CreateProfileView("_Speed"))
                                        {
                                            m_Editor.WriteMessage("Profilo esistente!" + (Convert.ToChar(10)).ToString());
                                        }
                                    }

                                    // Commit is reached only when the road-class dialog returns
                                    // OK. Every other path leaves the using block with nothing
                                    // committed.
                                    trans.Commit();
                                }
                            }
                            else
                            {
                                // An alignment without the required criteria file gets this error
                                // on the command line and in a message box, and no diagrams are
                                // built.
                                m_Editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML" + (Convert.ToChar(10)).ToString());
                                MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                }
                catch (System.SystemException ex)
                {
                    // Any SystemException raised inside the try lands here. It ends the command
                    // with its message and leaves the transaction uncommitted.
                    m_Editor.WriteMessage("ERRORE: " + ex.Message + (Convert.ToChar(10)).ToString());
                }
            }

            // The regeneration runs on every path, including when the styles file failed to load.
            m_Editor.Regen();

            if (errore != "")
            {
                // errore holds only the last message written to it during this run, such as a
                // radius error from calcolaVP_RF or calcolaVP.
                System.Windows.Forms.MessageBox.Show(errore, "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        #endregion

        #region Funzioni modulistica

        /// <summary>
        /// Calcola la velocità massima di progetto
        /// </summary>
        /// <param name="roadClass">classe normativa</param>
        /// <param name="recalculateSpeed">ricalcolo velocità</param>
        /// <param name="V1">velocità tratto precedente</param>
        /// <param name="V2">velocità tratto corrente</param>
        /// <returns>velocità calcolata</returns>
        public double calcolaVpMax(string roadClass, bool recalculateSpeed, double V1, double V2)
        {
            // preimpostazione dell'approccio VpMax
            double VpMax = 0.0;

            // calcola vpmax come massimo da i da normativa
            if (recalculateSpeed)
            {
                // With recalculateSpeed set, VpMax comes from the classes file; otherwise it is
                // simply the larger of the two neighbouring speeds.
                try
                {
                    using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
                    {
                        // A null resolver stops the reader from fetching external resources the
                        // file might reference.
                        reader.XmlResolver = null;

                        // cerca la classe nella lista
                        bool esisteClasse = false;
                        // Each classe element is visited in document order and matched on its
                        // descrizione attribute, so roadClass must carry that text. With no match,
                        // VpMax stays 0.
                        while (reader.ReadToFollowing("classe") && !esisteClasse)
                        {
                            if (reader.GetAttribute("descrizione") == roadClass)
                            {
                                // dopo aver trovato la situazione, carica i parametri per categoria
                                // a seconda della tipologia carica i parametri di velocità
                                bool esci = false;
                                // The scan walks forward from the matched classe and stops at its
                                // VpMax or at the next classe start, so a class without VpMax
                                // never takes the next class's value.
                                while (reader.Read() && !esci)
                                {
                                    if (reader.NodeType == XmlNodeType.Element)
                                    {
                                        switch (reader.Name)
                                        {
                                            case "VpMax":
                                                VpMax = reader.ReadElementContentAsDouble();
                                                esci = true;
                                                break;
                                            case "classe":
                                                // se proprio non lo trova deve uscire dalla lettura per evitare un loop senza fine
                                                esci = true;
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }

                                // The flag ends the outer loop after the first matching class.
                                esisteClasse = true;
                            }
                        }
                    }
                }
                catch (System.SystemException)
                {
                    m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + (Convert.ToChar(10)).ToString());
                    // A read or parse failure returns 0 rather than a partial result.
                    VpMax = 0.0;
                }
            }
            else
            {
                // For example, V1 = 60 and V2 = 80 give 80.
                VpMax = Math.Max(V1, V2);
            }

            return VpMax;
        }

        /// <summary>
        /// Calcola la velocità di progetto sia in base alla stazione che in caso di ricalcolo
        /// </summary>
        /// <param name="myStation">stazione v.p.</param>
        /// <returns>velocità di progetto</returns>
        public double calcolaDesignSpeed(double myStation)
        {
            // Finds the design speed in force at myStation. Consecutive DesignSpeeds entries are
            // treated as half-open ranges [start, next start), and stations are rounded to
            // decimalPosition places before comparing, so values equal at that precision count as
            // the same station.
            double designSpeed = 0;
            for (int i = 0; i < m_Alignment.DesignSpeeds.Count - 1; i++)
            {
                // Take stations 0, 500 and 1200 carrying 60, 80 and 100. Station 700 falls in
                // [500, 1200) and gives 80, and station 500 itself also counts as inside that
                // range.
                if (Math.Round(m_Alignment.DesignSpeeds[i].Station, decimalPosition) <= Math.Round(myStation, decimalPosition) && Math.Round(m_Alignment.DesignSpeeds[i + 1].Station, decimalPosition) > Math.Round(myStation, decimalPosition))
                {
                    designSpeed = m_Alignment.DesignSpeeds[i].Value;
                }
            }
            // No range matches at or past the last entry's station, so the last value applies; in
            // the example above, station 1300 gives 100. Indexing the last entry needs at least
            // one design speed on the alignment.
            if (designSpeed == 0)
            {
                // se non si è in un range allora è nell'ultimo tratto
                designSpeed = m_Alignment.DesignSpeeds[m_Alignment.DesignSpeeds.Count - 1].Value;
            }

            return designSpeed;
        }

        /// <summary>
        /// Calcola i livelli di velocità e di Fattore di Attrito in base all'acquisizione da xml
        /// </summary>
        /// <param name="Radius">raggio di curvatura</param>
        /// <param name="roadClass">classe normativa</param>
        /// <returns>velocità calcolata</returns>
        public double calcolaVP_RF(double Radius, string roadClass)
        {
            // vel restituita
            double Vel = 0.0;
            // coefficiente di aderenza
            double f = 0.0;
            // intervallo raggi per decelerazione
            double RMin = 0.0;

            // parametri di velocità e d'attrito
            double VpMin = 0.0;
            // Turns a curve radius into a speed for roadClass. It first reads the class limits and
            // the radius-to-friction table from the classes file, then picks f from the table.
            // Inside the curve range it applies Vel = sqrt((QMax/100 + f) * Radius * 127.098),
            // uses VpMax for straights and large radii, and returns 0 below the minimum radius.
            double VpMax = 0.0;
            double VpMax25 = 0.0;
            double RMin20 = 0.0;
            double RMax = 0.0;
            double RMax25p = 0.0;
            double QMin = 0.0;
            double QMax = 0.0;

            // elenco valori di rf
            List<raggio> rflist = new List<raggio>();


            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
                {
                    reader.XmlResolver = null;

                    // cerca la classe nella lista
                    bool esisteClasse = false;
                    // The class lookup works as in calcolaVpMax: it takes the first classe whose
                    // descrizione equals roadClass and reads forward until the next classe start.
                    while (reader.ReadToFollowing("classe") && !esisteClasse)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            // dopo aver trovato la situazione, carica i parametri per categoria
                            // a seconda della tipologia carica i parametri di velocità
                            bool esci = false;
                            while (reader.Read() && !esci)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "VpMin":
                                            VpMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax":
                                            VpMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax25":
                                            VpMax25 = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMin":
                                            // The RMin element fills RMin20, the lower radius
                                            // bound. The local RMin is a separate value derived
                                            // further down.
                                            RMin20 = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax":
                                            RMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax25":
                                            RMax25p = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMin":
                                            QMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMax":
                                            QMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "rf":
                                            // r -> f
                                            bool risorta = false;
                                            // The rf table is read as valore entries in file
                                            // order, each giving a nome attribute, an r and an f,
                                            // with r expected before f because ReadToFollowing
                                            // only searches forward. The first element that is not
                                            // valore ends the table; if that element is the next
                                            // classe, it also ends the whole class scan.
                                            while (reader.Read() && !risorta)
                                            {
                                                if (reader.NodeType == XmlNodeType.Element)
                                                {
                                                    if (reader.Name == "valore")
                                                    {
                                                        raggio valore;
                                                        valore.num = reader.GetAttribute("nome");
                                                        // leggo parametro
                                                        reader.ReadToFollowing("r");
                                                        valore.r = reader.ReadElementContentAsDouble();
                                                        reader.ReadToFollowing("f");
                                                        valore.f = reader.ReadElementContentAsDouble();
                                                        // rflist keeps file order, which the lookup below
                                                        // relies on.
                                                        rflist.Add(valore);
                                                    }
                                                    else if (reader.Name == "classe")
                                                    {
                                                        // esce sia dal ciclo del Read che dal ciclo del ReadtoFollowing
                                                        risorta = true;
                                                        esci = true;
                                                    }
                                                    else
                                                    {
                                                        risorta = true;
                                                    }
                                                }
                                            }
                                            break;
                                        case "classe":
                                            // se proprio non lo trova deve uscire dalla lettura per evitare un loop senza fine
                                            esci = true;
                                            break;
                                        default:
                                            break;
                                    }
                                }
                            }

                            esisteClasse = true;
                        }
                    }
                }
            }
            catch (System.SystemException)
            {
                // If no class matched, every parameter stays 0 and rflist stays empty, so the code
                // below returns 0 for any radius. A read error instead leaves whatever was read
                // before it.
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + (Convert.ToChar(10)).ToString());
            }

            // calcolo della velocità massima e del fattore di attrito
            if (Radius == 0)
            {
                // A radius of 0 is treated as a straight and gets the class maximum.
                Vel = VpMax;
            }
            else
            {
                if (Radius < RMin20)
                {
                    // ATTENZIONE: i dati non rientrano nel campo di riferimento
                    Vel = 0;
                    // errore keeps only the latest such message for the end of the command. Vel
                    // stays 0 because neither branch at the end of the method applies to a radius
                    // under RMin20.
                    errore = "Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + RMin20.ToString() + "), velocità = 0\n";

                    // output su buffer
                    m_Editor.WriteMessage("Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + RMin20.ToString() + "), velocità = 0!" + (Convert.ToChar(10)).ToString());
                }
                else
                {
                    // f comes from the first table entry whose r exceeds Radius, or from the last
                    // entry when none does. With r 100, 200, 400 and f 0.20, 0.15, 0.10, Radius
                    // 150 takes 0.15 and Radius 500 takes 0.10.
                    int elementoc = 1;
                    foreach (raggio valore in rflist)
                    {
                        if (Radius < valore.r || elementoc == rflist.Count)
                        {
                            f = valore.f;
                            break;
                        }
                        else
                        {
                            elementoc++;
                        }
                    }
                }


                // calcolo DeltaColtoScende
                if (Radius <= RMax)
                {
                    // RMin is QMax up to RMax and QMin beyond RMax25p. In between, it is
                    // interpolated on a log scale in both radius and value.
                    RMin = QMax;
                }
                else
                {
                    if (Radius <= RMax25p)
                    {
                        // For example, QMax 7, QMin 2.5, RMax 400, RMax25p 1000 and Radius 632.5
                        // (close to the geometric mean of 400 and 1000) give 100*sqrt(0.07*0.025),
                        // about 4.18. At the ends, the formula gives 7 at 400 and 2.5 at 1000.
                        RMin = 100 * Math.Pow(10, Math.Log10(QMin / 100) + (Math.Log10(QMax / 100) - Math.Log10(QMin / 100)) * (Math.Log10(RMax25p) - Math.Log10(Radius)) / (Math.Log10(RMax25p) - Math.Log10(RMax)));
                    }
                    else
                    {
                        RMin = QMin;
                    }
                }

                // restituzione veloicità di progetto            
                if (Radius < RMax && Radius >= RMin20)
                {
                    // For example, QMax 7, f 0.15 and Radius 150 give sqrt(0.22*150*127.098) =
                    // sqrt(4194.2), about 64.8.
                    Vel = Math.Sqrt((QMax / 100 + f) * (Radius * 127.098));
                }
                else
                {
                    if (Radius >= RMax)
                    {
                        // From RMax upward, the speed is the class VpMax whatever the table says.
                        Vel = VpMax;
                    }
                    else
                    {
                        // ATTENZIONE
                    }
                }
            }

            return Vel;
        }

        /// <summary>
        /// Calcola i livelli di velocità e di Fattore di Attrito in base all'acquisizione da xml
        /// </summary>
        /// <param name="Radius">raggio di curvatura</param>
        /// <param name="roadClass">classe normativa</param>
        /// <returns>velocità calcolata</returns>
        public double calcolaVP(double Radius, string roadClass)
        {
            // vel restituita
            double Vel = 0.0;
            // ricerca della R superiore
            double Ri = 0.0;
            // Works like calcolaVP_RF, but friction depends on speed. It reads a radius-to-speed
            // table and a speed-to-friction table. For radii from RMin20 up to RMax, it solves Vel
            // = sqrt((QMax/100 + ft(Vel)) * Radius * 127) by repeating the friction lookup until
            // the speed settles.
            double Vi = 0.0;
            double Rs = 0.0;
            double Vs = 0.0;
            // intervallo raggi per decelerazione
            double RMin = 0.0;

            // parametri di velocità e d'attrito
            double VpMin = 0.0;
            double VpMax = 0.0;
            double VpMax25 = 0.0;
            double RMin20 = 0.0;
            double RMax = 0.0;
            double RMax25p = 0.0;
            double QMin = 0.0;
            double QMax = 0.0;

            // elenco valori di rf
            List<raggio> rvlist = new List<raggio>();
            // ftlist holds (ft, v) pairs in file order. leggeFT interpolates between neighbours
            // when the entries run from high to low v.
            List<ftv> ftlist = new List<ftv>();

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
                {
                    reader.XmlResolver = null;

                    // cerca la classe nella lista
                    bool esisteClasse = false;
                    while (reader.ReadToFollowing("classe") && !esisteClasse)
                    {
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            // dopo aver trovato la situazione, carica i parametri per categoria
                            // a seconda della tipologia carica i parametri di velocità
                            bool esci = false;
                            while (reader.Read() && !esci)
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        case "VpMin":
                                            VpMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax":
                                            VpMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax25":
                                            VpMax25 = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMin":
                                            // As in calcolaVP_RF, the RMin element fills RMin20,
                                            // not the local RMin.
                                            RMin20 = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax":
                                            RMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax25":
                                            RMax25p = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMin":
                                            QMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMax":
                                            QMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "rv":
                                            // r -> v
                                            bool risorta = false;
                                            // The rv table is read until its own end tag, so an
                                            // element inside it other than valore is skipped
                                            // rather than ending the table.
                                            while (reader.Read() && !risorta)
                                            {
                                                if (reader.NodeType == XmlNodeType.Element)
                                                {
                                                    if (reader.Name == "valore")
                                                    {
                                                        raggio valore;
                                                        valore.num = reader.GetAttribute("nome");
                                                        // leggo parametro
                                                        reader.ReadToFollowing("r");
                                                        valore.r = reader.ReadElementContentAsDouble();
                                                        reader.ReadToFollowing("v");
                                                        // The speed read from v is stored in the f field, so
                                                        // raggio here holds radius-speed pairs.
                                                        valore.f = reader.ReadElementContentAsDouble();
                                                        rvlist.Add(valore);
                                                    }

                                                }
                                                else if (reader.NodeType == XmlNodeType.EndElement)
                                                {
                                                    // uscita dal ciclo
                                                    if (reader.Name == "rv")
                                                        risorta = true;
                                                }
                                            }
                                            break;
                                        case "ftv":
                                            // v -> ftmax
                                            bool risortaft = false;
                                            // The ftv table ends at the first element that is not
                                            // valore, and a following classe also ends the class
                                            // scan, as in calcolaVP_RF.
                                            while (reader.Read() && !risortaft)
                                            {
                                                if (reader.NodeType == XmlNodeType.Element)
                                                {
                                                    if (reader.Name == "valore")
                                                    {
                                                        ftv valore;
                                                        valore.num = reader.GetAttribute("nome");
                                                        // leggo parametro
                                                        reader.ReadToFollowing("ft");
                                                        // Within each valore, ft is expected before v, since
                                                        // ReadToFollowing only searches forward.
                                                        valore.ft = reader.ReadElementContentAsDouble();
                                                        reader.ReadToFollowing("v");
                                                        valore.v = reader.ReadElementContentAsDouble();
                                                        ftlist.Add(valore);
                                                    }
                                                    else if (reader.Name == "classe")
                                                    {
                                                        // esce sia dal ciclo del Read che dal ciclo del ReadtoFollowing
                                                        risortaft = true;
                                                        esci = true;
                                                    }
                                                    else
                                                    {
                                                        risortaft = true;
                                                    }
                                                }
                                            }
                                            break;
                                        case "classe":
                                            // se proprio non lo trova deve uscire dalla lettura per evitare un loop senza fine
                                            esci = true;
                                            break;
                                        default:
                                            break;
                                    }
                                }
                            }

                            esisteClasse = true;
                        }
                    }
                }
            }
            catch (System.SystemException)
            {
                // As in calcolaVP_RF, an unmatched class leaves every parameter at 0, and the
                // result is 0 for any radius.
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + (Convert.ToChar(10)).ToString());
            }

            // calcolo della velocità massima e del fattore di attrito
            if (Radius == 0)
            {
                Vel = VpMax;
            }
            else
            {
                if (Radius < RMin20)
                {
                    // ATTENZIONE: i dati non rientrano nel campo di riferimento
                    Vel = 0;
                    errore = "Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + RMin20.ToString() + "), velocità = 0\n";

                    // output su buffer
                    m_Editor.WriteMessage("Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + RMin20.ToString() + "), velocità = 0!" + (Convert.ToChar(10)).ToString());
                }
                else
                {
                    // Rs and Vs end up as the first entry whose radius exceeds Radius, or the last
                    // entry. Ri and Vi hold the entry just before it, or stay 0 when that is the
                    // first entry. With radii 100, 200 and 400, Radius 250 gives Ri 200 and Rs
                    // 400.
                    int elementoc = 1;
                    foreach (raggio valore in rvlist)
                    {
                        if (Radius < valore.r || elementoc == rvlist.Count)
                        {
                            Rs = valore.r;
                            Vs = valore.f;
                            break;
                        }
                        else
                        {
                            Ri = valore.r;
                            Vi = valore.f;
                            elementoc++;
                        }
                    }
                }

                // calcolo DeltaColtoScende
                if (Radius <= RMax)
                {
                    // This is the same log-scale interpolation of RMin as in calcolaVP_RF.
                    RMin = QMax;
                }
                else
                {
                    if (Radius <= RMax25p)
                    {
                        RMin = 100 * Math.Pow(10, Math.Log10(QMin / 100) + (Math.Log10(QMax / 100) - Math.Log10(QMin / 100)) * (Math.Log10(RMax25p) - Math.Log10(Radius)) / (Math.Log10(RMax25p) - Math.Log10(RMax)));
                    }
                    else
                    {
                        RMin = QMin;
                    }
                }

                // restituzione veloicità di progetto            
                if (Radius < RMax && Radius >= RMin20)
                {
                    // calcolo di f "provvisorio"
                    double dFt = leggeFT(VpMax, ftlist);

                    // calcolo primo valore di velocità
                    Vel = Math.Sqrt((QMax / 100 + dFt) * (Radius * 127));

                    // ciclo se non raggiunge la convergenza (differenza di 0.1 kmh)
                    double delta_vel = 0;
                    // The first estimate uses ft read at VpMax. The VpMin floor applies only to
                    // this estimate; later passes can fall below it again.
                    if (Vel < VpMin) Vel = VpMin;
                    // The loop repeats until two passes differ by 0.1 or less, and because
                    // delta_vel starts at 0, any first estimate above 0.1 gets at least one pass.
                    // With QMax 7, Radius 150, VpMin under 58, and ft 0.11, 0.13, 0.17, 0.21 at v
                    // 100, 80, 60, 40, the speed goes 58.56, 68.02, 65.32, 66.10 and settles near
                    // 65.9.
                    while (Math.Abs(Vel - delta_vel) > 0.1)
                    {
                        // ricalcolo delta vel
                        delta_vel = Vel;

                        // calcolo f
                        dFt = leggeFT(Vel, ftlist);

                        // calcolo primo valore di velocità
                        Vel = Math.Sqrt((QMax / 100 + dFt) * (Radius * 127));
                    }
                }
                else
                {
                    if (Radius >= RMax)
                    {
                        // As in calcolaVP_RF, VpMax applies from RMax upward.
                        Vel = VpMax;
                    }
                    else
                    {
                        // ATTENZIONE
                    }
                }
            }

            return Vel;
        }

        /// <summary>
        /// Legge una lista restituendo la variabile corrispondente
        /// </summary>
        /// <param name="vel">valore da cercare</param>
        /// <param name="ftmax">lista contenente i risultati</param>
        /// <returns>valore trovato o interpolato</returns>
        public double leggeFT(double vel, List<ftv> ftmax)
        {
            // Returns ft for speed vel from the table. An exact v match returns its ft directly;
            // otherwise the rule in the comment below applies.
            double risultato = 0.0;

            // When entries run from high to low v, the first v below vel and the entry before it
            // bracket vel, and the formula is a straight-line interpolation between them. With
            // (100, 0.11), (80, 0.13), (60, 0.17), vel 70 stops at v 60 and gives 0.17 -
            // 10*(0.04/20) = 0.15.
            for (int y = 0; y < ftmax.Count; y++)
            {
                // The exact match uses floating-point equality, so only a vel equal to a stored v
                // takes this branch; vel 80 gives 0.13 directly.
                if (ftmax[y].v == vel)
                {
                    // valore trovato
                    risultato = ftmax[y].ft;
                    break;
                }
                else
                {
                    // The first entry with v below vel is used, and it is paired with the entry
                    // before it. A vel above the first entry's v takes the first entry's ft. If no
                    // entry has v at or below vel, the result stays 0.
                    if (ftmax[y].v < vel)
                    {
                        // deve interpolare tra il valore y e il valore y-1
                        if (y == 0) risultato = ftmax[0].ft;
                        else risultato = ftmax[y].ft - ((vel - ftmax[y].v) * ((ftmax[y].ft - ftmax[y - 1].ft) / (ftmax[y - 1].v - ftmax[y].v)));
                        break;
                    }
                }
            }

            // An empty list also returns 0.
            return risultato;
        }

        /// <summary>
        /// Funzione di appoggio: ripristina la situazione iniziale dei profili e dei tracciati
        /// </summary>
        public void settaAltezze()
        {
            // Sets every profile view attached to m_Alignment back to an automatic elevation
            // range. Views are opened through the top transaction, so this must run while one is
            // open, as it does in speedDiagram. With none open, TopTransaction is null, and the
            // first GetObject throws a NullReferenceException, a SystemException that the catch
            // below handles.
            try
            {
                // inizzaializza la transazione
                Transaction trans = m_TransactionManager.TopTransaction;
                {
                    // -------------------------------------------
                    // carica la lista di profili connessi al tracciato
                    // -------------------------------------------
                    ObjectIdCollection profileViewIds = m_Alignment.GetProfileViewIds();
                    ProfileView pview = null;
                    foreach (ObjectId profileViewId in profileViewIds)
                    {
                        // Views are opened for write because their range mode is changed.
                        pview = trans.GetObject(profileViewId, OpenMode.ForWrite) as ProfileView;

                        double old_Elev_min = pview.ElevationMin;
                        double old_Elev_max = pview.ElevationMax;

                        // Automatic mode makes each view size its elevation range from the
                        // profiles it shows, dropping any fixed range set earlier.
                        pview.ElevationRangeMode = ElevationRangeType.Automatic;
                    }
                }
            }
            catch (System.SystemException)
            {
                // A failure on one view stops the loop, leaves later views unchanged, and only
                // prints a message.
                m_Editor.WriteMessage("Errore modifica elevazione profili esistenti!" + (Convert.ToChar(10)).ToString());
            }
        }
        #endregion
    }
}
