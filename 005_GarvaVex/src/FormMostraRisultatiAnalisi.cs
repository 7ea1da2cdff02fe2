/*
 * Shows the results of an analysis in a Windows Forms user control, with a tree of entities, three
 * grids and a rich-text help pane. A left click on a tree node uses the node's Tag to find the
 * entry in listadati and fills the geometry, checks and editable grids from it. The click also
 * stores that position in selPos, so later edits in the editable grid go to the same entry.
 * Clicking a row in the checks grid loads an embedded RTF explanation, chosen by the row label and
 * by tipoCalcolo. The two buttons pass the filtered list, or the calculation type, to the shared
 * sdFunz instance. The caller must assign listadati and tipoCalcolo before the user interacts with
 * the control.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using GarvaVexClass = GarvaVex.GarvaVexClass;
using Microsoft.VisualBasic;

namespace GarvaVex
{
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public class FormMostraRisultatiAnalisi : System.Windows.Forms.UserControl
    {
        public enum status : int
        {
            OK,
            CANCEL
        }
        /// <summary>
        /// Starts as CANCEL and is not changed anywhere in this control.
        /// </summary>
        public status Status = status.CANCEL;
        /// <summary>
        /// Every lookup here matches on pos, so each entry's pos must equal the Tag text of its
        /// tree node.
        /// </summary>
        public List<GarvaVexClass.datiEnt> listadati;
        public bool caricamentoCompleto;
        /// <summary>
        /// Position of the last clicked node, stored as text; dgEdit_CellContentClick depends on
        /// it, so a node must be clicked before any edit is applied.
        /// </summary>
        private string selPos = "";
        /// <summary>
        /// Picks the RTF file prefix: "R" gives Rampe., "C" gives Ciclo., and any other value gives
        /// Strade.
        /// </summary>
        public string tipoCalcolo;
        public GarvaVexClass sdFunz = new GarvaVexClass();

        public FormMostraRisultatiAnalisi()
        {
            InitializeComponent();

            // Sets the same single space that dgVerifiche_CellContentClick uses to clear the pane.
            richTextBox1.Text = " ";
        }

        private void treeView1_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
        }

        private void treeView1_NodeMouseClick(object sender, System.Windows.Forms.TreeNodeMouseClickEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                selPos = e.Node.Tag.ToString();
                var dato = listadati.Find(x => x.pos == selPos);
                // The Tag must parse as an integer; a position above zero shows "pos - tipo",
                // while zero or a negative value shows only tipo.
                lblTipoEnt.Text = System.Convert.ToInt32(selPos) > 0 ? dato.pos + " - " + dato.tipo : dato.tipo;
                // This is reset before the three grids are refilled for the new node.
                caricamentoCompleto = false;
                compilaTabella(dgProgressive, dato.progressive);
                compilaTabellaVerifiche(dgVerifiche, dato.verifiche);

                compilaTabellaEdit(dgEdit, dato.editabili);
            }
        }

        private void panelVerifica_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            treeView1.Scrollable = true; // scollegato perchè in visto che nella funzione sotto utilizza treeview e in quelle i dati non viene compilato treeview
        }

        private void btInserisciTab_Click_1(object sender, System.EventArgs e)
        {
            // Entries with pos "-1" are left out of the table; these are the same entries whose
            // label shows only the type.
            var listnew = listadati.FindAll(x => x.pos != "-1");
            sdFunz.CreateTable(TextBoxNomeTracciato.Text, listnew);
        }

        private void btVerifica_Click(object sender, System.EventArgs e)
        {
            sdFunz.ProfileCheck(tipoCalcolo);
        }

        // riempimento dataGridView delle simulazioni
        public void compilaTabella(DataGridView tab, Dictionary<string, string> dati)
        {
            // The grid is cleared first, so a null dictionary leaves it empty and does not keep
            // rows from the previous entity.
            tab.Rows.Clear();
            if (dati != null)
            {
                foreach (var dato in dati)
                    tab.Rows.Add(new object[] { dato.Key, dato.Value });
            }
        }

        public void compilaTabellaEdit(DataGridView tab, Dictionary<string, string> dati)
        {
            tab.Rows.Clear();
            if (dati != null)
            {
                // The third cell fills the "salva" button column, which dgEdit_CellContentClick
                // handles as column 2.
                foreach (var dato in dati)
                    tab.Rows.Add(new object[] { dato.Key, dato.Value, "Applica" });
            }
        }

        public void compilaTabellaVerifiche(DataGridView tab, Dictionary<string, List<string>> dati)
        {
            tab.Rows.Clear();
            if (dati != null)
            {
                foreach (var dato in dati)
                {
                    int idx = tab.Rows.Add(new object[] { dato.Key });
                    // Element 0 is a status flag and gets no cell of its own; each list needs at
                    // least one element.
                    if (dato.Value[0] == "KO")
                    {
                        tab.Rows[idx].DefaultCellStyle.ForeColor = System.Drawing.Color.White;
                        tab.Rows[idx].DefaultCellStyle.BackColor = System.Drawing.Color.Red;
                    }

                    // Elements 1 to 3 fill Valore, Min and Max; for example ["KO","7.5","0","6"]
                    // gives a red row showing 7.5, 0 and 6.
                    for (int i = 1, loopTo = dato.Value.Count - 1; i <= loopTo; i++)
                        tab.Rows[idx].Cells[i].Value = dato.Value[i];
                }
            }
        }

        private void dgEdit_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0)
                return;
            // Only the button column acts; clicks on the name or value cells are ignored.
            if (e.ColumnIndex == 2)
            {
                var garvaVex = new GarvaVexClass();
                string newVal = (string)dgEdit.Rows[e.RowIndex].Cells[1].Value;
                // Nothing changes when the value is empty or not above zero.
                if (!string.IsNullOrEmpty(newVal) && System.Convert.ToDouble(newVal) > 0d)
                {
                    // Modifico raggio su autocad
                    if ((string)dgEdit.Rows[e.RowIndex].Cells[0].Value == "Raggio")
                    {
                        var data = listadati.Find(x => x.pos == selPos);
                        garvaVex.modificaRaggioAltimetria(data.id, newVal);
                    }
                    // Modifico dati su memoria lista
                    int at = listadati.FindIndex(x => x.pos == selPos);
                    var data1 = listadati[at];
                    data1.editabili = new Dictionary<string, string>();
                    // The whole editabili dictionary is rebuilt from every grid row, not just the
                    // clicked one, so all values currently typed in are saved.
                    foreach (DataGridViewRow riga in dgEdit.Rows)
                        data1.editabili.Add((string)riga.Cells[0].Value, (string)riga.Cells[1].Value);
                    // datiEnt is a struct: the changed copy goes back into the list.
                    listadati[at] = data1;
                }
            }
        }

        private void dgVerifiche_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0)
                return;

            string varr = dgVerifiche.Rows[e.RowIndex].Cells[0].Value.ToString();
            System.IO.Stream stream = null;

            string prefixFile = "Strade.";
            // For example, with tipoCalcolo "R" and the row "Pendenza massima", the requested
            // resource is "Rampe.Pendenze_massime.rtf".
            if (tipoCalcolo == "R")
                prefixFile = "Rampe.";
            else if (tipoCalcolo == "C")
                prefixFile = "Ciclo.";

            // Labels are compared case-insensitively, and both raccordo labels open the same file.
            if (varr.Equals("Pendenza massima", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Pendenze_massime.rtf");
            else if (varr.Equals("Percorribilità raccordo", StringComparison.InvariantCultureIgnoreCase) || varr.Equals("Percorribilità raccordo DM 2001", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Percorribilita_raccordo.rtf");
            else if (varr.Equals("Accelerazione altimetrica", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Accelerazione_altimetrica.rtf");
            else if (varr.Equals("Rmin per visuale libera arresto", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Altimetria_visuali.rtf");
            else if (varr.Equals("Rmin DM 2006", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Altimetria_raggi_2006.rtf");
            else if (varr.Equals("Rmin DM 2001 per visuale libera arresto", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Altimetria_visuali_2001.rtf");
            else if (varr.Equals("Rmin DM 2006 per visuale libera arresto", StringComparison.InvariantCultureIgnoreCase))
                stream = GetRTFfile(prefixFile + "Altimetria_visuali_2006.rtf");

            // Pulisco selezioni
            if (stream == null)
            {
                // A label with no match, or a resource that is not found, clears the pane instead
                // of leaving the previous document showing.
                richTextBox1.Text = " ";
                return;
            }

            richTextBox1.LoadFile(stream, RichTextBoxStreamType.RichText);
        }

        public static System.IO.Stream GetRTFfile(string RTFName)
        {
            System.IO.Stream fileStream;
            System.Reflection.Assembly _assembly = System.Reflection.Assembly.GetExecutingAssembly();

            string sTMPnomefilesorg;
            sTMPnomefilesorg = RTFName;
            // InStr returns a 1-based position, or 0 when not found, so ".rtf" is appended only
            // when it appears nowhere in the lowercased name.
            if ((Strings.InStr(sTMPnomefilesorg.ToLower(), ".rtf", Microsoft.VisualBasic.CompareMethod.Binary) <= 0))
                sTMPnomefilesorg = sTMPnomefilesorg + ".rtf";
            // The resource name is AssemblyName(), then "Docs.", then the file name.
            string percorso = GarvaVex.GarvaVexClass.AssemblyName() + "Docs." + sTMPnomefilesorg;
            fileStream = _assembly.GetManifestResourceStream(percorso);
            if (fileStream is not null)
                return fileStream;
            return null;
        }

        #region Disposed

        /// <summary>
        /// Disposes the designer's component container, which owns imageList1.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components is not null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public ImageList imageList1;
        public Button btVerifica;
        public TreeView treeView1;
        public Button btInserisciTab;
        public Label lblTipoEnt;
        /// <summary>
        /// Read-only grid with key/value pairs filled by compilaTabella.
        /// </summary>
        public DataGridView dgProgressive;
        /// <summary>
        /// Editable grid whose button column saves the values back into listadati.
        /// </summary>
        public DataGridView dgEdit;
        /// <summary>
        /// Read-only grid with four columns: the check name, then Valore, Min and Max.
        /// </summary>
        public DataGridView dgVerifiche;
        public GroupBox GroupBox1;
        public GroupBox GroupBox2;
        public GroupBox GroupBox3;
        public DataGridViewTextBoxColumn Dato;
        public DataGridViewTextBoxColumn Valore;
        public DataGridViewTextBoxColumn Dato1;
        public DataGridViewTextBoxColumn Valore1;
        /// <summary>
        /// Button column at index 2 of dgEdit; its cells show "Applica".
        /// </summary>
        public DataGridViewButtonColumn salva;
        public DataGridViewTextBoxColumn DataGridViewTextBoxColumn1;
        public DataGridViewTextBoxColumn DataGridViewTextBoxColumn2;
        public DataGridViewTextBoxColumn Min;
        public DataGridViewTextBoxColumn Max;
        public Label label1;
        public TextBox TextBoxNomeTracciato;
        /// <summary>
        /// Shows the RTF help file for the clicked check row.
        /// </summary>
        private RichTextBox richTextBox1;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(FormMostraRisultatiAnalisi));
            var dataGridViewCellStyle1 = new DataGridViewCellStyle();
            var dataGridViewCellStyle2 = new DataGridViewCellStyle();
            imageList1 = new ImageList(components);
            btVerifica = new Button();
            treeView1 = new TreeView();
            btInserisciTab = new Button();
            lblTipoEnt = new Label();
            dgProgressive = new DataGridView();
            Dato = new DataGridViewTextBoxColumn();
            Valore = new DataGridViewTextBoxColumn();
            dgEdit = new DataGridView();
            Dato1 = new DataGridViewTextBoxColumn();
            Valore1 = new DataGridViewTextBoxColumn();
            salva = new DataGridViewButtonColumn();
            dgVerifiche = new DataGridView();
            DataGridViewTextBoxColumn1 = new DataGridViewTextBoxColumn();
            DataGridViewTextBoxColumn2 = new DataGridViewTextBoxColumn();
            Min = new DataGridViewTextBoxColumn();
            Max = new DataGridViewTextBoxColumn();
            GroupBox1 = new GroupBox();
            GroupBox2 = new GroupBox();
            GroupBox3 = new GroupBox();
            label1 = new Label();
            TextBoxNomeTracciato = new TextBox();
            richTextBox1 = new RichTextBox();
            ((System.ComponentModel.ISupportInitialize)dgProgressive).BeginInit();
            ((System.ComponentModel.ISupportInitialize)dgEdit).BeginInit();
            ((System.ComponentModel.ISupportInitialize)dgVerifiche).BeginInit();
            GroupBox1.SuspendLayout();
            GroupBox2.SuspendLayout();
            GroupBox3.SuspendLayout();
            SuspendLayout();
            // 
            // imageList1
            // 
            imageList1.ColorDepth = ColorDepth.Depth8Bit;
            imageList1.ImageStream = (ImageListStreamer)resources.GetObject("imageList1.ImageStream");
            imageList1.TransparentColor = System.Drawing.Color.Transparent;
            imageList1.Images.SetKeyName(0, "LINEDARK.png");
            imageList1.Images.SetKeyName(1, "OK");
            imageList1.Images.SetKeyName(2, "KO");
            imageList1.Images.SetKeyName(3, "DOC");
            // 
            // btVerifica
            // 
            btVerifica.Location = new System.Drawing.Point(395, 8);
            btVerifica.Margin = new Padding(4, 5, 4, 5);
            btVerifica.Name = "btVerifica";
            btVerifica.Size = new System.Drawing.Size(144, 30);
            btVerifica.TabIndex = 33;
            btVerifica.Text = "Aggiorna Report";
            btVerifica.UseVisualStyleBackColor = true;
            btVerifica.Click += new EventHandler(this.btVerifica_Click);
            // 
            // treeView1
            // 
            treeView1.ImageKey = "NO.png";
            treeView1.ImageList = imageList1;
            treeView1.Location = new System.Drawing.Point(14, 72);
            treeView1.Name = "treeView1";
            treeView1.SelectedImageIndex = 1;
            treeView1.Size = new System.Drawing.Size(369, 430);
            treeView1.TabIndex = 47;
            this.treeView1.AfterSelect += new TreeViewEventHandler(this.treeView1_AfterSelect);
            this.treeView1.NodeMouseClick += new TreeNodeMouseClickEventHandler(this.treeView1_NodeMouseClick);
            // 
            // btInserisciTab
            // 
            btInserisciTab.Location = new System.Drawing.Point(546, 8);
            btInserisciTab.Name = "btInserisciTab";
            btInserisciTab.Size = new System.Drawing.Size(144, 30);
            btInserisciTab.TabIndex = 48;
            btInserisciTab.Text = "Inserisci tabella";
            btInserisciTab.UseVisualStyleBackColor = true;
            btInserisciTab.Click += new EventHandler(this.btInserisciTab_Click_1);
            // 
            // lblTipoEnt
            // 
            lblTipoEnt.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Right);
            lblTipoEnt.Font = new System.Drawing.Font("Segoe UI", 12.0f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, (byte)0);
            lblTipoEnt.ImageAlign = System.Drawing.ContentAlignment.MiddleRight;
            lblTipoEnt.Location = new System.Drawing.Point(582, 41);
            lblTipoEnt.Name = "lblTipoEnt";
            lblTipoEnt.Size = new System.Drawing.Size(410, 28);
            lblTipoEnt.TabIndex = 11;
            lblTipoEnt.Text = "Tipo entità";
            lblTipoEnt.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // dgProgressive
            // 
            dgProgressive.AllowUserToAddRows = false;
            dgProgressive.AllowUserToDeleteRows = false;
            dgProgressive.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            dgProgressive.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dgProgressive.Columns.AddRange(new DataGridViewColumn[] { Dato, Valore });
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.InactiveCaption;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Segoe UI", 9.0f);
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.False;
            dgProgressive.DefaultCellStyle = dataGridViewCellStyle1;
            dgProgressive.Location = new System.Drawing.Point(6, 26);
            dgProgressive.Name = "dgProgressive";
            dgProgressive.ReadOnly = true;
            dgProgressive.RowHeadersVisible = false;
            dgProgressive.RowHeadersWidth = 51;
            dgProgressive.SelectionMode = DataGridViewSelectionMode.CellSelect;
            dgProgressive.Size = new System.Drawing.Size(591, 265);
            dgProgressive.TabIndex = 1;
            // 
            // Dato
            // 
            Dato.HeaderText = "Dato";
            Dato.MinimumWidth = 6;
            Dato.Name = "Dato";
            Dato.ReadOnly = true;
            Dato.Width = 200;
            // 
            // Valore
            // 
            Valore.HeaderText = "Valore";
            Valore.MinimumWidth = 6;
            Valore.Name = "Valore";
            Valore.ReadOnly = true;
            Valore.Width = 250;
            // 
            // dgEdit
            // 
            dgEdit.AllowUserToAddRows = false;
            dgEdit.AllowUserToDeleteRows = false;
            dgEdit.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            dgEdit.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dgEdit.Columns.AddRange(new DataGridViewColumn[] { Dato1, Valore1, salva });
            dgEdit.Location = new System.Drawing.Point(6, 26);
            dgEdit.Name = "dgEdit";
            dgEdit.RowHeadersVisible = false;
            dgEdit.RowHeadersWidth = 51;
            dgEdit.SelectionMode = DataGridViewSelectionMode.CellSelect;
            dgEdit.Size = new System.Drawing.Size(591, 63);
            dgEdit.TabIndex = 0;
            this.dgEdit.CellContentClick += new DataGridViewCellEventHandler(this.dgEdit_CellContentClick);
            // 
            // Dato1
            // 
            Dato1.HeaderText = "Dato";
            Dato1.MinimumWidth = 6;
            Dato1.Name = "Dato1";
            Dato1.Width = 200;
            // 
            // Valore1
            // 
            Valore1.HeaderText = "Valore";
            Valore1.MinimumWidth = 6;
            Valore1.Name = "Valore1";
            Valore1.Width = 250;
            // 
            // salva
            // 
            salva.HeaderText = "";
            salva.MinimumWidth = 6;
            salva.Name = "salva";
            salva.Width = 125;
            // 
            // dgVerifiche
            // 
            dgVerifiche.AllowUserToAddRows = false;
            dgVerifiche.AllowUserToDeleteRows = false;
            dgVerifiche.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            dgVerifiche.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dgVerifiche.Columns.AddRange(new DataGridViewColumn[] { DataGridViewTextBoxColumn1, DataGridViewTextBoxColumn2, Min, Max });
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.InactiveCaption;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Segoe UI", 9.0f);
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            dgVerifiche.DefaultCellStyle = dataGridViewCellStyle2;
            dgVerifiche.Location = new System.Drawing.Point(6, 26);
            dgVerifiche.MultiSelect = false;
            dgVerifiche.Name = "dgVerifiche";
            dgVerifiche.ReadOnly = true;
            dgVerifiche.RowHeadersVisible = false;
            dgVerifiche.RowHeadersWidth = 51;
            dgVerifiche.SelectionMode = DataGridViewSelectionMode.CellSelect;
            dgVerifiche.Size = new System.Drawing.Size(591, 314);
            dgVerifiche.TabIndex = 2;
            this.dgVerifiche.CellContentClick += new DataGridViewCellEventHandler(this.dgVerifiche_CellContentClick);
            // 
            // DataGridViewTextBoxColumn1
            // 
            DataGridViewTextBoxColumn1.HeaderText = "Verifica";
            DataGridViewTextBoxColumn1.MinimumWidth = 6;
            DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1";
            DataGridViewTextBoxColumn1.ReadOnly = true;
            DataGridViewTextBoxColumn1.Width = 250;
            // 
            // DataGridViewTextBoxColumn2
            // 
            DataGridViewTextBoxColumn2.HeaderText = "Valore";
            DataGridViewTextBoxColumn2.MinimumWidth = 6;
            DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2";
            DataGridViewTextBoxColumn2.ReadOnly = true;
            DataGridViewTextBoxColumn2.Width = 125;
            // 
            // Min
            // 
            Min.HeaderText = "Min";
            Min.MinimumWidth = 6;
            Min.Name = "Min";
            Min.ReadOnly = true;
            Min.Width = 125;
            // 
            // Max
            // 
            Max.HeaderText = "Max";
            Max.MinimumWidth = 6;
            Max.Name = "Max";
            Max.ReadOnly = true;
            Max.Width = 125;
            // 
            // GroupBox1
            // 
            GroupBox1.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            GroupBox1.Controls.Add(dgProgressive);
            GroupBox1.Location = new System.Drawing.Point(389, 72);
            GroupBox1.Name = "GroupBox1";
            GroupBox1.Size = new System.Drawing.Size(603, 297);
            GroupBox1.TabIndex = 12;
            GroupBox1.TabStop = false;
            GroupBox1.Text = "Dati geometrici";
            // 
            // GroupBox2
            // 
            GroupBox2.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            GroupBox2.Controls.Add(dgEdit);
            GroupBox2.Location = new System.Drawing.Point(389, 375);
            GroupBox2.Name = "GroupBox2";
            GroupBox2.Size = new System.Drawing.Size(603, 95);
            GroupBox2.TabIndex = 13;
            GroupBox2.TabStop = false;
            GroupBox2.Text = "Dati editabili";
            // 
            // GroupBox3
            // 
            GroupBox3.Anchor = (AnchorStyles)(AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right);
            GroupBox3.Controls.Add(dgVerifiche);
            GroupBox3.Location = new System.Drawing.Point(389, 476);
            GroupBox3.Name = "GroupBox3";
            GroupBox3.Size = new System.Drawing.Size(603, 346);
            GroupBox3.TabIndex = 14;
            GroupBox3.TabStop = false;
            GroupBox3.Text = "Verifiche";
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(14, 8);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(69, 20);
            label1.TabIndex = 50;
            label1.Text = "Tracciato";
            // 
            // TextBoxNomeTracciato
            // 
            TextBoxNomeTracciato.BackColor = System.Drawing.SystemColors.Window;
            TextBoxNomeTracciato.Location = new System.Drawing.Point(14, 31);
            TextBoxNomeTracciato.Name = "TextBoxNomeTracciato";
            TextBoxNomeTracciato.ReadOnly = true;
            TextBoxNomeTracciato.Size = new System.Drawing.Size(369, 27);
            TextBoxNomeTracciato.TabIndex = 51;
            // 
            // richTextBox1
            // 
            richTextBox1.Location = new System.Drawing.Point(14, 508);
            richTextBox1.Name = "richTextBox1";
            richTextBox1.Size = new System.Drawing.Size(369, 308);
            richTextBox1.TabIndex = 52;
            richTextBox1.Text = "";
            // 
            // FormMostraRisultatiAnalisi
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(8.0f, 20.0f);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(richTextBox1);
            Controls.Add(TextBoxNomeTracciato);
            Controls.Add(label1);
            Controls.Add(btVerifica);
            Controls.Add(btInserisciTab);
            Controls.Add(treeView1);
            Controls.Add(GroupBox1);
            Controls.Add(GroupBox2);
            Controls.Add(GroupBox3);
            Controls.Add(lblTipoEnt);
            Name = "FormMostraRisultatiAnalisi";
            Size = new System.Drawing.Size(1007, 838);
            ((System.ComponentModel.ISupportInitialize)dgProgressive).EndInit();
            ((System.ComponentModel.ISupportInitialize)dgEdit).EndInit();
            ((System.ComponentModel.ISupportInitialize)dgVerifiche).EndInit();
            GroupBox1.ResumeLayout(false);
            GroupBox2.ResumeLayout(false);
            GroupBox3.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

    }
}
