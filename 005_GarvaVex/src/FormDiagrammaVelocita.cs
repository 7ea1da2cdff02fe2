/*
 * Modal dialog that collects the options for a speed diagram: road class, acceleration and which
 * curves to draw. The caller sets tema, sepdec and nomefile_classi_stradali before calling
 * Display, because the form reads them in Load, in the combo handler and in the OK handler.
 * Choosing a class looks up that class in the XML file and pre-fills the acceleration box. OK
 * parses the box into the public output fields and sets Status. Display then returns Status to the
 * caller.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Windows.Forms;
using Autodesk.AutoCAD.Colors;
using System.Xml;
using System.Drawing;

namespace GarvaVex
{
    public partial class FormDiagrammaVelocita : System.Windows.Forms.Form
    {
        public enum status { OK, CANCEL }
        /// <summary>
        /// Starts as CANCEL, so closing the window without pressing either button reports a cancel.
        /// </summary>
        public status Status = status.CANCEL;
        public string roadClass = "";
        public double acceleration;
        /// <summary>
        /// The three show flags below and this one are only ever set to true by the OK handler,
        /// never reset. They hold false only if nothing sets them before Display.
        /// </summary>
        public bool recalcDesignSpeed;
        public bool showVel;
        public bool showVp;
        public bool showRadius;
        /// <summary>
        /// Any value other than 0 gets the light palette in SpeedDiagramDialog_Load.
        /// </summary>
        public int tema = 1; // 0 dark, 1 light
        /// <summary>
        /// Decimal separator the caller expects; the OK handler rewrites the acceleration text to
        /// use it before converting.
        /// </summary>
        public string sepdec;
        /// <summary>
        /// Path of the XML road-class file read whenever the class selection changes.
        /// </summary>
        public string nomefile_classi_stradali = "";


        public FormDiagrammaVelocita()
        {
            InitializeComponent();

        }

        /// <summary>
        /// Blocks until the dialog is hidden by OK or Annulla, or until it is closed, then reports
        /// which outcome Status holds.
        /// </summary>
        public status Display()
        {
            this.ShowDialog();
            return (Status);
        }

        private void button1_Click(object sender, EventArgs e)
        {
            // The rest of the handler runs only when SelectedIndex is above zero; otherwise the
            // user is asked to choose a class.
            if (roadclassCombo.SelectedIndex > 0)
            {
                roadClass = (string)roadclassCombo.SelectedValue;
                try
                {
                    string valstr = accelerationTextBox.Text;
                    if (sepdec == ",")
                    {
                        valstr = valstr.Replace(".", ",");
                    }
                    else
                    {
                        valstr = valstr.Replace(",", ".");
                    }
                    acceleration = Convert.ToDouble(valstr);
                    // Scales the m/s² input by 12.96, e.g. 0.5 becomes 6.48.
                    acceleration = 12.96 * acceleration;
                    if (recalculateCheckBox.Checked)
                    {
                        recalcDesignSpeed = true;
                    }
                    if (velocitaCheckBox.Checked)
                    {
                        showVel = true;
                    }
                    if (VpCheckBox.Checked)
                    {
                        showVp = true;
                    }
                    if (raggiCheckBox.Checked)
                    {
                        showRadius = true;
                    }
                    Status = status.OK;
                    // Hiding a modal form ends ShowDialog, so Display returns with Status OK and
                    // the fields filled.
                    this.Hide();
                }
                catch (SystemException)
                {
                    // A FormatException or OverflowException from the conversion lands here.
                    // Status stays unchanged and the dialog stays open.
                    System.Windows.Forms.MessageBox.Show("Inserire un valore numerico per l'accelerazione");
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Selezionare una classe stradale");
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            Status = status.CANCEL;
            this.Hide();
        }

        /// <summary>
        /// Applies the dark palette when tema is 0, and the light one otherwise, before the form is
        /// first shown.
        /// </summary>
        private void SpeedDiagramDialog_Load(object sender, System.EventArgs e)
        {
            if (tema == 0)
            {
                this.BackColor = System.Drawing.Color.FromArgb(33, 40, 48);
                this.button1.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                this.button1.ForeColor = System.Drawing.Color.White;
                this.button2.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                this.button2.ForeColor = System.Drawing.Color.White;
                this.label1.ForeColor = System.Drawing.Color.White;
                this.label2.ForeColor = System.Drawing.Color.White;
                this.roadclassCombo.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                this.roadclassCombo.ForeColor = System.Drawing.Color.White;
                this.accelerationTextBox.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                this.accelerationTextBox.ForeColor = System.Drawing.Color.White;
                this.groupBox1.ForeColor = System.Drawing.Color.White;
                this.recalculateCheckBox.ForeColor = System.Drawing.Color.White;
                this.velocitaCheckBox.ForeColor = System.Drawing.Color.White;
                this.VpCheckBox.ForeColor = System.Drawing.Color.White;
                this.raggiCheckBox.ForeColor = System.Drawing.Color.White;
            }
            else
            {
                this.BackColor = System.Drawing.Color.FromArgb(245, 245, 245);
                this.button1.BackColor = System.Drawing.Color.FromArgb(245, 245, 245);
                this.button1.ForeColor = System.Drawing.Color.Black;
                this.button2.BackColor = System.Drawing.Color.FromArgb(245, 245, 245);
                this.button2.ForeColor = System.Drawing.Color.Black;
                this.label1.ForeColor = System.Drawing.Color.Black;
                this.label2.ForeColor = System.Drawing.Color.Black;
                this.roadclassCombo.BackColor = System.Drawing.Color.White;
                this.roadclassCombo.ForeColor = System.Drawing.Color.Black;
                this.accelerationTextBox.BackColor = System.Drawing.Color.White;
                this.accelerationTextBox.ForeColor = System.Drawing.Color.Black;
                this.groupBox1.ForeColor = System.Drawing.Color.Black;
                this.recalculateCheckBox.ForeColor = System.Drawing.Color.Black;
                this.velocitaCheckBox.ForeColor = System.Drawing.Color.Black;
                this.VpCheckBox.ForeColor = System.Drawing.Color.Black;
                this.raggiCheckBox.ForeColor = System.Drawing.Color.Black;
            }
        }

        private void roadclassCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // set acceleration, coefficiente frenatura:
            if (roadclassCombo.SelectedIndex > 0)
            {
                roadClass = (string)roadclassCombo.SelectedValue;
                try
                {
                    // Scans each classe element and takes the first whose descrizione attribute
                    // matches the selected class. It then reads forward until an Acc element,
                    // whose text replaces the box content, or until the next classe element, which
                    // ends the search. If no Acc is found, the box keeps its current text.
                    using (System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(nomefile_classi_stradali))
                    {
                        // Stops the reader from resolving external resources referenced by the
                        // file.
                        reader.XmlResolver = null;
                        bool stop = false;
                        while (reader.ReadToFollowing("classe") && !stop)
                        {
                            if (reader.GetAttribute("descrizione") == roadClass)
                            {
                                bool stop2 = false;
                                while (reader.Read() && !stop2)
                                {
                                    if (reader.NodeType == XmlNodeType.Element)
                                    {
                                        switch (reader.Name)
                                        {
                                            case "Acc":
                                                accelerationTextBox.Text = reader.ReadElementContentAsString();
                                                stop2 = true;
                                                break;
                                            case "classe":
                                                stop2 = true;
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }
                                stop = true;
                            }
                        }
                    }
                }
                catch (SystemException)
                {
                    // A missing file, malformed XML or other SystemException ends up here, leaving
                    // the acceleration box as it was.
                    System.Windows.Forms.MessageBox.Show("Errore lettura file configurazione classi stradali: dato accelerazione");
                }
            }
        }

        private void label1_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// The design-speed and curvature diagrams depend on recalculation. Unchecking clears and
        /// disables both boxes. Re-checking enables them again but leaves them unchecked.
        /// </summary>
        private void recalculateCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            if (recalculateCheckBox.Checked)
            {
                VpCheckBox.Enabled = true;
                raggiCheckBox.Enabled = true;
            }
            else
            {
                VpCheckBox.Checked = false;
                raggiCheckBox.Checked = false;
                VpCheckBox.Enabled = false;
                raggiCheckBox.Enabled = false;
            }
        }
    }
}
