/*
 * Lets the user pick a Civil 3D alignment, check that its design criteria file matches the
 * expected one, choose a road class and pick two profile entities from the drawing. The caller
 * fills the public fields (ALM_IDS, editor, tipoCalcolo, nomefile_DM, nomefile_classi_stradali,
 * tema) and then calls Display, which shows the form modally and returns Status. A change in
 * alignmentCombo, or a pick in the drawing through button3 that sets that combo, opens the
 * alignment and runs verificaTracciato. verificaTracciato validates the criteria file, reads the
 * road class stored in the alignment's XData and refills roadclassCombo from the XML that
 * comboClassi parses. The two picture boxes double as flags recording whether each profile was
 * picked, and button1 reads them before accepting.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Runtime.Versioning;
using System.Xml;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;

using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace GarvaVex
{
    [SupportedOSPlatform("windows")]
    public partial class FormVerificaAltimetrica : System.Windows.Forms.Form
    {
        public enum status { OK, CANCEL, MANUAL }
        /// <summary>
        /// Starts as CANCEL, so closing the window without pressing OK returns CANCEL from Display.
        /// </summary>
        public status Status = status.CANCEL;
        public string alignmentName;
        /// <summary>
        /// 0 selects the dark palette in the Load handler; any other value selects the light one.
        /// </summary>
        public int tema = 1;
        public GarvaVexClass sdFunz = new GarvaVexClass();
        /// <summary>
        /// The alignment combo's selected value is compared with each id's ToString(), so that
        /// value must hold the string form of an ObjectId.
        /// </summary>
        public ObjectIdCollection ALM_IDS;
        public Alignment selTra;
        public Profile selVel;
        public Profile selAlt;
        public string nomefile_classi_stradali;
        public Editor editor;
        public Database db;
        /// <summary>
        /// "S" and "C" require the criteria file to contain nomefile_DM, and "R" tries numbered
        /// variants; any other value fails validation. "C" also lets OK through without a speed
        /// diagram.
        /// </summary>
        public string tipoCalcolo;
        public string nomefile_DM;
        /// <summary>
        /// Keeps the road-class file name that still contains "#N#", so each validation can
        /// substitute a fresh digit.
        /// </summary>
        private string modelloClassiStradali;
        /// <summary>
        /// Status is set by button1 or button2 before they hide the form.
        /// </summary>
        public status Display()
        {
            ShowDialog();
            return Status;
        }
        public FormVerificaAltimetrica()
        {
            InitializeComponent();
        }
        /// <summary>
        /// A null SelectedValue, for example while the list is being bound, throws on ToString; the
        /// empty catch swallows it. The transaction only reads and is never committed.
        /// </summary>
        private void alignmentCombo_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            using (Transaction tr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {
                    if (alignmentCombo.SelectedValue.ToString() != "")
                    {
                        string strAlimName = alignmentCombo.SelectedValue.ToString();
                        foreach (ObjectId m_id in ALM_IDS)
                        {
                            if (m_id.ToString() == strAlimName)
                            {
                                selTra = tr.GetObject(m_id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Alignment;
                                if (selTra != null)
                                {
                                    // Runs while the transaction is still open, so
                                    // verificaTracciato reads selTra inside it.
                                    verificaTracciato();
                                    break;
                                }
                            }
                        }
                    }

                }
                catch (System.SystemException)
                {
                }
            }
        }

        /// <summary>
        /// Picks an alignment in the drawing and selects it in the combo by its exact name. Setting
        /// SelectedIndex raises SelectedIndexChanged, and that runs the validation. If no entry
        /// matches, FindStringExact gives -1 and the selection is cleared. A cancelled pick clears
        /// both profile selections instead.
        /// </summary>
        private void button3_Click(object sender, System.EventArgs e)
        {
            Alignment picked = selNOModalTracciato("");
            if (picked != null)
            {
                selTra = picked;
                string nomeTracciato;
                using (Transaction tr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                {
                    nomeTracciato = ((Alignment)tr.GetObject(selTra.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)).Name;
                    tr.Commit();
                }
                alignmentCombo.SelectedIndex = alignmentCombo.FindStringExact(nomeTracciato);
            }
            else
                chiudiPanel();
        }

        /// <summary>
        /// Any SystemException here, such as a null field, is only written to the command line, and
        /// the road class list is left as it was.
        /// </summary>
        public void verificaTracciato()
        {
            try
            {
                CivilDocument oDoc = CivilApplication.ActiveDocument;
                bool ok = false;
                string criteriaFileName = selTra.CriteriaFileName;
                // The match is a case-insensitive substring test on the alignment's criteria file
                // path.
                if (tipoCalcolo == "S" || tipoCalcolo == "C")
                {
                    if (criteriaFileName.Contains(nomefile_DM, StringComparison.InvariantCultureIgnoreCase))
                    {
                        ok = true;
                    }
                }
                if (tipoCalcolo == "R")
                {
                    // On the first call the field still holds the "#N#" template, so it is saved.
                    // After a digit is substituted the field no longer contains "#N#", and later
                    // calls reuse the saved template.
                    if (nomefile_classi_stradali.Contains("#N#"))
                        modelloClassiStradali = nomefile_classi_stradali;
                    // Variant "1" is tried before "2", so "1" wins if both substrings appear. The
                    // chosen digit goes into the road-class file name read by comboClassi.
                    if (criteriaFileName.Contains(nomefile_DM.Replace("#N#", "1"), StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The field is rebuilt from the kept template with the placeholder, so
                        // another alignment matching the other variant gets its own digit.
                        nomefile_classi_stradali = modelloClassiStradali.Replace("#N#", "1");
                        ok = true;
                    }
                    else if (criteriaFileName.Contains(nomefile_DM.Replace("#N#", "2"), StringComparison.InvariantCultureIgnoreCase))
                    {
                        nomefile_classi_stradali = modelloClassiStradali.Replace("#N#", "2");
                        ok = true;
                    }
                }

                if (ok)
                {

                    string tipoSTR = "";
                    // Scans the "C3DCKIT" XData for the first value beginning with "T=" and keeps
                    // the text after it. For example, "T=B" gives "B".
                    ResultBuffer sResBuf = selTra.GetXDataForApplication("C3DCKIT");
                    if (sResBuf != null)
                    {
                        TypedValue[] sTypedArray = sResBuf.AsArray();
                        ResultBufferEnumerator _tor = sResBuf.GetEnumerator();
                        while (_tor.MoveNext())
                        {
                            TypedValue sTypedArray2 = (TypedValue)_tor.Current;
                            if (sTypedArray2.Value.ToString().StartsWith("T="))
                            {
                                tipoSTR = sTypedArray2.Value.ToString().Substring(2);
                                editor.WriteMessage("Classe stradale "+ tipoSTR + " associata al tracciato " + selTra.Name + System.Convert.ToChar(10));
                                break;
                            }
                        }
                    }

                    // Items.Clear throws while DataSource is set, so the binding is detached first
                    // and reattached after the new table is assigned.
                    roadclassCombo.DataSource = null;
                    roadclassCombo.BindingContext = null;

                    roadclassCombo.Items.Clear();
                    roadclassCombo.DataSource = comboClassi();
                    roadclassCombo.DisplayMember = "descrizione";
                    roadclassCombo.ValueMember = "nome";
                    roadclassCombo.BindingContext = this.BindingContext;
                    // Without a stored class the placeholder row at index 0 is shown. Otherwise
                    // the stored text is matched against the "nome" column.
                    if (tipoSTR == "")
                    {
                        roadclassCombo.SelectedIndex = 0;
                    }
                    else
                    {
                        roadclassCombo.SelectedValue = tipoSTR;
                    }
                }
                else
                {
                    // The same error goes to both the command line and a message box.
                    editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML"+ System.Convert.ToChar(10));
                    System.Windows.Forms.MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML", "Verifica Altimetrica", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (System.SystemException ex)
            {
                editor.WriteMessage("ERRORE: " + ex.Message + System.Convert.ToChar(10));
            }
        }

        /// <summary>
        /// Builds a two-column table for binding: a placeholder row with an empty "nome", then one
        /// row per "classe" element in document order. Both columns take the element's
        /// "descrizione" attribute, so a class stored in XData must equal that description text to
        /// be selected.
        /// </summary>
        public System.Data.DataTable comboClassi()
        {
            System.Data.DataTable table = new System.Data.DataTable();
            table.Clear();
            table.Columns.Add("nome");
            table.Columns.Add("descrizione");

            System.Data.DataRow row;
            row = table.NewRow();
            row["nome"] = "";
            row["descrizione"] = "Selezionare la classe";
            table.Rows.Add(row);

            using (XmlTextReader xmlReader = new XmlTextReader(nomefile_classi_stradali))
            {
                // With no resolver, the reader does not fetch external entities or DTDs referenced
                // by the file.
                xmlReader.XmlResolver = null;
                while (xmlReader.ReadToFollowing("classe"))
                {
                    row = table.NewRow();
                    row["nome"] = xmlReader.GetAttribute("descrizione");
                    row["descrizione"] = xmlReader.GetAttribute("descrizione");
                    table.Rows.Add(row);
                }
            }
            return table;
        }


        private void button1_Click(object sender, System.EventArgs e)
        {
            // Needs an alignment past index 0, a picked altimetric profile and a picked speed
            // diagram, except that "C" skips the diagram. The road class is not checked, and the
            // same message appears whichever condition fails.
            if (alignmentCombo.SelectedIndex > 0 && pictureBoxProfilo.Visible && (pictureBoxVelocita.Visible || tipoCalcolo == "C"))
            {
                alignmentName = (string)alignmentCombo.SelectedValue;
                Status = status.OK;
                Hide();
            }
            else
            {
                MessageBox.Show("Selezionare un tracciato stradale");
            }

        }
        /// <summary>
        /// Hide keeps the form and its public fields readable by the caller after Display returns.
        /// </summary>
        private void button2_Click(object sender, System.EventArgs e)
        {
            Status = status.CANCEL;
            Hide();

        }

        /// <summary>
        /// Clears both profile selections and hides their icons, so OK stays refused until both are
        /// picked again.
        /// </summary>
        public void chiudiPanel()
        {
            selVel = null;
            pictureBoxVelocita.Visible = false;
            selAlt = null;
            pictureBoxProfilo.Visible = false;
        }
        /// <summary>
        /// Prompts on the command line for an entity of type Profile or a derived type. A cancelled
        /// prompt leaves ObjectId null and returns null. Errors are written to the command line and
        /// also return null.
        /// </summary>
        public Autodesk.Civil.DatabaseServices.Profile selNOModalDiagramma(string tipo)
        {
            Autodesk.Civil.DatabaseServices.Profile p = null;
            try
            {
                PromptEntityOptions entOpts2 = new PromptEntityOptions("\nSelezionare diagramma " + tipo + ": ");
                entOpts2.SetRejectMessage("\nLa selezione deve essere un profilo:\n");
                entOpts2.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Profile), false);
                PromptEntityResult entRes2 = editor.GetEntity(entOpts2);
                if (!entRes2.ObjectId.IsNull)
                {
                    using (Transaction tr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        ObjectId id = entRes2.ObjectId;
                        p = tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Profile;
                        tr.Commit();
                    }
                }
            }
            catch (System.SystemException ex)
            {
                editor.WriteMessage("Errore lettura profilo: " + ex.Message + System.Convert.ToChar(10));
            };
            return p;
        }

        /// <summary>
        /// Same pattern as selNOModalDiagramma, limited to alignments. The empty tipo that button3
        /// passes leaves the prompt as "Selezionare tracciato : ".
        /// </summary>
        private Autodesk.Civil.DatabaseServices.Alignment selNOModalTracciato(string tipo)
        {
            Autodesk.Civil.DatabaseServices.Alignment p = null;
            try
            {
                PromptEntityOptions entOpts2 = new PromptEntityOptions("\nSelezionare tracciato " + tipo + ": ");
                entOpts2.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                entOpts2.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);
                PromptEntityResult entRes2 = editor.GetEntity(entOpts2);
                if (!entRes2.ObjectId.IsNull)
                {
                    using (Transaction tr = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        ObjectId id = entRes2.ObjectId;
                        p = tr.GetObject(id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;
                        tr.Commit();
                    }
                }
            }
            catch (System.SystemException ex)
            {
                editor.WriteMessage("Errore lettura tracciato: " + ex.Message + System.Convert.ToChar(10));
            };
            return p;
        }


        private void roadclassCombo_SelectedIndexChanged(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// The icon's visibility is the flag that button1 checks, so a failed or cancelled pick
        /// also hides it.
        /// </summary>
        private void btProfAlt_Click(object sender, EventArgs e)
        {
            selAlt = selNOModalDiagramma("Altimetria");
            if (selAlt != null)
            {
                pictureBoxProfilo.Visible = true;
            }
            else
                pictureBoxProfilo.Visible = false;
        }

        private void btDiagramma_Click(object sender, EventArgs e)
        {
            // Same as the altimetric pick, but button1 does not require it when tipoCalcolo is
            // "C".
            selVel = selNOModalDiagramma("Velocità");
            if (selVel != null)
            {
                pictureBoxVelocita.Visible = true;
            }
            else
                pictureBoxVelocita.Visible = false;
        }

        /// <summary>
        /// Applies the palette once when the form loads, so changing tema afterwards has no effect
        /// until the next load.
        /// </summary>
        private void VerificaAltimetricaDialog_Load(object sender, EventArgs e)
        {
            if (tema == 0)
            {
                this.BackColor = Color.FromArgb(33, 40, 48);
                button1.BackColor = Color.FromArgb(59, 68, 83);
                button1.ForeColor = Color.FromArgb(255, 255, 255);
                button2.BackColor = Color.FromArgb(59, 68, 83);
                button2.ForeColor = Color.FromArgb(255, 255, 255);
                button3.BackColor = Color.FromArgb(59, 68, 83);
                button3.ForeColor = Color.FromArgb(255, 255, 255);
                btDiagramma.BackColor = Color.FromArgb(59, 68, 83);
                btDiagramma.ForeColor = Color.FromArgb(255, 255, 255);
                btProfAlt.BackColor = Color.FromArgb(59, 68, 83);
                btProfAlt.ForeColor = Color.FromArgb(255, 255, 255);
                label1.ForeColor = Color.FromArgb(255, 255, 255);
                label2.ForeColor = Color.FromArgb(255, 255, 255);
                label3.ForeColor = Color.FromArgb(255, 255, 255);
                label4.ForeColor = Color.FromArgb(255, 255, 255);
                roadclassCombo.BackColor = Color.FromArgb(59, 68, 83);
                roadclassCombo.ForeColor = Color.FromArgb(255, 255, 255);
                alignmentCombo.BackColor = Color.FromArgb(59, 68, 83);
                alignmentCombo.ForeColor = Color.FromArgb(255, 255, 255);

            }
            else
            {
                this.BackColor = Color.FromArgb(245, 245, 245);
                button1.BackColor = Color.FromArgb(245, 245, 245);
                button1.ForeColor = Color.FromArgb(0, 0, 0);
                button2.BackColor = Color.FromArgb(245, 245, 245);
                button2.ForeColor = Color.FromArgb(0, 0, 0);
                button3.BackColor = Color.FromArgb(245, 245, 245);
                button3.ForeColor = Color.FromArgb(0, 0, 0);
                btDiagramma.BackColor = Color.FromArgb(245, 245, 245);
                btDiagramma.ForeColor = Color.FromArgb(0, 0, 0);
                btProfAlt.BackColor = Color.FromArgb(245, 245, 245);
                btProfAlt.ForeColor = Color.FromArgb(0, 0, 0);
                label1.ForeColor = Color.FromArgb(0, 0, 0);
                label2.ForeColor = Color.FromArgb(0, 0, 0);
                label3.ForeColor = Color.FromArgb(0, 0, 0);
                label4.ForeColor = Color.FromArgb(0, 0, 0);
                // In the light palette the combos take a white background while the buttons keep
                // the form's grey.
                roadclassCombo.BackColor = Color.FromArgb(255, 255, 255);
                roadclassCombo.ForeColor = Color.FromArgb(0, 0, 0);
                alignmentCombo.BackColor = Color.FromArgb(255, 255, 255);
                alignmentCombo.ForeColor = Color.FromArgb(0, 0, 0);

            }

        }
    }
}
