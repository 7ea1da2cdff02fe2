/*
 * Collects the inputs of the visibility diagram in a modal dialog: diagram kind, road class,
 * report paths, lane data and the speed and altimetric profiles picked in the drawing. The profile
 * buttons fill selVel and selAlt through sdFunz.selDiagramma, and the file buttons fill the path
 * text boxes. The OK button copies the controls into the public fields, checks them, and hides the
 * form with Status OK; Cancel hides it with Status CANCEL. The Load handler paints every control
 * for the dark or light tema before the form appears.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.Civil.DatabaseServices;

namespace GarvaVex
{
    /// <summary>
    /// Input dialog of the visibility diagram. The caller sets tema and tipoCalcolo ("S", "R" or
    /// "C") and may disable controls before Display; the public fields are read only on acceptance.
    /// </summary>
    public partial class FormDiagrammaVisibilita : Form
    {
        public enum status
        {
            OK,
            CANCEL
        }
        /// <summary>
        /// Stays CANCEL until the OK button accepts the data, so a form closed from its frame on
        /// first use reads as a cancel.
        /// </summary>
        public status Status = status.CANCEL;
        public int tema = 1; // 0 scuro, 1 chiaro
        public string tipoCalcolo = "S";

        public string tipoDiagramma = "";
        public string classeStrada = "";
        public Profile selVel = null;
        public Profile selAlt = null;
        public string nfAndata = "";
        public string nfRitorno = "";
        public string nfArresto = "";
        public string corsia = "1";
        public double largCorsia = 3.75;
        public bool calcAllarg = false;

        public GarvaVexClass sdFunz = new GarvaVexClass();

        public FormDiagrammaVisibilita()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Shows the form modally. The status is returned cast to DialogResult, as the callers
        /// compare it: OK (0) becomes DialogResult.None.
        /// </summary>
        public DialogResult Display()
        {
            ShowDialog();
            return (DialogResult)Status;
        }

        private void button1_Click(object sender, EventArgs e)
        {
            try
            {
                // Only the Arresto diagram carries a road class: Autostrada gives Cat. A, any
                // other choice Cat. B.
                if (rdArresto.Checked)
                {
                    tipoDiagramma = "Arresto";
                    if (rdAutostrada.Checked)
                        classeStrada = "Cat. A (Autostrada Extraurbana)";
                    else
                        classeStrada = "Cat. B (Extraurbana Principale)";
                }
                else
                {
                    if (rdSorpasso.Checked)
                        tipoDiagramma = "Sorpasso";
                    else
                        tipoDiagramma = "Corsia";
                    // Cleared so a class from an earlier Arresto acceptance does not survive into
                    // a Sorpasso or Corsia run.
                    classeStrada = "";
                }

                calcAllarg = ckAllarg.Checked;

                // The lane number is kept as text, e.g. a control value of 2 becomes "2".
                corsia = txtCorsia.Value.ToString();
                // Replacing the comma lets "3,75" and "3.75" both parse as 3.75 under the
                // invariant culture. Empty or non-numeric text throws and lands in the catch
                // below, with the fields set above already overwritten.
                largCorsia = double.Parse(txtLargCorsia.Text.Replace(",", "."), CultureInfo.InvariantCulture);
                // lettura e controllo file report
                if (txtAndata.Text != "" || txtRitorno.Text != "")
                {
                    // The paths are copied only once at least one report is given; nfArresto may
                    // stay empty.
                    nfAndata = txtAndata.Text;
                    nfRitorno = txtRitorno.Text;
                    nfArresto = txtArresto.Text;
                    // Cycle paths need no profile: their diagram is built from the reports alone.
                    // Otherwise a speed profile is needed, plus an altimetric one for Arresto.
                    if (tipoCalcolo == "C" || (selVel != null && (tipoDiagramma != "Arresto" || selAlt != null)))
                    {
                        Status = status.OK;
                        // Hide ends the ShowDialog in Display while the form object and its public
                        // fields stay available to the caller.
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
                // Parse errors keep the form open, so the user can correct the value and press OK
                // again.
                MessageBox.Show("Errore lettura dati (" + ex.Message + ")");
            }
        }

        private void button2_Click(object sender, EventArgs e)
        {
            Status = status.CANCEL;
            Hide();
        }

        private void FormDiagrammaVisibilita_Load(object sender, EventArgs e)
        {
            // tema 0 gives the dark background; any other value gives the light one.
            BackColor = tema == 0 ? Color.FromArgb(33, 40, 48) : Color.FromArgb(245, 245, 245);
            settaColori(Controls);
        }

        /// <summary>
        /// Recurses into each control's children so that controls inside group boxes are painted
        /// too. Only buttons, text boxes and numeric up-downs get a background colour; every
        /// control gets the fore colour.
        /// </summary>
        private void settaColori(Control.ControlCollection controlli)
        {
            foreach (Control c in controlli)
            {
                if (c is Button || c is TextBox || c is NumericUpDown)
                {
                    c.BackColor = tema == 0 ? Color.FromArgb(59, 68, 83) : (c is Button ? Color.FromArgb(245, 245, 245) : Color.White);
                }
                c.ForeColor = tema == 0 ? Color.White : Color.Black;
                settaColori(c.Controls);
            }
        }

        private void rdArresto_CheckedChanged(object sender, EventArgs e)
        {
            // The altimetric group and its button are enabled only for Arresto, the one case in
            // which OK requires selAlt.
            groupBox2.Enabled = rdArresto.Checked;
            btProfAlt.Enabled = rdArresto.Checked;
        }

        private void btDiagramma_Click(object sender, EventArgs e)
        {
            // The tick is hidden first and selVel is overwritten, so a cancelled pick clears any
            // earlier selection.
            pbDiagVel.Visible = false;
            selVel = sdFunz.selDiagramma("Selezionare Diagramma Velocità");
            if (selVel != null)
                pbDiagVel.Visible = true;
        }

        private void btProfAlt_Click(object sender, EventArgs e)
        {
            pbProfAlt.Visible = false;
            selAlt = sdFunz.selDiagramma("Selezionare Profilo Altimetrico");
            if (selAlt != null)
                pbProfAlt.Visible = true;
        }

        private void btAndata_Click(object sender, EventArgs e)
        {
            // scegliFile makes open dialogs require an existing file, so only existing reports can
            // be chosen.
            string nomefile = scegliFile(new OpenFileDialog(), "Selezionare report visibilità andata", "Report visibilità (*.txt)|*.txt");
            if (nomefile != "")
                txtAndata.Text = nomefile;
        }

        private void btRitorno_Click(object sender, EventArgs e)
        {
            string nomefile = scegliFile(new OpenFileDialog(), "Selezionare report visibilità ritorno", "Report visibilità (*.txt)|*.txt");
            if (nomefile != "")
                txtRitorno.Text = nomefile;
        }

        private void btArresto_Click(object sender, EventArgs e)
        {
            // A save dialog is used because this path names a file to write, which need not exist
            // yet.
            string nomefile = scegliFile(new SaveFileDialog(), "Nome file dati arresto", "Dati arresto (*.txt)|*.txt");
            if (nomefile != "")
                txtArresto.Text = nomefile;
        }

        /// <summary>
        /// FileName starts empty, so a cancelled dialog returns "" and the previous path is kept.
        /// </summary>
        private string scegliFile(FileDialog dlg, string titolo, string filtro)
        {
            // The dialog is disposed here, so each caller passes a new instance.
            using (dlg)
            {
                dlg.Title = titolo;
                dlg.FileName = string.Empty;
                dlg.Filter = filtro;
                dlg.AddExtension = true;
                // Only open dialogs check for an existing file; the save dialog accepts a new
                // name.
                dlg.CheckFileExists = dlg is OpenFileDialog;
                dlg.ShowDialog();
                return dlg.FileName;
            }
        }
    }
}
