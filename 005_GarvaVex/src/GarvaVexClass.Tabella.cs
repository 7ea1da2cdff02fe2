using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace GarvaVex
{
    public partial class GarvaVexClass
    {
        /// <summary>
        /// Inserisce la tabella dei risultati della verifica altimetrica: una riga per ogni verifica
        /// di ogni elemento (esito, valore, minimo, massimo), nel punto scelto dall'utente.
        /// </summary>
        public void CreateTable(string alignmentName, List<datiEnt> rows)
        {
            var tabella = new List<List<string>> { new List<string> { "Elemento", "Tipo", "Verifica", "Esito", "Valore", "Min", "Max" } };
            foreach (datiEnt dato in rows)
                foreach (KeyValuePair<string, List<string>> verifica in dato.verifiche ?? new Dictionary<string, List<string>>())
                    tabella.Add(new List<string> { dato.pos, dato.tipo, verifica.Key }.Concat(verifica.Value).Concat(Enumerable.Repeat("", 4)).Take(7).ToList());
            TABLE_TRACKLOSS_STYLE_NAME = TABLE_PROFILECHECK_STYLE_NAME;
            using (Transaction tr = m_TransactionManager.StartTransaction())
            {
                if (creaTabella("Verifica Altimetrica Tracciato: " + alignmentName, tabella, true, 3, false))
                    tr.Commit();
            }
        }
    }
}
