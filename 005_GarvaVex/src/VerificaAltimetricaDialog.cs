/*
 * A modal Windows Forms dialog inside Civil 3D where the user chooses an alignment, sees its road
 * class, and picks two profiles: an altimetric profile and a speed diagram. Choosing an alignment,
 * from alignmentCombo or by picking it in the drawing, opens it from ALM_IDS and runs
 * verificaTracciato, which checks its criteria file, reads the class from XData and rebinds
 * roadclassCombo. The picked profiles go to selAlt and selVel, and a check image shows for each.
 * Callers assign editor and ALM_IDS and fill alignmentCombo before calling Display.
 */
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using System;
using System.Windows.Forms;
using System.Runtime.Versioning;


using System.Drawing;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.ApplicationServices;


using Autodesk.Civil.ApplicationServices;
using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace GarvaVex
{
    [SupportedOSPlatform("windows")]
    public class VerificaAltimetricaDialog : Form
    {
        public string alignmentName;
        public enum status { OK, CANCEL, MANUAL };

        public ObjectIdCollection ALM_IDS;
        public Alignment selTra;
        public Profile selVel;
        public Profile selAlt;
        public Editor editor;
        public Database db;


        /// <summary>
        /// ShowDialog blocks until a button calls Hide, which ends the modal loop; Status is read
        /// only after that.
        /// </summary>
        public status Display()
        {
            base.ShowDialog();
            return this.Status;
        }

        /// <summary>
        /// Starts as CANCEL, so closing the window with its frame button returns CANCEL unless OK
        /// was already pressed.
        /// </summary>
        public status Status = status.CANCEL;
        public GarvaVexClass sdFunz = new GarvaVexClass();

        public VerificaAltimetricaDialog()
        {
            InitializeComponent();
        }

        private void alignmentCombo_SelectedIndexChanged(object sender, EventArgs e)
        {

            using (Transaction tr2 = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
            {
                try
                {

                    // A null SelectedValue throws here, and so does a null ALM_IDS below; the
                    // empty catch swallows both, so nothing is reported.
                    if ((this.alignmentCombo.SelectedValue.ToString() != ""))
                    {
                        string name = this.alignmentCombo.SelectedValue.ToString();
                        foreach (ObjectId ali in ALM_IDS)
                        {
                            // Matching is by the ObjectId's string form, so the combo's values
                            // must be ObjectId strings, while its display text is the alignment
                            // name used by button3_Click.
                            if(ali.ToString() == name)
                            {
                                // The transaction is never committed, so disposing it aborts it.
                                selTra = tr2.GetObject(ali, OpenMode.ForWrite) as Alignment;
                                if (selTra != null)
                                {
                                    verificaTracciato();
                                    break;
                                }
                            }
                        }
                    }
                }
                catch (SystemException)
                {
                }
            }
        }

        private void button3_Click(object sender, EventArgs e)
        {
            Alignment picked = this.selNOModalTracciato("");
            if (picked != null)
            {
                selTra = picked;
                // FindStringExact matches the display text; a hit raises SelectedIndexChanged,
                // which reopens the alignment and runs verificaTracciato. A miss returns -1 and
                // clears the selection.
                this.alignmentCombo.SelectedIndex = this.alignmentCombo.FindStringExact(selTra.Name.ToString());
                return;
            }
            // Reached when the pick is cancelled or fails, so both profile choices are reset.
            this.chiudiPanel();
        }

        public void verificaTracciato()
        {
            try
            {
                CivilDocument doc2 = CivilApplication.ActiveDocument;
                // ToUpper makes the file-name test case-insensitive.
                if (selTra.CriteriaFileName.ToUpper().Contains("IT_DM-STRADE_05.11.2001"))
                {
                    String classe = "";
                    ResultBuffer rb = selTra.GetXDataForApplication("C3DCKIT");
                    if (rb != null)
                    {
                        var rbArray = rb.AsArray();
                        var rbEnumerator = rb.GetEnumerator();
                        while (rbEnumerator.MoveNext())
                        {
                            var currentRb = rbEnumerator.Current;
                            // The class is the text after the first "T=" entry in the C3DCKIT
                            // XData; for example "T=C1" gives "C1". Without such an entry, classe
                            // stays empty.
                            if (currentRb.Value.ToString().StartsWith("T="))
                            {
                                classe = currentRb.Value.ToString().Substring(2);
                                editor.WriteMessage("Classe stradale " + classe + " associata al tracciato " + selTra.Name + Convert.ToChar(10));
                                break;
                            }
                        }
                    }

                    // DataSource and BindingContext are cleared first because Items cannot be
                    // cleared while the combo is bound. This also drops the designer's A, B and C
                    // items.
                    roadclassCombo.DataSource = null;
                    roadclassCombo.BindingContext = null;
                    roadclassCombo.Items.Clear();

                    roadclassCombo.DataSource = sdFunz.comboClassi();
                    roadclassCombo.DisplayMember = "descrizione";
                    roadclassCombo.ValueMember = "nome";
                    // Restoring the BindingContext makes the new list bind and display.
                    roadclassCombo.BindingContext = this.BindingContext;

                    // SelectedValue matches against the "nome" member. If comboClassi returns an
                    // empty list, SelectedIndex = 0 throws ArgumentOutOfRangeException, which the
                    // catch below writes to the command line.
                    if (classe == "") { roadclassCombo.SelectedIndex = 0; } else { roadclassCombo.SelectedValue = classe; }

                }
                else
                {
                    editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML" + Convert.ToChar(10));
                    MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri IT_DM-Strade_05.11.2001-(v.*).XML",
                    "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (SystemException es)
            {
                editor.WriteMessage("ERRORE: " + es.Message + Convert.ToChar(10));
            }
        }

        private void button1_Click(object sender, EventArgs e)
        {
            // Index 0 is never accepted, and both profiles must have been picked, since each check
            // image is visible only after a successful pick.
            if (this.alignmentCombo.SelectedIndex > 0 && pictureBoxProfilo.Visible && pictureBoxVelocita.Visible)
            {
                this.alignmentName = (string)this.alignmentCombo.SelectedValue;
                this.Status = status.OK;
                base.Hide();
            }
            else
            {
                MessageBox.Show("Selezionare un tracciato stradale");
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            this.Status = status.CANCEL;
            base.Hide();
        }

        /// <summary>
        /// Clears both profiles and hides their check images, so OK cannot pass until both are
        /// picked again.
        /// </summary>
        public void chiudiPanel()
        {
            selVel = null;
            pictureBoxVelocita.Visible = false;
            selAlt = null;
            pictureBoxProfilo.Visible = false;
        }

        public Profile selNOModalDiagramma(string tipo)
        {
            Profile selected = null;
            try
            {
                PromptEntityOptions peoTool2 = new PromptEntityOptions("\nSelezionare diagramma " + tipo + ": ");
                peoTool2.SetRejectMessage("\nLa selezione deve essere un profilo:\n");
                // Passing false to AddAllowedClass also accepts classes derived from Profile.
                peoTool2.AddAllowedClass(typeof(Profile), false);
                PromptEntityResult perTool2 = editor.GetEntity(peoTool2);
                // A cancelled prompt leaves ObjectId null, so the method returns null without
                // opening a transaction.
                if (perTool2.ObjectId != ObjectId.Null)
                {
                    using (Transaction tr2 = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        var entRef2 = perTool2.ObjectId;
                        // Opened read-only through "as", so a non-Profile object yields null
                        // rather than an exception.
                        selected = tr2.GetObject(entRef2, OpenMode.ForRead) as Profile;

                        tr2.Commit();
                    }
                }
            }
            catch (SystemException e)
            {
                editor.WriteMessage("Errore lettura profilo: " + e.Message + Convert.ToChar(10));
            }

            return selected;
        }

        private Alignment selNOModalTracciato(string tipo)
        {
            Alignment selected = null;
            try
            {
                PromptEntityOptions peoTool2 = new PromptEntityOptions("\nSelezionare tracciato " + tipo + ": ");
                peoTool2.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                peoTool2.AddAllowedClass(typeof(Alignment), false);
                // Same flow as selNOModalDiagramma, limited to alignments; a cancelled prompt or a
                // failed read returns null.
                PromptEntityResult perTool2 = editor.GetEntity(peoTool2);
                if (perTool2.ObjectId != ObjectId.Null)
                {
                    using (Transaction tr2 = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        var entRef2 = perTool2.ObjectId;
                        selected = tr2.GetObject(entRef2, OpenMode.ForRead) as Alignment;

                        tr2.Commit();
                    }
                }
            }
            catch (SystemException e)
            {
                editor.WriteMessage("Errore lettura tracciato: " + e.Message + Convert.ToChar(10));
            }

            return selected;
        }

        private void roadclassCombo_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void btProfAlt_Click(object sender, EventArgs e)
        {
            // The check image follows the result of the latest pick: a failed or cancelled pick
            // hides it and sets selAlt to null.
            selAlt = this.selNOModalDiagramma("Altimetria");
            if (selAlt != null)
            {
                pictureBoxProfilo.Visible = true;
                return;
            }
            pictureBoxProfilo.Visible = false;
        }

        private void btDiagramma_Click(object sender, EventArgs e)
        {
            // Same as btProfAlt_Click, for the speed diagram and selVel.
            selVel = this.selNOModalDiagramma("Velocità");
            if (selVel != null)
            {
                this.pictureBoxVelocita.Visible = true;
                return;
            }
            this.pictureBoxVelocita.Visible = false;
        }


        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. The two check images start hidden, and the A, B and C items in
        /// roadclassCombo are replaced whenever verificaTracciato runs.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(VerificaAltimetricaDialog));
            this.button3 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.alignmentCombo = new System.Windows.Forms.ComboBox();
            this.button2 = new System.Windows.Forms.Button();
            this.button1 = new System.Windows.Forms.Button();
            this.pictureBoxProfilo = new System.Windows.Forms.PictureBox();
            this.pictureBoxVelocita = new System.Windows.Forms.PictureBox();
            this.label2 = new System.Windows.Forms.Label();
            this.roadclassCombo = new System.Windows.Forms.ComboBox();
            this.btProfAlt = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.btDiagramma = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxProfilo)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxVelocita)).BeginInit();
            this.SuspendLayout();
            // 
            // button3
            // 
            this.button3.Location = new System.Drawing.Point(250, 28);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(67, 23);
            this.button3.TabIndex = 9;
            this.button3.Text = "Manuale";
            this.button3.UseVisualStyleBackColor = true;
            this.button3.Click += new System.EventHandler(this.button3_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(113, 13);
            this.label1.TabIndex = 8;
            this.label1.Text = "Selezionare il tracciato";
            // 
            // alignmentCombo
            // 
            this.alignmentCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.alignmentCombo.FormattingEnabled = true;
            this.alignmentCombo.Location = new System.Drawing.Point(15, 28);
            this.alignmentCombo.Name = "alignmentCombo";
            this.alignmentCombo.Size = new System.Drawing.Size(231, 21);
            this.alignmentCombo.TabIndex = 7;
            this.alignmentCombo.SelectedIndexChanged += new System.EventHandler(this.alignmentCombo_SelectedIndexChanged);
            // 
            // button2
            // 
            this.button2.Location = new System.Drawing.Point(203, 191);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(114, 23);
            this.button2.TabIndex = 6;
            this.button2.Text = "Annulla";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(12, 191);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(112, 23);
            this.button1.TabIndex = 5;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // pictureBoxProfilo
            // 
            this.pictureBoxProfilo.Image = global::GarvaVex.Properties.Resources.OK;
            this.pictureBoxProfilo.Location = new System.Drawing.Point(218, 104);
            this.pictureBoxProfilo.Margin = new System.Windows.Forms.Padding(2);
            this.pictureBoxProfilo.Name = "pictureBoxProfilo";
            this.pictureBoxProfilo.Size = new System.Drawing.Size(34, 21);
            this.pictureBoxProfilo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxProfilo.TabIndex = 53;
            this.pictureBoxProfilo.TabStop = false;
            this.pictureBoxProfilo.Visible = false;
            // 
            // pictureBoxVelocita
            // 
            this.pictureBoxVelocita.Image = global::GarvaVex.Properties.Resources.OK;
            this.pictureBoxVelocita.Location = new System.Drawing.Point(218, 135);
            this.pictureBoxVelocita.Margin = new System.Windows.Forms.Padding(2);
            this.pictureBoxVelocita.Name = "pictureBoxVelocita";
            this.pictureBoxVelocita.Size = new System.Drawing.Size(34, 21);
            this.pictureBoxVelocita.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBoxVelocita.TabIndex = 52;
            this.pictureBoxVelocita.TabStop = false;
            this.pictureBoxVelocita.Visible = false;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 63);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(80, 13);
            this.label2.TabIndex = 51;
            this.label2.Text = "Classe Stradale";
            // 
            // roadclassCombo
            // 
            this.roadclassCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.roadclassCombo.FormattingEnabled = true;
            this.roadclassCombo.Items.AddRange(new object[] {
            "A",
            "B",
            "C"});
            this.roadclassCombo.Location = new System.Drawing.Point(16, 82);
            this.roadclassCombo.Name = "roadclassCombo";
            this.roadclassCombo.Size = new System.Drawing.Size(301, 21);
            this.roadclassCombo.TabIndex = 50;
            this.roadclassCombo.SelectedIndexChanged += new System.EventHandler(this.roadclassCombo_SelectedIndexChanged);
            // 
            // btProfAlt
            // 
            this.btProfAlt.Location = new System.Drawing.Point(123, 104);
            this.btProfAlt.Name = "btProfAlt";
            this.btProfAlt.Size = new System.Drawing.Size(91, 23);
            this.btProfAlt.TabIndex = 49;
            this.btProfAlt.Text = "Seleziona ...";
            this.btProfAlt.UseVisualStyleBackColor = true;
            this.btProfAlt.Click += new System.EventHandler(this.btProfAlt_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 109);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(89, 13);
            this.label3.TabIndex = 48;
            this.label3.Text = "Profilo altimetrico:";
            // 
            // btDiagramma
            // 
            this.btDiagramma.Location = new System.Drawing.Point(123, 134);
            this.btDiagramma.Name = "btDiagramma";
            this.btDiagramma.Size = new System.Drawing.Size(91, 23);
            this.btDiagramma.TabIndex = 47;
            this.btDiagramma.Text = "Seleziona ...";
            this.btDiagramma.UseVisualStyleBackColor = true;
            this.btDiagramma.Click += new System.EventHandler(this.btDiagramma_Click);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(12, 138);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(103, 13);
            this.label4.TabIndex = 46;
            this.label4.Text = "Diagramma velocità:";
            // 
            // VerificaAltimetricaDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(331, 223);
            this.Controls.Add(this.pictureBoxProfilo);
            this.Controls.Add(this.pictureBoxVelocita);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.roadclassCombo);
            this.Controls.Add(this.btProfAlt);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.btDiagramma);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.button3);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.alignmentCombo);
            this.Controls.Add(this.button2);
            this.Controls.Add(this.button1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "VerificaAltimetricaDialog";
            this.Text = "Verifica Altimetrica";
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxProfilo)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxVelocita)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.ComponentModel.IContainer components;
        private Button button3;
        private Label label1;
        /// <summary>
        /// Public so the caller can fill the alignment list before calling Display.
        /// </summary>
        public ComboBox alignmentCombo;
        private Button button2;
        private Button button1;
        private PictureBox pictureBoxProfilo;
        private PictureBox pictureBoxVelocita;
        private Label label2;
        /// <summary>
        /// Public so the caller can read the chosen class after Display returns.
        /// </summary>
        public ComboBox roadclassCombo;
        private Button btProfAlt;
        private Label label3;
        private Button btDiagramma;
        private Label label4;
    }
}
