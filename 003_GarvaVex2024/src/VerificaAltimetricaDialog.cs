/*
 * Runs a modal dialog where the user chooses an alignment, a road class and two profiles, then
 * reports the choice through public fields and a status value. Choosing an alignment, either from
 * the combo or by picking it in the drawing, looks it up in ALM_IDS and runs verificaTracciato.
 * That method checks the alignment's design criteria file and reloads the road class list,
 * preselecting any class stored in the alignment's XData. The two Seleziona buttons prompt in the
 * drawing for profiles and show a check mark when one is picked, and OK is accepted only while
 * both marks show. Callers set editor and ALM_IDS and fill alignmentCombo before calling Display,
 * then read Status and the fields.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.Civil.Settings;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace GarvaVex2024
{
    public partial class VerificaAltimetricaDialog : Form
    {
        public enum status { OK = 0, CANCEL, MANUAL };
        /// <summary>
        /// Starts as CANCEL, so closing the dialog from its title bar reports a cancel.
        /// </summary>
        public status Status = status.CANCEL;
        public string alignmentName;
        /// <summary>
        /// Searched when an alignment is chosen in the combo, where each id's string form is
        /// compared with the combo's SelectedValue text.
        /// </summary>
        public ObjectIdCollection ALM_IDS;
        public Alignment selTra = null;
        private string selTraName = null;
        public Profile selVel = null, selAlt = null;
        /// <summary>
        /// Used without a null check by verificaTracciato and both pick methods, so it must be
        /// assigned before the dialog is shown.
        /// </summary>
        public Editor editor = null;
        public Database db = null;
        public GarvaVex2024Class sdFunz = new GarvaVex2024Class();
        public VerificaAltimetricaDialog()
        {
            InitializeComponent();
        }
        /// <summary>
        /// The OK and Cancel handlers call Hide, which ends ShowDialog, and the Status they set is
        /// then returned.
        /// </summary>
        public status Display()
        {
            ShowDialog();
            return Status;
        }

        private void alignmentCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Any exception deriving from SystemException is silently ignored, including the
            // NullReferenceException raised when SelectedValue is null.
            using (Transaction trans = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()) {
                try {
                    if (alignmentCombo.SelectedValue.ToString() != "") {
                        string selIdStr = alignmentCombo.SelectedValue.ToString();
                        foreach (ObjectId id in ALM_IDS) {
                            if (id.ToString() == selIdStr) {
                                // Matching is by string, so SelectedValue must hold an ObjectId's
                                // string form; the loop stops at the first id that opens as an
                                // Alignment.
                                selTra = trans.GetObject(id, OpenMode.ForWrite) as Alignment;
                                if (selTra != null) {
                                    verificaTracciato(); break;
                                }
                            }
                        }
                    }
                }
                catch (SystemException) {}
            }
        }

        private void button3_Click(object sender, EventArgs e)
        {
            // FindStringExact matches the picked name against the display text. If the index
            // changes, alignmentCombo_SelectedIndexChanged runs and verifies the alignment, and if
            // no entry matches, the index becomes -1. A cancelled pick clears both profile
            // choices, so OK is refused.
            Alignment picked = selNOModalTracciato("");
            if (picked != null)
            {
                selTra = picked;
                alignmentCombo.SelectedIndex = alignmentCombo.FindStringExact(selTraName);
            }
            else chiudiPanel();
        }
        public void verificaTracciato()
        {
            try {
                CivilDocument civildoc = CivilApplication.ActiveDocument;
                // Uppercasing makes the criteria file check case-insensitive. Alignments with any
                // other criteria file only produce the error messages, and the road class list is
                // left as it was.
                if (selTra.CriteriaFileName.ToUpper().Contains("IT_DM-STRADE_05.11.2001")) {   //verifica che il tracciato abbia un xml di classe da us funzionare
                    String class_alm = "";
                    // Looks for the first XData value starting with "T="; for example "T=B" gives
                    // class_alm "B". With no XData or no such value, class_alm stays empty.
                    ResultBuffer rb = selTra.GetXDataForApplication("C3DCKIT");
                    if (rb != null) {
                        TypedValue[] tva = rb.AsArray();
                        ResultBufferEnumerator rbe = rb.GetEnumerator();
                        while (rbe.MoveNext()) {
                            TypedValue tv = rbe.Current;
                            if (tv.Value.ToString().StartsWith("T=")) {
                                class_alm = tv.Value.ToString().Substring(2);
                                editor.WriteMessage("Classe stradale " + class_alm + " associata al tracciato " + selTra.Name + Convert.ToChar(10));
                                break;
                            }
                        }
                    }
                    // Items.Clear is not allowed while a DataSource is set, so the binding is
                    // cleared first; restoring BindingContext afterwards binds the combo to the
                    // new list, which replaces the designer's A, B, C items.
                    roadclassCombo.DataSource = null;
                    roadclassCombo.BindingContext = null;
                    roadclassCombo.Items.Clear();
                    roadclassCombo.DataSource = sdFunz.comboClassi();
                    roadclassCombo.DisplayMember = "descrizione";
                    roadclassCombo.ValueMember = "nome";
                    roadclassCombo.BindingContext = this.BindingContext;
                    // An empty class selects the first entry, and a stored class is selected by
                    // its "nome" value.
                    if (class_alm == "")
                        roadclassCombo.SelectedIndex = 0;
                    else
                        roadclassCombo.SelectedValue = class_alm;
                }
                else {
                    editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML" + Convert.ToChar(10));
                    MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML", "Diagramma Velocità",
                              MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
            catch (SystemException ex) { editor.WriteMessage("ERRORE: " + ex.Message + Convert.ToChar(10)); }
        }

        private void button1_Click(object sender, EventArgs e) {
            // Index 0 counts as no selection. Both check marks are made visible only by a
            // successful pick in btProfAlt_Click and btDiagramma_Click.
            if (alignmentCombo.SelectedIndex > 0 && pictureBoxProfilo.Visible && pictureBoxVelocita.Visible) {
                alignmentName = (String)alignmentCombo.SelectedValue;
                Status = status.OK;
                this.Hide();
            }
            else {
                MessageBox.Show("Selezionare un tracciato stradale");
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            Status = status.CANCEL;
            this.Hide();
        }
        /// <summary>
        /// Resets both profile selections and their marks, so OK stays refused until both are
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
        /// Passing false to AddAllowedClass also accepts types derived from Profile, and any other
        /// pick is rejected with the message. A cancelled prompt gives a null ObjectId, so null is
        /// returned; read errors are written to the editor and also return null.
        /// </summary>
        public Profile selNOModalDiagramma(string tipo)
        {
            Profile OAcad_Dbobj = null;
            try {
                PromptEntityOptions OPrompt_entity = new PromptEntityOptions("\nSelezionare diagramma " + tipo + ": ");
                OPrompt_entity.SetRejectMessage("\nLa selezione deve essere un profilo:\n");
                OPrompt_entity.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Profile), false);
                PromptEntityResult OPrompt_entity_res = editor.GetEntity(OPrompt_entity);
                if (!OPrompt_entity_res.ObjectId.IsNull) {
                    //Get the ObjectID of the selected object
                    using (Transaction OTransaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()) {
                        ObjectId OObjectId = OPrompt_entity_res.ObjectId;
                        OAcad_Dbobj = OTransaction.GetObject(OObjectId, OpenMode.ForRead) as Profile;
                        OTransaction.Commit();
                    }
                }
            }
            catch (SystemException ex) { editor.WriteMessage("Errore lettura profilo: " + ex.Message + Convert.ToChar(10)); }
            return OAcad_Dbobj;
        }
        /// <summary>
        /// Works like selNOModalDiagramma but for alignments, and also records the picked name in
        /// selTraName for the combo lookup in button3_Click.
        /// </summary>
        private Alignment selNOModalTracciato(string tipo)
        {
            Alignment OAcad_Dbobj = null;
            try {
                PromptEntityOptions OPrompt_entity = new PromptEntityOptions("\nSelezionare tracciato " + tipo + ": ");
                OPrompt_entity.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                OPrompt_entity.AddAllowedClass(typeof(Autodesk.Civil.DatabaseServices.Alignment), false);
                PromptEntityResult OPrompt_entity_res = editor.GetEntity(OPrompt_entity);
                if (!OPrompt_entity_res.ObjectId.IsNull) {
                    //Get the ObjectID of the selected object
                    using (Transaction OTransaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()) {
                        ObjectId OObjectId = OPrompt_entity_res.ObjectId;
                        OAcad_Dbobj = OTransaction.GetObject(OObjectId, OpenMode.ForRead) as Alignment;
                        if (OAcad_Dbobj != null)
                            selTraName = OAcad_Dbobj.Name;
                        OTransaction.Commit();
                    }
                }
            }
            catch (SystemException ex) { editor.WriteMessage("Errore lettura tracciato: " + ex.Message + Convert.ToChar(10)); }
            return OAcad_Dbobj;
        }

        private void roadclassCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            
        }

        private void btProfAlt_Click(object sender, EventArgs e)
        {
            // The check mark doubles as the flag that button1_Click reads, and a cancelled or
            // failed pick hides it again.
            selAlt = selNOModalDiagramma("Altimetria");
            if (selAlt != null) {
                pictureBoxProfilo.Visible = true;
            }
            else {
                pictureBoxProfilo.Visible = false;
            }
        }

        private void btDiagramma_Click(object sender, EventArgs e)
        {
            // The speed diagram pick drives pictureBoxVelocita in the same way as the altimetry
            // pick drives pictureBoxProfilo.
            selVel = selNOModalDiagramma("Velocità");
            if (selVel != null) {
                pictureBoxVelocita.Visible = true;
            }
            else {
                pictureBoxVelocita.Visible = false;
            }
        }
    }
}
