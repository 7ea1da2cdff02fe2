using System.Linq;
using Autodesk.Civil.DatabaseServices;
using GarvaVex;

namespace GarvaVex2024
{
    /// <summary>
    /// The palette control of the vertical-profile check (VerificaAltimetrica). The command sets
    /// the parameter files, the coefficients, the alignment, the road class and the two profiles;
    /// verifica() runs the check that 005 has for roads (GarvaVexClass.verificaAltimetrica, mode
    /// "S") with those values and shows its results in 005's results view, from which it derives.
    /// </summary>
    public class ProfileCheckControl : FormMostraRisultatiAnalisi
    {
        public string nomefile_classi_stradali;
        public string nomefile_paralt;

        public double COEF_RMINDOSSI;
        public double COEF_RMINSACCHE;
        public double COEF_PASSOVELOCITAMT;
        public double COEF_ACCELERAZIONEVERTMAX;
        public double COEF_ALTEZZAOCCHIOH1;
        public double COEF_ALTEZZAOSTACOLOH2ARRESTO;
        public double COEF_ALTEZZAOSTACOLOH2SORPASSO;
        public double COEF_ALTEZZAFARI;
        public double COEF_ANGOLOTETA;
        public double COEF_SORPASSO;
        public string COEF_TIPORACCORDO;
        public string COEF_TIPOLIVELLETTA;
        public string COEF_TIPODOSSO;
        public string COEF_TIPOSACCA;
        public string TABLE_PROFILECHECK_STYLE_NAME;

        public Alignment selTra;
        public string roadClass;
        public Profile selAlt;
        public Profile selVel;

        /// <summary>Runs the check with the values set above and fills the tree and the grids.</summary>
        public void verifica()
        {
            sdFunz.initGlobal();
            sdFunz.nomefile_classi_stradali = nomefile_classi_stradali;
            sdFunz.nomefile_paralt = nomefile_paralt;
            sdFunz.COEF_RMINDOSSI = COEF_RMINDOSSI;
            sdFunz.COEF_RMINSACCHE = COEF_RMINSACCHE;
            sdFunz.COEF_PASSOVELOCITAMT = COEF_PASSOVELOCITAMT;
            sdFunz.COEF_ACCELERAZIONEVERTMAX = COEF_ACCELERAZIONEVERTMAX;
            sdFunz.COEF_ALTEZZAOCCHIOH1 = COEF_ALTEZZAOCCHIOH1;
            sdFunz.COEF_ALTEZZAOSTACOLOH2ARRESTO = COEF_ALTEZZAOSTACOLOH2ARRESTO;
            sdFunz.COEF_ALTEZZAOSTACOLOH2SORPASSO = COEF_ALTEZZAOSTACOLOH2SORPASSO;
            sdFunz.COEF_ALTEZZAFARI = COEF_ALTEZZAFARI;
            sdFunz.COEF_ANGOLOTETA = COEF_ANGOLOTETA;
            sdFunz.COEF_SORPASSO = COEF_SORPASSO;
            sdFunz.COEF_TIPORACCORDO = COEF_TIPORACCORDO;
            sdFunz.COEF_TIPOLIVELLETTA = COEF_TIPOLIVELLETTA;
            sdFunz.COEF_TIPODOSSO = COEF_TIPODOSSO;
            sdFunz.COEF_TIPOSACCA = COEF_TIPOSACCA;
            sdFunz.TABLE_PROFILECHECK_STYLE_NAME = TABLE_PROFILECHECK_STYLE_NAME;
            sdFunz.m_Alignment = selTra;
            GarvaVexClass.m_ProfiloAlt = selAlt;
            sdFunz.m_ProfiloVel = selVel;
            tipoCalcolo = "S";
            sdFunz.verificaAltimetrica(roadClass, tipoCalcolo);
            // The check opens 005's palette too; this control, in the command's palette, stands for it.
            GarvaVexClass.m_PaletteSet_ProfileCheck.Visible = false;

            // One node per checked record, keyed by its position as 005's view keys them; the
            // icon tells whether any of its checks failed.
            listadati = sdFunz.m_listaDati;
            treeView1.Nodes.Clear();
            foreach (GarvaVexClass.datiEnt dato in listadati)
            {
                bool ko = dato.verifiche != null && dato.verifiche.Values.Any(v => v[0] == "KO");
                var nodo = treeView1.Nodes.Add(dato.pos, dato.pos == "-1" ? dato.tipo : dato.pos + " - " + dato.tipo);
                nodo.Tag = dato.pos;
                nodo.ImageKey = nodo.SelectedImageKey = ko ? "KO" : dato.pos == "-1" ? "DOC" : "OK";
            }
            btInserisciTab.Enabled = listadati.Count > 0;
            TextBoxNomeTracciato.Text = selTra.Name;
            GarvaVexClass.datiEnt tracciato = listadati.Find(x => x.pos == "-1");
            lblTipoEnt.Text = tracciato.tipo;
            compilaTabella(dgProgressive, tracciato.progressive);
        }
    }
}
