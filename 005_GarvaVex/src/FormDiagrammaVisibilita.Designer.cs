namespace GarvaVex
{
    partial class FormDiagrammaVisibilita
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Liberare le risorse in uso.
        /// </summary>
        /// <param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Codice generato da Progettazione Windows Form

        /// <summary>
        /// Metodo necessario per il supporto della finestra di progettazione. Non modificare
        /// il contenuto del metodo con l'editor di codice.
        /// </summary>
        private void InitializeComponent()
        {
            this.button1 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.ckAllarg = new System.Windows.Forms.CheckBox();
            this.rdCorsia = new System.Windows.Forms.RadioButton();
            this.rdSorpasso = new System.Windows.Forms.RadioButton();
            this.rdArresto = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.rdAltra = new System.Windows.Forms.RadioButton();
            this.rdAutostrada = new System.Windows.Forms.RadioButton();
            this.btDiagramma = new System.Windows.Forms.Button();
            this.btProfAlt = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.btAndata = new System.Windows.Forms.Button();
            this.txtAndata = new System.Windows.Forms.TextBox();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btRitorno = new System.Windows.Forms.Button();
            this.txtRitorno = new System.Windows.Forms.TextBox();
            this.pbDiagVel = new System.Windows.Forms.PictureBox();
            this.pbProfAlt = new System.Windows.Forms.PictureBox();
            this.label2 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.txtCorsia = new System.Windows.Forms.NumericUpDown();
            this.txtLargCorsia = new System.Windows.Forms.TextBox();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.btArresto = new System.Windows.Forms.Button();
            this.txtArresto = new System.Windows.Forms.TextBox();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbDiagVel)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbProfAlt)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCorsia)).BeginInit();
            this.groupBox5.SuspendLayout();
            this.SuspendLayout();
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(17, 484);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(112, 23);
            this.button1.TabIndex = 0;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // button2
            // 
            this.button2.Location = new System.Drawing.Point(163, 484);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(114, 23);
            this.button2.TabIndex = 1;
            this.button2.Text = "Annulla";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(14, 234);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(103, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Diagramma velocità:";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.ckAllarg);
            this.groupBox1.Controls.Add(this.rdCorsia);
            this.groupBox1.Controls.Add(this.rdSorpasso);
            this.groupBox1.Controls.Add(this.rdArresto);
            this.groupBox1.Location = new System.Drawing.Point(15, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(260, 94);
            this.groupBox1.TabIndex = 9;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Diagrammi";
            // 
            // ckAllarg
            // 
            this.ckAllarg.AutoSize = true;
            this.ckAllarg.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.ckAllarg.Location = new System.Drawing.Point(129, 71);
            this.ckAllarg.Name = "ckAllarg";
            this.ckAllarg.Size = new System.Drawing.Size(124, 17);
            this.ckAllarg.TabIndex = 15;
            this.ckAllarg.Text = "Calcola allargamento";
            this.ckAllarg.UseVisualStyleBackColor = true;
            // 
            // rdCorsia
            // 
            this.rdCorsia.AutoSize = true;
            this.rdCorsia.Location = new System.Drawing.Point(9, 65);
            this.rdCorsia.Name = "rdCorsia";
            this.rdCorsia.Size = new System.Drawing.Size(91, 17);
            this.rdCorsia.TabIndex = 14;
            this.rdCorsia.Text = "Cambio corsia";
            this.rdCorsia.UseVisualStyleBackColor = true;
            // 
            // rdSorpasso
            // 
            this.rdSorpasso.AutoSize = true;
            this.rdSorpasso.Location = new System.Drawing.Point(9, 42);
            this.rdSorpasso.Name = "rdSorpasso";
            this.rdSorpasso.Size = new System.Drawing.Size(69, 17);
            this.rdSorpasso.TabIndex = 13;
            this.rdSorpasso.Text = "Sorpasso";
            this.rdSorpasso.UseVisualStyleBackColor = true;
            // 
            // rdArresto
            // 
            this.rdArresto.AutoSize = true;
            this.rdArresto.Checked = true;
            this.rdArresto.Location = new System.Drawing.Point(9, 19);
            this.rdArresto.Name = "rdArresto";
            this.rdArresto.Size = new System.Drawing.Size(58, 17);
            this.rdArresto.TabIndex = 12;
            this.rdArresto.TabStop = true;
            this.rdArresto.Text = "Arresto";
            this.rdArresto.UseVisualStyleBackColor = true;
            this.rdArresto.CheckedChanged += new System.EventHandler(this.rdArresto_CheckedChanged);
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.rdAltra);
            this.groupBox2.Controls.Add(this.rdAutostrada);
            this.groupBox2.Location = new System.Drawing.Point(15, 112);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(260, 69);
            this.groupBox2.TabIndex = 10;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Classe Stradale";
            // 
            // rdAltra
            // 
            this.rdAltra.AutoSize = true;
            this.rdAltra.Checked = true;
            this.rdAltra.Location = new System.Drawing.Point(9, 42);
            this.rdAltra.Name = "rdAltra";
            this.rdAltra.Size = new System.Drawing.Size(46, 17);
            this.rdAltra.TabIndex = 0;
            this.rdAltra.TabStop = true;
            this.rdAltra.Text = "Altra";
            this.rdAltra.UseVisualStyleBackColor = true;
            // 
            // rdAutostrada
            // 
            this.rdAutostrada.AutoSize = true;
            this.rdAutostrada.Location = new System.Drawing.Point(9, 19);
            this.rdAutostrada.Name = "rdAutostrada";
            this.rdAutostrada.Size = new System.Drawing.Size(76, 17);
            this.rdAutostrada.TabIndex = 0;
            this.rdAutostrada.Text = "Autostrada";
            this.rdAutostrada.UseVisualStyleBackColor = true;
            // 
            // btDiagramma
            // 
            this.btDiagramma.Location = new System.Drawing.Point(141, 225);
            this.btDiagramma.Name = "btDiagramma";
            this.btDiagramma.Size = new System.Drawing.Size(134, 23);
            this.btDiagramma.TabIndex = 11;
            this.btDiagramma.Text = "Seleziona ...";
            this.btDiagramma.UseVisualStyleBackColor = true;
            this.btDiagramma.Click += new System.EventHandler(this.btDiagramma_Click);
            // 
            // btProfAlt
            // 
            this.btProfAlt.Location = new System.Drawing.Point(141, 258);
            this.btProfAlt.Name = "btProfAlt";
            this.btProfAlt.Size = new System.Drawing.Size(134, 23);
            this.btProfAlt.TabIndex = 13;
            this.btProfAlt.Text = "Seleziona ...";
            this.btProfAlt.UseVisualStyleBackColor = true;
            this.btProfAlt.Click += new System.EventHandler(this.btProfAlt_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(14, 265);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(89, 13);
            this.label3.TabIndex = 12;
            this.label3.Text = "Profilo altimetrico:";
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.btAndata);
            this.groupBox3.Controls.Add(this.txtAndata);
            this.groupBox3.Location = new System.Drawing.Point(16, 295);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(260, 53);
            this.groupBox3.TabIndex = 14;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Report visibilità andata (DX)";
            // 
            // btAndata
            // 
            this.btAndata.Location = new System.Drawing.Point(211, 17);
            this.btAndata.Name = "btAndata";
            this.btAndata.Size = new System.Drawing.Size(43, 23);
            this.btAndata.TabIndex = 1;
            this.btAndata.Text = "...";
            this.btAndata.UseVisualStyleBackColor = true;
            this.btAndata.Click += new System.EventHandler(this.btAndata_Click);
            // 
            // txtAndata
            // 
            this.txtAndata.Location = new System.Drawing.Point(6, 19);
            this.txtAndata.Name = "txtAndata";
            this.txtAndata.ReadOnly = true;
            this.txtAndata.Size = new System.Drawing.Size(199, 20);
            this.txtAndata.TabIndex = 0;
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.btRitorno);
            this.groupBox4.Controls.Add(this.txtRitorno);
            this.groupBox4.Location = new System.Drawing.Point(16, 354);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(260, 53);
            this.groupBox4.TabIndex = 15;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Report visibilità ritorno (SX)";
            // 
            // btRitorno
            // 
            this.btRitorno.Location = new System.Drawing.Point(211, 17);
            this.btRitorno.Name = "btRitorno";
            this.btRitorno.Size = new System.Drawing.Size(43, 23);
            this.btRitorno.TabIndex = 1;
            this.btRitorno.Text = "...";
            this.btRitorno.UseVisualStyleBackColor = true;
            this.btRitorno.Click += new System.EventHandler(this.btRitorno_Click);
            // 
            // txtRitorno
            // 
            this.txtRitorno.Location = new System.Drawing.Point(6, 19);
            this.txtRitorno.Name = "txtRitorno";
            this.txtRitorno.ReadOnly = true;
            this.txtRitorno.Size = new System.Drawing.Size(199, 20);
            this.txtRitorno.TabIndex = 0;
            // 
            // pbDiagVel
            // 
            this.pbDiagVel.Image = global::GarvaVex.Properties.Resources.OK;
            this.pbDiagVel.Location = new System.Drawing.Point(117, 227);
            this.pbDiagVel.Margin = new System.Windows.Forms.Padding(2);
            this.pbDiagVel.Name = "pbDiagVel";
            this.pbDiagVel.Size = new System.Drawing.Size(20, 21);
            this.pbDiagVel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pbDiagVel.TabIndex = 16;
            this.pbDiagVel.TabStop = false;
            this.pbDiagVel.Visible = false;
            // 
            // pbProfAlt
            // 
            this.pbProfAlt.Image = global::GarvaVex.Properties.Resources.OK;
            this.pbProfAlt.Location = new System.Drawing.Point(117, 258);
            this.pbProfAlt.Margin = new System.Windows.Forms.Padding(2);
            this.pbProfAlt.Name = "pbProfAlt";
            this.pbProfAlt.Size = new System.Drawing.Size(20, 21);
            this.pbProfAlt.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pbProfAlt.TabIndex = 17;
            this.pbProfAlt.TabStop = false;
            this.pbProfAlt.Visible = false;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(13, 195);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(39, 13);
            this.label2.TabIndex = 18;
            this.label2.Text = "Corsia:";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(142, 195);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(65, 13);
            this.label4.TabIndex = 18;
            this.label4.Text = "Larg. corsia:";
            // 
            // txtCorsia
            // 
            this.txtCorsia.Location = new System.Drawing.Point(58, 188);
            this.txtCorsia.Maximum = new decimal(new int[] {
            5,
            0,
            0,
            0});
            this.txtCorsia.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.txtCorsia.Name = "txtCorsia";
            this.txtCorsia.Size = new System.Drawing.Size(38, 20);
            this.txtCorsia.TabIndex = 19;
            this.txtCorsia.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // txtLargCorsia
            // 
            this.txtLargCorsia.Location = new System.Drawing.Point(209, 188);
            this.txtLargCorsia.Name = "txtLargCorsia";
            this.txtLargCorsia.Size = new System.Drawing.Size(66, 20);
            this.txtLargCorsia.TabIndex = 20;
            this.txtLargCorsia.Text = "3.75";
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.btArresto);
            this.groupBox5.Controls.Add(this.txtArresto);
            this.groupBox5.Location = new System.Drawing.Point(17, 413);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(260, 53);
            this.groupBox5.TabIndex = 21;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "Dati arresto (output)";
            // 
            // btArresto
            // 
            this.btArresto.Location = new System.Drawing.Point(211, 17);
            this.btArresto.Name = "btArresto";
            this.btArresto.Size = new System.Drawing.Size(43, 23);
            this.btArresto.TabIndex = 1;
            this.btArresto.Text = "...";
            this.btArresto.UseVisualStyleBackColor = true;
            this.btArresto.Click += new System.EventHandler(this.btArresto_Click);
            // 
            // txtArresto
            // 
            this.txtArresto.Location = new System.Drawing.Point(6, 19);
            this.txtArresto.Name = "txtArresto";
            this.txtArresto.ReadOnly = true;
            this.txtArresto.Size = new System.Drawing.Size(199, 20);
            this.txtArresto.TabIndex = 0;
            // 
            // FormDiagrammaVisibilita
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(288, 519);
            this.Controls.Add(this.groupBox5);
            this.Controls.Add(this.txtLargCorsia);
            this.Controls.Add(this.txtCorsia);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.pbProfAlt);
            this.Controls.Add(this.pbDiagVel);
            this.Controls.Add(this.groupBox4);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.btProfAlt);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.btDiagramma);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.button2);
            this.Controls.Add(this.button1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormDiagrammaVisibilita";
            this.Text = "Diagramma Visibilità";
            this.Load += new System.EventHandler(this.FormDiagrammaVisibilita_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbDiagVel)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbProfAlt)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCorsia)).EndInit();
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.GroupBox groupBox2;
        public System.Windows.Forms.Button btDiagramma;
        public System.Windows.Forms.Button btProfAlt;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.Button btAndata;
        private System.Windows.Forms.TextBox txtAndata;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Button btRitorno;
        private System.Windows.Forms.TextBox txtRitorno;
        public System.Windows.Forms.RadioButton rdCorsia;
        public System.Windows.Forms.RadioButton rdSorpasso;
        private System.Windows.Forms.RadioButton rdArresto;
        private System.Windows.Forms.RadioButton rdAltra;
        public System.Windows.Forms.RadioButton rdAutostrada;
        private System.Windows.Forms.PictureBox pbDiagVel;
        private System.Windows.Forms.PictureBox pbProfAlt;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown txtCorsia;
        public System.Windows.Forms.TextBox txtLargCorsia;
        public System.Windows.Forms.CheckBox ckAllarg;
        private System.Windows.Forms.GroupBox groupBox5;
        private System.Windows.Forms.Button btArresto;
        private System.Windows.Forms.TextBox txtArresto;
    }
}
