using System;
using System.Collections.Generic;
using System.Runtime.Versioning;
using System.Windows.Forms;

namespace GarvaVex
{
    [SupportedOSPlatform("windows")]
    partial class FormDiagrammaVelocita
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Pulire le risorse in uso.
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormDiagrammaVelocita));
            this.button1 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.roadclassCombo = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.accelerationTextBox = new System.Windows.Forms.TextBox();
            this.recalculateCheckBox = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.raggiCheckBox = new System.Windows.Forms.CheckBox();
            this.VpCheckBox = new System.Windows.Forms.CheckBox();
            this.velocitaCheckBox = new System.Windows.Forms.CheckBox();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(15, 266);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(112, 23);
            this.button1.TabIndex = 0;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // button2
            // 
            this.button2.Location = new System.Drawing.Point(158, 266);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(114, 23);
            this.button2.TabIndex = 1;
            this.button2.Text = "Annulla";
            this.button2.UseVisualStyleBackColor = true;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // roadclassCombo
            // 
            this.roadclassCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.roadclassCombo.FormattingEnabled = true;
            this.roadclassCombo.Items.AddRange(new object[] {
            "A",
            "B",
            "C"});
            this.roadclassCombo.Location = new System.Drawing.Point(15, 28);
            this.roadclassCombo.Name = "roadclassCombo";
            this.roadclassCombo.Size = new System.Drawing.Size(258, 21);
            this.roadclassCombo.TabIndex = 2;
            this.roadclassCombo.SelectedIndexChanged += new System.EventHandler(this.roadclassCombo_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(80, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Classe Stradale";
            this.label1.Click += new System.EventHandler(this.label1_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 63);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(101, 13);
            this.label2.TabIndex = 4;
            this.label2.Text = "Accelerazione m/s2";
            // 
            // accelerationTextBox
            // 
            this.accelerationTextBox.Location = new System.Drawing.Point(15, 80);
            this.accelerationTextBox.Name = "accelerationTextBox";
            this.accelerationTextBox.Size = new System.Drawing.Size(258, 20);
            this.accelerationTextBox.TabIndex = 5;
            // 
            // recalculateCheckBox
            // 
            this.recalculateCheckBox.AutoSize = true;
            this.recalculateCheckBox.Checked = true;
            this.recalculateCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
            this.recalculateCheckBox.Location = new System.Drawing.Point(15, 115);
            this.recalculateCheckBox.Name = "recalculateCheckBox";
            this.recalculateCheckBox.Size = new System.Drawing.Size(165, 17);
            this.recalculateCheckBox.TabIndex = 6;
            this.recalculateCheckBox.Text = "Ricalcola Velocità di Progetto";
            this.recalculateCheckBox.UseVisualStyleBackColor = true;
            this.recalculateCheckBox.CheckedChanged += new System.EventHandler(this.recalculateCheckBox_CheckedChanged);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.raggiCheckBox);
            this.groupBox1.Controls.Add(this.VpCheckBox);
            this.groupBox1.Controls.Add(this.velocitaCheckBox);
            this.groupBox1.Location = new System.Drawing.Point(15, 149);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(257, 94);
            this.groupBox1.TabIndex = 9;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Diagrammi";
            // 
            // raggiCheckBox
            // 
            this.raggiCheckBox.AutoSize = true;
            this.raggiCheckBox.Location = new System.Drawing.Point(6, 65);
            this.raggiCheckBox.Name = "raggiCheckBox";
            this.raggiCheckBox.Size = new System.Drawing.Size(72, 17);
            this.raggiCheckBox.TabIndex = 11;
            this.raggiCheckBox.Text = "Curvature";
            this.raggiCheckBox.UseVisualStyleBackColor = true;
            // 
            // VpCheckBox
            // 
            this.VpCheckBox.AutoSize = true;
            this.VpCheckBox.Location = new System.Drawing.Point(6, 42);
            this.VpCheckBox.Name = "VpCheckBox";
            this.VpCheckBox.Size = new System.Drawing.Size(118, 17);
            this.VpCheckBox.TabIndex = 10;
            this.VpCheckBox.Text = "Velocità di Progetto";
            this.VpCheckBox.UseVisualStyleBackColor = true;
            // 
            // velocitaCheckBox
            // 
            this.velocitaCheckBox.AutoSize = true;
            this.velocitaCheckBox.Checked = true;
            this.velocitaCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
            this.velocitaCheckBox.Location = new System.Drawing.Point(6, 19);
            this.velocitaCheckBox.Name = "velocitaCheckBox";
            this.velocitaCheckBox.Size = new System.Drawing.Size(64, 17);
            this.velocitaCheckBox.TabIndex = 9;
            this.velocitaCheckBox.Text = "Velocità";
            this.velocitaCheckBox.UseVisualStyleBackColor = true;
            // 
            // SpeedDiagramDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(288, 307);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.recalculateCheckBox);
            this.Controls.Add(this.accelerationTextBox);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.roadclassCombo);
            this.Controls.Add(this.button2);
            this.Controls.Add(this.button1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SpeedDiagramDialog";
            this.Text = "Diagramma Velocità";
            this.Load += new System.EventHandler(this.SpeedDiagramDialog_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }





        #endregion

        private Button button1;
        private Button button2;
        public ComboBox roadclassCombo;
        private Label label1;
        private Label label2;
        public TextBox accelerationTextBox;
        public CheckBox recalculateCheckBox;
        private GroupBox groupBox1;
        public CheckBox raggiCheckBox;
        public CheckBox VpCheckBox;
        private CheckBox velocitaCheckBox;
    }
}
