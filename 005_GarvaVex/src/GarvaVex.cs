/*
 * Holds the shared settings and state of a Civil 3D road-checking plug-in: style names, visibility
 * coefficients, paths of XML configuration files, handles to the active AutoCAD document, and
 * small structs for alignment, profile and section data. The assembly attribute registers
 * GarvaVexClass as the type that holds the AutoCAD commands. The static document handles and the
 * palette are created together when the class is first used, and the instance fields get their
 * values when an instance is built. Two Windows Forms helpers are declared next to it: a modal
 * Yes/No prompt, and a dialog that lists section codes with a checkbox for each.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using System.Runtime.Versioning;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using ApplicationServices = Autodesk.AutoCAD.ApplicationServices;
using Exception = System.Exception;
using Autodesk.AutoCAD.Colors;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
//Autodesk Civil 3D
using Autodesk.Aec.ApplicationServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

using Autodesk.AutoCAD.Internal;
using Microsoft.VisualBasic;

[assembly: CommandClass(typeof(GarvaVex.GarvaVexClass))]

namespace GarvaVex
{
    [SupportedOSPlatform("windows")]
    public partial class GarvaVexClass : IExtensionApplication
    {
        public Point3d m_position = new Point3d(0, 0, 0); //posizione inserimento tabelle
        public int decimalPosition = 6;
        /// <summary>
        /// Uses the same theme encoding as CodesSelectionDialog.tema, where only 0 selects the dark
        /// palette.
        /// </summary>
        public int m_tema = 1; // 0 = scuro, 1 = bianco

        //stile allineamento
        public string ALIGNMENT_STYLE = "CK2016_ALIGNMENT_STYLE";
        // etichettatura allineamento
        public string ALIGNMENT_LABELSET = "CK2016_ALIGNMENT_LABELSET";
        //stile profilo
        public string PROFILE_NAME = "CK2016_PROFILE_NAME";
        //stile profilo verifica all. orizzontale
        public string PROFILE_STYLE_NAME = "CK2016_PROFILE_STYLE_NAME";
        //etichettatura profilo
        public string PROFILE_LABELSET_NAME = "CK2016_PROFILE_LabelSET_NAME";
        //etichetta profilo verifica all. orizzontale
        public string PROFILE_LABEL_VEL_NAME = "Velocità";
        //stile vista profilo
        public string PROFILE_VIEW_NAME = "CK2016_PROFILE_VIEW_NAME";
        //stile vista profilo verifica all. orizzontale
        public string PROFILE_VIEW_STYLE_NAME_V = "CK2016_PROFILE_VIEW_STYLE_NAME";
        /// <summary>
        /// The V, VP and R view style fields all start with the same style name, so they only
        /// differ if one is reassigned.
        /// </summary>
        public string PROFILE_VIEW_STYLE_NAME_VP = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILE_VIEW_STYLE_NAME_R = "CK2016_PROFILE_VIEW_STYLE_NAME";

        //stile fascia 
        public string PROFILEVIEW_BANDSET_STYLE_NAME = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";
        public string PROFILEVIEW_PROFILE_BAND_STYLE_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        //stile tabella verifica all. verticale
        public string TABLE_PROFILECHECK_STYLE_NAME = "CK2016_TABLE_PROFILECHECK_STYLE_NAME";
        /// <summary>
        /// Starts with the same table style name as TABLE_PROFILECHECK_STYLE_NAME.
        /// </summary>
        public string TABLE_TRACKLOSS_STYLE_NAME = "CK2016_TABLE_PROFILECHECK_STYLE_NAME";

        //stile vista perdita tracciato
        public string PROFILE_VIEW_STYLE_1to1 = "Vista Perdita di tracciato [CK_ITA]";

        // ++++++++++++++++++++++++++++++++++++++++++++++++
        //visibilità

        public double COEF_SORPASSO = 5.5; //m
        /// <summary>
        /// The visibility coefficients are lengths in metres, as their trailing comments note.
        /// </summary>
        public double COEF_CAMBIOCORSIA = 2.6; //m
        public double COEF_RMINDOSSI = 20; //m
        public double COEF_RMINSACCHE = 40; //m
        public double COEF_PASSOVELOCITAMT = 1; //m
        public double COEF_ACCELERAZIONEVERTMAX = 1; //m
        public double COEF_ALTEZZAOCCHIOH1 = 1.10; //m
        public double COEF_ALTEZZAOSTACOLOH2ARRESTO = 0.10; //m
        public double COEF_ALTEZZAOSTACOLOH2SORPASSO = 1.10; //m
        public double COEF_ALTEZZAFARI = 0.5; //m
        /// <summary>
        /// Stored in radians rather than degrees: 1 * π / 180 ≈ 0.017453. Any new default in
        /// degrees must go through the same conversion.
        /// </summary>
        public double COEF_ANGOLOTETA = (1.0 * Math.PI / 180.00); // inizializzato a 1 gradi -> valore in radianti
        public string COEF_TIPORACCORDO = "Raccordo";
        public string COEF_TIPOLIVELLETTA = "Livelletta";
        /// <summary>
        /// Holds the same string as COEF_TIPORACCORDO, so a comparison against either one matches
        /// the same entries.
        /// </summary>
        public string COEF_TIPODOSSO = "Raccordo";
        public string COEF_TIPOSACCA = "Sacca";
        public string PROFILE_STYLE_VIS_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_LABELSET_VIS_NAME = "CK2016_PROFILE_LabelSET_NAME";
        public string PROFILE_STYLE_VIS_NAME_OFF = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_LABEL_VIS_NAME = "Visibilità";
        public string PROFILE_VIEW_STYLE_VIS_NAME = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILE_VIEW_STYLE_VIS_NAME_R = "CK2016_PROFILE_VIEW_STYLE_NAME";
        public string PROFILEVIEW_BANDSET_STYLE_VIS_NAME = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";
        public string PROFILEVIEW_BANDSET_STYLE_VIS_NAME_RAMPE = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";
        public string PROFILEVIEW_BANDSET_STYLE_VIS_NAME_CICLO = "CK2016_PROFILEVIEW_BANDSET_STYLE_NAME";
        public string PROFILE_STYLE_VISEFF_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_NAME_RAMPE = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISEFF_R_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_R_NAME = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_STYLE_VISMIN_R_NAME_RAMPE = "CK2016_PROFILE_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VIS_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VIS_NAME_RAMPE = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VISEFF_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VISMIN_NAME = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string PROFILE_BAND_STYLE_VISMIN_NAME_RAMPE = "CK2016_PROFILEVIEW_PROFILE_BAND_STYLE_NAME";
        public string ROAD_CLASS = "";
        public double DIACURVA_MIN = 0.2;
        public double DIM_PASSO = 0.1; // mt
        public double DIM_TRATTOINIZIO = 7.5; // mt
        public string LEFT_LANE_LAYER_NAME = "CKITA-CORSIA-SX";
        public string RIGHT_LANE_LAYER_NAME = "CKITA-CORSIA-DX";
        public string INT_LEFT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT-SX";
        public string INT_RIGHT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT-DX";
        public string INT_EDGE_LAYER_NAME = "CKITA-CIGLIO-INT";
        public string EST_LEFT_EDGE_LAYER_NAME = "CKITA-CIGLIO-EST-SX";
        public string EST_RIGHT_EDGE_LAYER_NAME = "CKITA-CIGLIO-EST-DX";
        public double PASSOCALCOLO = 0.1; //mm
        public double ALTOCCHIO = 1.1; //m
        public double TOLOCCHIO = 0.1; //m

        /// <summary>
        /// Returns the folder of the running plug-in DLL, using Assembly.Location and
        /// Path.GetDirectoryName. The configuration paths below are built from it.
        /// </summary>
        public static string AssemblyDirectory
        {
            get
            {
                string strLoc = System.Reflection.Assembly.GetExecutingAssembly().Location;
                string strDirectory = System.IO.Path.GetDirectoryName(strLoc);
                return strDirectory;
            }
        }
        //File di configurazione
        public string nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali.xml";
        /// <summary>
        /// These paths are built when an instance is constructed, by joining the assembly folder
        /// and the file name with a literal backslash, which gives a Windows path.
        /// </summary>
        public string nomefile_stili = AssemblyDirectory + @"\stili.xml";
        public string nomefile_parvis = AssemblyDirectory + @"\parvis.xml";
        public string nomefile_paralt = AssemblyDirectory + @"\paralt.xml";
        public string nomefile_parrmv = AssemblyDirectory + @"\parrmv.xml";
        public string nomefile_pargmax = AssemblyDirectory + @"\pargmax.xml";
        public string nomefile_distanze_ricomparsa = AssemblyDirectory + @"\distanze_ricomparsa.xml";
        /// <summary>
        /// Unlike the fields above, this is a bare name with no AssemblyDirectory prefix.
        /// </summary>
        public string nomefile_DM = "IT_DM-STRADE_05.11.2001";
        public string errore = "";
        
        /// <summary>
        /// Static initializers run in the order they are written, and each one reads the one before
        /// it (manager, active document, database, editor, transaction manager). Reordering them
        /// would read a field that is still null. They are evaluated once, so they keep pointing at
        /// the document that was active when the class was first used.
        /// </summary>
        static DocumentCollection m_DocManager = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager;
        static ApplicationServices.Document m_MdiActiveDoc = m_DocManager.MdiActiveDocument;
        static Database m_Database = m_MdiActiveDoc.Database;
        static Editor m_Editor = m_MdiActiveDoc.Editor;
        static Autodesk.AutoCAD.DatabaseServices.TransactionManager m_TransactionManager = m_MdiActiveDoc.Database.TransactionManager;
        /// <summary>
        /// Civil 3D document, captured once at type initialization like the AutoCAD handles above.
        /// </summary>
        private static CivilDocument m_CivilDoc = CivilApplication.ActiveDocument;
        /// <summary>
        /// A single palette set and results form are shared by every instance, because they are
        /// created once with the static fields.
        /// </summary>
        public static Autodesk.AutoCAD.Windows.PaletteSet m_PaletteSet_ProfileCheck = new Autodesk.AutoCAD.Windows.PaletteSet("CK ITALIA - Verifica Altimetrica");
        private static FormMostraRisultatiAnalisi myPalette = new FormMostraRisultatiAnalisi();
        /// <summary>
        /// Pairs a point with a coefficient. As a value type, an element copied out of a collection
        /// must be stored back before any change to it is seen.
        /// </summary>
        public struct tangente
        {
            public Point3d pStazione;
            public double coeff;
        }

        /// <summary>
        /// pInt is a reference field, so a default-constructed value leaves it null until a
        /// Point3dCollection is assigned.
        /// </summary>
        public struct tangenteInt
        {
            public Point3d pStazione;
            public Point3d p2;
            public Point3dCollection pInt;
        }

        public struct tangenteTest
        {
            public Point3d pStazione;
            public Point3d pInt;
        }

        /// <summary>
        /// Per-station record that holds a computed distance together with its minimum.
        /// </summary>
        public struct tangentePerdita
        {
            public double stazione;
            public double dist;
            public double distMin;
        }

        /// <summary>
        /// All three dictionaries are null in a default instance and must be allocated before any
        /// entry is added.
        /// </summary>
        public struct datiEnt
        {
            public uint id;
            public string pos;
            public string tipo;
            public Dictionary<string, string> progressive;
            public Dictionary<string, string> editabili;
            public Dictionary<string, List<string>> verifiche;
        }

        /// <summary>
        /// Groups one station's sample line, corridor section and calculated links with a code
        /// string. Code that reads it must allow for null reference members, because the struct
        /// default leaves them null.
        /// </summary>
        public struct datiSezione
        {
            public double stazione;
            public string codice;
            public SampleLine linea;
            public CorridorSection sezione;
            public CalculatedLinkCollection links;
        }
        public struct vistaSezione
        {
            public ObjectId idLineaSez;
            public SectionView vista;
        }
        /// <summary>
        /// This struct and the ones after it (gmax, rmv, ftv, flv) are rows of lookup tables: a key
        /// string or speed paired with factors, following their trailing comments.
        /// </summary>
        public struct raggio
        {
            public string num;
            public double r;
            public double f; //fattore per sezione
        }

        public struct gmax
        {
            public string num;
            public double v;
            public double gs; //fattore per edge sinistro
            public double gd; //fattore per edge destro
        }

        public struct rmv
        {
            public string num;
            public double v;
            public double r1; //fattore per R10
            public double r2; // fattore per R15
        }

        public struct ftv
        {
            public string num;
            public double v; //fattore per sezione
            public double ft; //fattore per FT
        }

        public struct flv
        {
            public string num;
            public double v; //fattore per sezione
            public double fl; //fattore per FL
        }

        /// <summary>
        /// Pairs a design speed with its reappearance distance, as one row.
        /// </summary>
        public struct distRicomparsa
        {
            public double vel; // velocità di progetto
            public double dist; // distanza ricomparsa
        }

        /// <summary>
        /// Visibility values at one start station: the actual sight distance and two minimum
        /// thresholds.
        /// </summary>
        public struct subDatiVis
        {
            public double StartStation;
            public double SightDistance;
            public double MinimumSightDistance;
            public double MinimumSightDistanceRampe;
        }

        /// <summary>
        /// Copies the fields of an alignment sub-entity. Radius and Clockwise describe arcs, and
        /// Direction, RadiusIn and RadiusOut describe spirals, so only the fields that match
        /// AlignementType carry meaning.
        /// </summary>
        public struct myAlignmentSubEntity
        {
            public int id;
            public int subId;
            public double StartStation;
            public double EndStation;
            public double Radius;
            public AlignmentSubEntityType
                AlignementType;
            public bool Clockwise;
            public SpiralDirectionType Direction;
            public double RadiusIn;
            public double RadiusOut;
        }
    }

    /// <summary>
    /// Builds a new fixed-size modal form on each call, instead of using MessageBox.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public static class Prompt
    {
        /// <summary>
        /// Displays a Prompt with a specified caption and text
        /// The Prompt will have Yes/No buttom and it will return Yes/No
        /// </summary>
        /// <param name="text"></param>
        /// <param name="caption"></param>
        /// <returns></returns>
        public static DialogResult ShowDialog(string text, string caption)
        {
            Form prompt = new Form()
            {
                Width = 500,
                Height = 150,
                FormBorderStyle = FormBorderStyle.FixedDialog,
                Text = caption,
                StartPosition = FormStartPosition.CenterScreen
            };
            System.Windows.Forms.Label textLabel = new System.Windows.Forms.Label() { Left = 50, Top = 20, Width = 350, Height = 150, Text = text };
            // Each button carries a DialogResult, so clicking it ends ShowDialog with Yes or No.
            // Closing the window from its title bar returns Cancel, so callers should not treat
            // every result other than Yes as No.
            Button confirmation = new Button() { Text = "Si", Left = 50, Width = 100, Top = 70, DialogResult = DialogResult.Yes };
            Button myCancel = new Button() { Text = "No", Left = 350, Width = 100, Top = 70, DialogResult = DialogResult.No };

            // Closing here does not change the result, because the button's DialogResult of Yes
            // has already been applied.
            confirmation.Click += (sender, e) => { prompt.Close(); };
            prompt.Controls.Add(confirmation);
            prompt.Controls.Add(myCancel);
            prompt.Controls.Add(textLabel);
            // AcceptButton makes Enter count as Yes. No CancelButton is set, so Escape does not
            // pick No.
            prompt.AcceptButton = confirmation;

            return prompt.ShowDialog();
        }
    }

    /// <summary>
    /// Modal picker in which each grid row holds a section code and a Calcola checkbox. Callers
    /// fill lstCodici and set tema before Display, then read the checked rows afterwards.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public class CodesSelectionDialog : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label1;
        /// <summary>
        /// Public so that callers can add rows before Display and read the checkbox values after it
        /// returns.
        /// </summary>
        public System.Windows.Forms.DataGridView lstCodici;
        private System.Windows.Forms.DataGridViewTextBoxColumn Codice;
        private System.Windows.Forms.DataGridViewCheckBoxColumn Calcola;

        public enum status
        {
            OK,
            CANCEL
        }
        /// <summary>
        /// Stays CANCEL unless the OK button is clicked, so closing the window any other way
        /// reports CANCEL.
        /// </summary>
        public status Status = status.CANCEL;
        public int tema = 1; // 0 = scuro, 1 = bianco

        public CodesSelectionDialog()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Blocks until the form is hidden or closed, then returns Status instead of the
        /// DialogResult from ShowDialog.
        /// </summary>
        public status Display()
        {
            this.ShowDialog();
            return this.Status;
        }

        /// <summary>
        /// Hiding ends the modal loop without disposing the form, so lstCodici is still readable
        /// after Display returns.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            this.Status = status.OK;
            this.Hide();
        }

        /// <summary>
        /// Runs on the first show, so tema must be set before Display is called. Changing it later
        /// has no effect on an open dialog.
        /// </summary>
        private void CodesSelectionDialog_Load(object sender, EventArgs e)
        {
            if (this.tema == 0)
            {
                //scuro
                this.BackColor = System.Drawing.Color.FromArgb(33, 40, 48);
                button1.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                button1.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
                label1.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
                lstCodici.EnableHeadersVisualStyles = false; // Permette la modifica dei colori
                lstCodici.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(46, 52, 64); // Cambia il colore delle intestazioni
                lstCodici.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255); // Cambia il testo delle intestazioni
                lstCodici.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(59, 68, 83);
                lstCodici.DefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            }
            else
            {
                //bianco
                this.BackColor = System.Drawing.Color.FromArgb(245, 245, 245);
                button1.BackColor = System.Drawing.Color.FromArgb(245, 245, 245);
                button1.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
                label1.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
                lstCodici.EnableHeadersVisualStyles = false; // Permette la modifica dei colori
                lstCodici.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(240, 240, 240); // Cambia il colore delle intestazioni
                lstCodici.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0); // Cambia il testo delle intestazioni
                lstCodici.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 255, 255);
                lstCodici.DefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(0, 0, 0);
            }
        }
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components is only created by designer code for some control types, which is why it
            // is checked for null before it is disposed.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CodesSelectionDialog));
            this.button1 = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.lstCodici = new System.Windows.Forms.DataGridView();
            this.Codice = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.Calcola = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.lstCodici)).BeginInit();
            this.SuspendLayout();
            // 
            // button1
            // 
            this.button1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.button1.Location = new System.Drawing.Point(49, 377);
            this.button1.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(149, 35);
            this.button1.TabIndex = 0;
            this.button1.Text = "OK";
            this.button1.UseVisualStyleBackColor = true;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(16, 14);
            this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(180, 20);
            this.label1.TabIndex = 3;
            this.label1.Text = "Selezionare codici sezioni";
            // 
            // lstCodici
            // 
            this.lstCodici.AllowUserToAddRows = false;
            this.lstCodici.AllowUserToDeleteRows = false;
            this.lstCodici.AllowUserToResizeRows = false;
            this.lstCodici.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right));
            this.lstCodici.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.lstCodici.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.lstCodici.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Codice,
            this.Calcola});
            this.lstCodici.Location = new System.Drawing.Point(12, 51);
            this.lstCodici.MultiSelect = false;
            this.lstCodici.Name = "lstCodici";
            this.lstCodici.RowHeadersVisible = false;
            this.lstCodici.RowHeadersWidth = 51;
            this.lstCodici.RowTemplate.Height = 24;
            this.lstCodici.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.lstCodici.Size = new System.Drawing.Size(215, 302);
            this.lstCodici.TabIndex = 5;
            // 
            // Codice
            // 
            this.Codice.HeaderText = "Codice";
            this.Codice.MinimumWidth = 6;
            this.Codice.Name = "Codice";
            // 
            // Calcola
            // 
            this.Calcola.HeaderText = "Calcola";
            this.Calcola.MinimumWidth = 6;
            this.Calcola.Name = "Calcola";
            // 
            // CodesSelectionDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 20F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(239, 428);
            this.Controls.Add(this.lstCodici);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.button1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CodesSelectionDialog";
            this.Text = "Lunghezze Codici Sezioni";
            this.Load += new System.EventHandler(this.CodesSelectionDialog_Load);
            ((System.ComponentModel.ISupportInitialize)(this.lstCodici)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
