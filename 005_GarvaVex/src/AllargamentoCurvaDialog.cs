/*
 * Modal Windows Forms dialog that collects a road class and lane data (lane count, lane width,
 * carriageway distance, widening reduction) and hands them back through public fields. A caller
 * may set tema, then calls Display, which shows the form modally and returns Status once one of
 * the buttons hides it. The OK handler validates and parses the text boxes, fills the fields and
 * sets Status to OK. Cancel, or closing the window, leaves Status at CANCEL. Changing the combo
 * selection scans an XML file of road classes in the assembly directory for the entry with the
 * chosen description.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Internal;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace GarvaVex;

[System.Runtime.Versioning.SupportedOSPlatform("windows")]
public class AllargamentoCurvaDialog : Form
{
    public enum status
    {
        OK,
        CANCEL
    }

    /// <summary>
    /// Starts as CANCEL, so closing the window from the title bar makes Display report a cancel.
    /// </summary>
    public status Status = status.CANCEL;
    /// <summary>
    /// These values are written only by the OK handler and are meaningful to the caller only when
    /// Status is OK.
    /// </summary>
    public int numCorsie;
    public double largCorsia;
    public int riduzAllargCorsia;
    public double distCarr;
    public string roadClass = "";
    /// <summary>
    /// Read in the Load handler, so it must be set before Display; 0 selects the dark palette and
    /// any other value the light one.
    /// </summary>
    public int tema = 1;
    private IContainer components;
    private Button button1;
    private Button button2;
    public ComboBox roadclassCombo;
    private Label label1;
    private Label label2;
    private TextBox numCorsieTextBox;
    private TextBox largCorsiaTextBox;
    private Label label3;
    private TextBox riduzAllargCorsiaTextBox;
    private Label label4;
    private Label label5;
    private TextBox distCarrTextBox;
    private Label label6;

    public AllargamentoCurvaDialog()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Hide in either button handler ends the modal loop without disposing the form, so the public
    /// fields can still be read after this returns.
    /// </summary>
    public status Display()
    {
        ShowDialog();
        return Status;
    }
    private void button1_Click(object sender, EventArgs e)
    {
        // Only an index above zero counts as a choice: with items A, B, C, both "A" and no
        // selection lead to the message.
        if (roadclassCombo.SelectedIndex > 0)
        {
            roadClass = (string)roadclassCombo.SelectedValue; ;
            // Fields are assigned one by one, so a failure part way keeps the earlier values. For
            // example, width "3.5" and count "x" store the new width, show the message and leave
            // the dialog open with Status unchanged.
            try
            {
                largCorsia = Convert.ToDouble(largCorsiaTextBox.Text);
                // Convert.ToInt16 throws OverflowException outside -32768..32767; like
                // FormatException it is a SystemException and is caught below.
                numCorsie = Convert.ToInt16(numCorsieTextBox.Text);
                riduzAllargCorsia = Convert.ToInt16(riduzAllargCorsiaTextBox.Text);
                distCarr = Convert.ToDouble(distCarrTextBox.Text);
                Status = status.OK;
                Hide();
            }
            catch (SystemException)
            {
                MessageBox.Show("Inserire valori numerici per i dati corsie");
            }
        }
        else MessageBox.Show("Selezionare una classe stradale");
    }

    private void button2_Click(object sender, EventArgs e)
    {
        Status = status.CANCEL;
        Hide();
    }

    private void roadclassCombo_SelectedIndexChanged(object sender, EventArgs e)
    {
        if (roadclassCombo.SelectedIndex > 0)
        {
            roadClass = (string)roadclassCombo.SelectedValue;
            try
            {
                // The file name is built from the assembly directory; a missing file or malformed
                // XML raises an exception handled by the catch below.
                using (var txtrdr = new System.Xml.XmlTextReader(GarvaVexClass.AssemblyDirectory + "\\classi_stradali.xml"))
                {
                    // A null resolver stops the reader from fetching external resources referenced
                    // by the document.
                    txtrdr.XmlResolver = null;
                    bool found = false;
                    // ReadToFollowing moves to each "classe" element in document order; the first
                    // one whose "descrizione" equals the selected text is the match.
                    while (txtrdr.ReadToFollowing("classe") == true && !found)
                    {
                        if (txtrdr.GetAttribute("descrizione") == roadClass)
                        {
                            bool foundacd = false;
                            // Reads forward from the matched element until the next "classe" start
                            // tag, or the end of the file, and then stops the outer scan.
                            while (txtrdr.Read() && !foundacd)
                            {
                                if (txtrdr.NodeType == System.Xml.XmlNodeType.Element && txtrdr.Name == "classe")
                                {
                                    foundacd = true;
                                }
                            }
                            found = true;
                        }
                    }
                }
            }
            catch (SystemException)
            {
                MessageBox.Show("Errore lettura file configurazione classi stradali: dato accelerazione");
            }
        }
    }

    private void AllargamentoCurvaDialog_Load(object sender, EventArgs e)
    {
        // Both branches give each button, text box, combo and label explicit colours, so no
        // control keeps the designer default.
        if (tema == 0)
        {
            //tema scuro
            this.BackColor = System.Drawing.Color.FromArgb(33, 40, 48); button1.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); button1.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            button2.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); button2.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            numCorsieTextBox.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); numCorsieTextBox.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            largCorsiaTextBox.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); largCorsiaTextBox.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            distCarrTextBox.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); distCarrTextBox.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            riduzAllargCorsiaTextBox.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); riduzAllargCorsiaTextBox.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            roadclassCombo.BackColor = System.Drawing.Color.FromArgb(59, 68, 83); roadclassCombo.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label1.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label2.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label3.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label4.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label5.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            label6.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
        }
        else
        {
            //tema chiaro
            this.BackColor = System.Drawing.Color.FromArgb(245, 245, 245); button1.BackColor = System.Drawing.Color.FromArgb(245, 245, 245); button1.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            button2.BackColor = System.Drawing.Color.FromArgb(245, 245, 245); button2.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            numCorsieTextBox.BackColor = System.Drawing.Color.FromArgb(255, 255, 255); numCorsieTextBox.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            largCorsiaTextBox.BackColor = System.Drawing.Color.FromArgb(255, 255, 255); largCorsiaTextBox.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            distCarrTextBox.BackColor = System.Drawing.Color.FromArgb(255, 255, 255); distCarrTextBox.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            riduzAllargCorsiaTextBox.BackColor = System.Drawing.Color.FromArgb(255, 255, 255); riduzAllargCorsiaTextBox.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            roadclassCombo.BackColor = System.Drawing.Color.FromArgb(255, 255, 255); roadclassCombo.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label1.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label2.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label3.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label4.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label5.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            label6.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
        }

    }

    protected override void Dispose(bool disposing)
    {
        // Releases the designer container's components before the base form disposes its controls.
        if (disposing && components != null) components.Dispose();
        base.Dispose(disposing);
    }

    /// <summary>
    /// Designer layout: the combo is a DropDownList, so only "A", "B" and "C" can be picked.
    /// Defaults are lane count 1, width 3.5, distance 0 and reduction 0.
    /// </summary>
    private void InitializeComponent()
    {
        ComponentResourceManager resources = new ComponentResourceManager(typeof(AllargamentoCurvaDialog));
        button1 = new Button();
        button2 = new Button();
        roadclassCombo = new ComboBox();
        label1 = new Label();
        label2 = new Label();
        numCorsieTextBox = new TextBox();
        largCorsiaTextBox = new TextBox();
        label3 = new Label();
        riduzAllargCorsiaTextBox = new TextBox();
        label4 = new Label();
        label5 = new Label();
        distCarrTextBox = new TextBox();
        label6 = new Label();
        SuspendLayout();
        // 
        // button1
        // 
        button1.Location = new Point(20, 289);
        button1.Margin = new Padding(4, 5, 4, 5);
        button1.Name = "button1";
        button1.Size = new Size(149, 35);
        button1.TabIndex = 0;
        button1.Text = "OK";
        button1.UseVisualStyleBackColor = true;
        button1.Click += button1_Click;
        // 
        // button2
        // 
        button2.Location = new Point(211, 289);
        button2.Margin = new Padding(4, 5, 4, 5);
        button2.Name = "button2";
        button2.Size = new Size(152, 35);
        button2.TabIndex = 1;
        button2.Text = "Annulla";
        button2.UseVisualStyleBackColor = true;
        button2.Click += button2_Click;
        // 
        // roadclassCombo
        // 
        roadclassCombo.DropDownStyle = ComboBoxStyle.DropDownList;
        roadclassCombo.FormattingEnabled = true;
        roadclassCombo.Items.AddRange(new object[] { "A", "B", "C" });
        roadclassCombo.Location = new Point(20, 42);
        roadclassCombo.Margin = new Padding(4, 5, 4, 5);
        roadclassCombo.Name = "roadclassCombo";
        roadclassCombo.Size = new Size(342, 28);
        roadclassCombo.TabIndex = 2;
        roadclassCombo.SelectedIndexChanged += roadclassCombo_SelectedIndexChanged;
        // 
        // label1
        // 
        label1.AutoSize = true;
        label1.Location = new Point(16, 14);
        label1.Margin = new Padding(4, 0, 4, 0);
        label1.Name = "label1";
        label1.Size = new Size(109, 20);
        label1.TabIndex = 3;
        label1.Text = "Classe Stradale";
        // 
        // label2
        // 
        label2.AutoSize = true;
        label2.Location = new Point(16, 98);
        label2.Margin = new Padding(4, 0, 4, 0);
        label2.Name = "label2";
        label2.Size = new Size(242, 20);
        label2.TabIndex = 4;
        label2.Text = "Numero corsie per senso di marcia:";
        // 
        // numCorsieTextBox
        // 
        numCorsieTextBox.Location = new Point(256, 91);
        numCorsieTextBox.Margin = new Padding(4, 5, 4, 5);
        numCorsieTextBox.Name = "numCorsieTextBox";
        numCorsieTextBox.Size = new Size(106, 27);
        numCorsieTextBox.TabIndex = 5;
        numCorsieTextBox.Text = "1";
        // 
        // largCorsiaTextBox
        // 
        largCorsiaTextBox.Location = new Point(146, 126);
        largCorsiaTextBox.Margin = new Padding(4, 5, 4, 5);
        largCorsiaTextBox.Name = "largCorsiaTextBox";
        largCorsiaTextBox.Size = new Size(106, 27);
        largCorsiaTextBox.TabIndex = 7;
        largCorsiaTextBox.Text = "3.5";
        // 
        // label3
        // 
        label3.AutoSize = true;
        label3.Location = new Point(17, 130);
        label3.Margin = new Padding(4, 0, 4, 0);
        label3.Name = "label3";
        label3.Size = new Size(122, 20);
        label3.TabIndex = 6;
        label3.Text = "Larghezza corsia:";
        // 
        // riduzAllargCorsiaTextBox
        // 
        riduzAllargCorsiaTextBox.Location = new Point(202, 200);
        riduzAllargCorsiaTextBox.Margin = new Padding(4, 5, 4, 5);
        riduzAllargCorsiaTextBox.Name = "riduzAllargCorsiaTextBox";
        riduzAllargCorsiaTextBox.Size = new Size(50, 27);
        riduzAllargCorsiaTextBox.TabIndex = 9;
        riduzAllargCorsiaTextBox.Text = "0";
        // 
        // label4
        // 
        label4.AutoSize = true;
        label4.Location = new Point(17, 204);
        label4.Margin = new Padding(4, 0, 4, 0);
        label4.Name = "label4";
        label4.Size = new Size(187, 20);
        label4.TabIndex = 8;
        label4.Text = "Riduzione allargamento %:";
        // 
        // label5
        // 
        label5.AutoSize = true;
        label5.Location = new Point(260, 204);
        label5.Margin = new Padding(4, 0, 4, 0);
        label5.Name = "label5";
        label5.Size = new Size(57, 20);
        label5.TabIndex = 10;
        label5.Text = "(<50%)";
        // 
        // distCarrTextBox
        // 
        distCarrTextBox.Location = new Point(264, 160);
        distCarrTextBox.Margin = new Padding(4, 5, 4, 5);
        distCarrTextBox.Name = "distCarrTextBox";
        distCarrTextBox.Size = new Size(99, 27);
        distCarrTextBox.TabIndex = 12;
        distCarrTextBox.Text = "0";
        // 
        // label6
        // 
        label6.AutoSize = true;
        label6.Location = new Point(17, 166);
        label6.Margin = new Padding(4, 0, 4, 0);
        label6.Name = "label6";
        label6.Size = new Size(248, 20);
        label6.TabIndex = 11;
        label6.Text = "Distanza tra le carreggiate (0 unica):";
        // 
        // AllargamentoCurvaDialog
        // 
        AutoScaleDimensions = new SizeF(8F, 20F);
        AutoScaleMode = AutoScaleMode.Font;
        ClientSize = new Size(384, 339);
        Controls.Add(distCarrTextBox);
        Controls.Add(label6);
        Controls.Add(label5);
        Controls.Add(riduzAllargCorsiaTextBox);
        Controls.Add(label4);
        Controls.Add(largCorsiaTextBox);
        Controls.Add(label3);
        Controls.Add(numCorsieTextBox);
        Controls.Add(label2);
        Controls.Add(label1);
        Controls.Add(roadclassCombo);
        Controls.Add(button2);
        Controls.Add(button1);
        Icon = (Icon)resources.GetObject("$this.Icon");
        Margin = new Padding(4, 5, 4, 5);
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "AllargamentoCurvaDialog";
        Text = "Allargamento in Curva";
        Load += AllargamentoCurvaDialog_Load;
        ResumeLayout(false);
        PerformLayout();
    }
}
