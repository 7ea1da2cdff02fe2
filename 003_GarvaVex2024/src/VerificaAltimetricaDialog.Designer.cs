namespace GarvaVex2024
{
    partial class VerificaAltimetricaDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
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
            this.pictureBoxProfilo.Image = global::GarvaVex2024.Properties.Resources.OK;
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
            this.pictureBoxVelocita.Image = global::GarvaVex2024.Properties.Resources.OK;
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
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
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

        #endregion
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.Label label1;
        public System.Windows.Forms.ComboBox alignmentCombo;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.PictureBox pictureBoxProfilo;
        private System.Windows.Forms.PictureBox pictureBoxVelocita;
        private System.Windows.Forms.Label label2;
        public System.Windows.Forms.ComboBox roadclassCombo;
        private System.Windows.Forms.Button btProfAlt;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button btDiagramma;
        private System.Windows.Forms.Label label4;
    }
}
