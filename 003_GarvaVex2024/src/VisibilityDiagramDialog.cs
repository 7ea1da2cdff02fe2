/*
 * A modal dialog that gathers the settings for a visibility diagram: diagram kind, road class,
 * lane number and width, a widening flag, two profiles picked through sdFunz.selDiagramma, two
 * input report paths and one output path. The caller creates the form and calls Display, which
 * blocks until the OK or Cancel handler hides the form, then reads Status and the public fields.
 * The OK handler copies control values into those fields and sets Status to OK only when its
 * checks pass. Each profile button shows a tick picture only while its profile is set.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.ApplicationServices;

namespace GarvaVex2024
{
    public partial class VisibilityDiagramDialog : Form
    {
        public enum status
        {
            OK,
            CANCEL
        }
        /// <summary>
        /// Starts as CANCEL, so closing the window from the title bar, without either button,
        /// reports a cancel.
        /// </summary>
        public status Status = status.CANCEL;

        public string tipoDiagramma = "";
        public string classeStrada = "";
        public Profile selVel = null;
        public Profile selAlt = null;
        public string nfAndata = "";
        public string nfRitorno = "";
        public string nfArresto = "";
        /// <summary>
        /// Filled from the lane spinner, which is limited to 1..5, so it holds text such as "3".
        /// </summary>
        public string corsia = "1";
        public double largCorsia = 3.75;
        public bool calcAllarg = false;

        public GarvaVex2024Class sdFunz = new GarvaVex2024Class();

        public VisibilityDiagramDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Hide in either button handler ends the modal ShowDialog call, so Status is final when it
        /// is returned.
        /// </summary>
        public status Display()
        {
            ShowDialog();
            return Status;
        }

        private void button1_Click(object sender, EventArgs e)
        {
            try
            {
                if (rdArresto.Checked)
                {
                    // The road class is only set for stopping diagrams; for the other kinds it is
                    // cleared.
                    tipoDiagramma = "Arresto";
                    if(rdAutostrada.Checked)
                        classeStrada = "Cat. A (Autostrada Extraurbana)";
                    else
                        classeStrada = "Cat. B (Extraurbana Principale)";
                }
                else
                {
                    if(rdSorpasso.Checked)
                        tipoDiagramma = "Sorpasso";
                    else
                        tipoDiagramma = "Corsia";
                    classeStrada = "";
                }

                if (ckAllarg.Checked)
                    calcAllarg = true;
                else
                    calcAllarg = false;

                corsia = txtCorsia.Value.ToString();
                // Commas become dots so "3,50" parses as 3.5 under the invariant culture; text
                // that is not a number throws FormatException, caught below, but the fields set
                // above stay changed.
                largCorsia = double.Parse(txtLargCorsia.Text.Replace(",", "."), CultureInfo.InvariantCulture);
                // lettura e controllo file report
                if (txtAndata.Text != "" || txtRitorno.Text != "")
                {
                    // At least one of the two reports must be chosen; the output path for stopping
                    // data may stay empty.
                    nfAndata = txtAndata.Text;
                    nfRitorno = txtRitorno.Text;
                    nfArresto = txtArresto.Text;
                    // preleva i profili
                    if(selVel != null && (tipoDiagramma != "Arresto" || selAlt != null))
                    {
                        // Reached only when a velocity profile is set and, for stopping diagrams,
                        // an altimetric profile as well.
                        Status = status.OK;
                        Hide();
                    }
                    else
                    {
                        MessageBox.Show("Selezionare entrambi i profili velocità e altimetria");
                    }
                }
                else
                {
                    MessageBox.Show("Selezionare report andata e\\o ritorno");
                }
            }
            catch (SystemException ex)
            {
                // The message shows the exception text.
                MessageBox.Show("Errore lettura dati (" + ex.Message + ")"); 
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            Status = status.CANCEL;
            Hide();
        }

        private void VisibilityDiagramDialog_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Road class and altimetric profile matter only for stopping diagrams, so their controls
        /// are enabled only while Arresto is checked; a profile chosen earlier stays in selAlt.
        /// </summary>
        private void rdArresto_CheckedChanged(object sender, EventArgs e)
        {
            if (rdArresto.Checked)
            {
                groupBox2.Enabled = true;
                btProfAlt.Enabled = true;
            }
            else
            {
                groupBox2.Enabled = false;
                btProfAlt.Enabled = false;
            }
        }

        private void btDiagramma_Click(object sender, EventArgs e)
        {
            // The tick is hidden first, so a failed or cancelled pick that returns null leaves it
            // hidden and clears selVel.
            pbDiagVel.Visible = false;
            selVel = sdFunz.selDiagramma("Selezionare Diagramma Velocità");
            if(selVel != null)
                pbDiagVel.Visible = true;
        }

        private void btProfAlt_Click(object sender, EventArgs e)
        {
            pbProfAlt.Visible = false;
            selAlt = sdFunz.selDiagramma("Selezionare Profilo Altimetrico");
            if(selAlt != null)
                pbProfAlt.Visible = true;
        }

        private void btAndata_Click(object sender, EventArgs e)
        {
            string nomefile = "";

            using (OpenFileDialog openDlg = new OpenFileDialog())
            {
                openDlg.Title = "Selezionare report visibilità andata";
                openDlg.FileName = string.Empty;
                openDlg.Filter = "Report visibilità (*.txt)|*.txt";
                openDlg.AddExtension = true;
                openDlg.CheckFileExists = true;
                // The dialog result is not checked; cancelling leaves FileName empty, as set
                // above, so the text box keeps its previous path.
                openDlg.ShowDialog();
                nomefile = openDlg.FileName;
                if (nomefile != "")
                    txtAndata.Text = nomefile;
            }
        }

        private void btRitorno_Click(object sender, EventArgs e)
        {
            string nomefile = "";

            using (OpenFileDialog openDlg = new OpenFileDialog())
            {
                openDlg.Title = "Selezionare report visibilità ritorno";
                openDlg.FileName = string.Empty;
                openDlg.Filter = "Report visibilità (*.txt)|*.txt";
                openDlg.AddExtension = true;
                openDlg.CheckFileExists = true;
                openDlg.ShowDialog();
                nomefile = openDlg.FileName;
                if (nomefile != "")
                    txtRitorno.Text = nomefile;
            }
        }

        private void btArresto_Click(object sender, EventArgs e)
        {
            string nomefile = "";

            using (SaveFileDialog saveDlg = new SaveFileDialog())
            {
                saveDlg.Title = "Nome file dati arresto";
                saveDlg.FileName = string.Empty;
                saveDlg.Filter = "Dati arresto (*.txt)|*.txt";
                saveDlg.AddExtension = true;
                // The output file may not exist yet, so its existence is not required.
                saveDlg.CheckFileExists = false;
                saveDlg.ShowDialog();
                nomefile = saveDlg.FileName;
                if (nomefile != "")
                    txtArresto.Text = nomefile;
            }
        }
    }
}
