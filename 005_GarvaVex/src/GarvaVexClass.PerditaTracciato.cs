/*
 * Runs the perdita di tracciato check. perditaTracciato picks an alignment whose criteria file
 * matches the chosen Italian standard, and then a vertical profile. It calls calcolaPerdite once
 * forward and once backward over the crest tangents, filling three parallel lists (results,
 * sight-line endpoints, direction labels) that share one index. disegnaPerdite draws those lines,
 * and perditaTracciato tables them, all inside the one transaction perditaTracciato opens. That
 * transaction is committed only when the table is placed. An outcome with nothing to draw is left
 * in the shared errore field and shown in one box at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace GarvaVex
{
    public partial class GarvaVexClass
    {
        /// <summary>
        /// Perdita di tracciato: on each crest of the picked elevation profile the sight line of a
        /// driver (eye ALTOCCHIO above the road) tangent to the crest meets the road again beyond
        /// it, where the road reappears. The distance from the driver to that point is checked,
        /// for each crest and direction at its shortest, against the minimum reappearance
        /// distance for the design speed (distanze_ricomparsa.xml). The sight lines are drawn in a
        /// 1:1 profile view and the results tabled.
        /// </summary>
        public void perditaTracciato(string tipo)
        {
            initGlobal();//inzializzia le variabili globali
            // Only "S" and "R" set the file names; any other tipo later fails the criteria check
            // and ends in the error message.
            if (tipo == "S")
            {
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali.xml";
                nomefile_DM = "IT_DM-STRADE_05.11.2001";
            }
            else if (tipo == "R")
            {
                // "#N#" becomes "1" or "2" by the intersection type the criteria file names.
                nomefile_classi_stradali = AssemblyDirectory + "\\classi_stradali_rampe_Tipo#N#.xml";
                nomefile_DM = "IT_DM-INTERSEZIONI_2006_Tipo#N#";
            }
            nomefile_stili = AssemblyDirectory + "\\stili.xml";
            // The minimum reappearance distances for the design speed are read from this file once
            // a profile with crests is chosen.
            nomefile_distanze_ricomparsa = AssemblyDirectory + "\\distanze_ricomparsa.xml";
            // errore and m_VProfile are cleared so that a message or profile from an earlier run
            // cannot reach this one.
            errore = "";
            m_VProfile = null;

            // When the styles cannot be read, nothing else runs, but the regen and the errore box
            // below still do.
            if (leggeStili() == true)
            {
                try
                {
                    var lclDoc = CivilApplication.ActiveDocument;
                    // Every change this command makes (new profile view, lines, table) goes
                    // through this transaction. Disposing it without Commit discards all of them.
                    using (Transaction Tx = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        var lclTracciati = lclDoc.GetAlignmentIds();
                        bool alignmentFound = false;
                        // With exactly one alignment it is used directly and no dialog is shown.
                        if (lclTracciati.Count == 0)
                        {
                            m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));
                            System.Windows.Forms.MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Perdita di tracciato", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else if (lclTracciati.Count == 1)
                        {
                            this.m_Alignment = Tx.GetObject(lclTracciati[0], OpenMode.ForRead) as Alignment;
                            alignmentFound = true;
                        }
                        else
                        {
                            var fm = new AlignmentSelectionDialog();
                            fm.alignmentCombo.Items.Clear();
                            fm.alignmentCombo.DataSource = this.comboTracciati(Tx, lclTracciati);
                            fm.alignmentCombo.DisplayMember = "nome";
                            fm.alignmentCombo.ValueMember = "id";
                            fm.alignmentCombo.BindingContext = fm.BindingContext;
                            // The binding context is assigned first so the bound list is in place
                            // when the first item is selected.
                            fm.alignmentCombo.SelectedIndex = 0;
                            fm.Text = "Perdita di tracciato";
                            fm.tema = this.m_tema;

                            var ret = fm.Display();
                            if (ret == AlignmentSelectionDialog.status.OK)
                            {
                                foreach (ObjectId alignmentId in lclTracciati)
                                {
                                    // The dialog hands back the choice as the ObjectId's string
                                    // form, so IDs are matched by ToString. With no match,
                                    // alignmentFound stays false.
                                    if (alignmentId.ToString() == fm.alignmentName)
                                    {
                                        m_Alignment = Tx.GetObject(alignmentId, OpenMode.ForRead) as Alignment;
                                        alignmentFound = true;
                                        break;
                                    }
                                }
                            }
                            else if (ret == AlignmentSelectionDialog.status.MANUAL)
                            {
                                // MANUAL lets the user pick the alignment in the drawing instead
                                // of the list; only Alignment entities are accepted.
                                var opts = new PromptEntityOptions("\nSelezionare tracciato:");
                                opts.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                                opts.AddAllowedClass(typeof(Alignment), false);
                                PromptEntityResult res = m_Editor.GetEntity(opts);
                                if (!(res.ObjectId.IsNull))
                                {
                                    this.m_Alignment = Tx.GetObject(res.ObjectId, OpenMode.ForRead) as Alignment;
                                    alignmentFound = true;
                                }
                            }
                        }

                        if (alignmentFound == true)
                        {
                            //verifica corrispondenza con la normativa italiana (DM strade o DM intersezioni tipo 1/2)
                            alignmentFound = false;
                            string criteria = m_Alignment.CriteriaFileName;
                            // The criteria file name only has to contain the standard's name,
                            // ignoring case, so suffixes such as a version are accepted.
                            if (tipo == "S" && criteria.Contains(nomefile_DM, StringComparison.InvariantCultureIgnoreCase))
                            {
                                alignmentFound = true;
                            }
                            else if (tipo == "R")
                            {
                                // Type 1 is tried before type 2; the first one found in the
                                // criteria name fixes the road-class file by replacing its "#N#"
                                // marker.
                                foreach (string n in new[] { "1", "2" })
                                {
                                    if (criteria.Contains(nomefile_DM.Replace("#N#", n), StringComparison.InvariantCultureIgnoreCase))
                                    {
                                        nomefile_classi_stradali = nomefile_classi_stradali.Replace("#N#", n);
                                        alignmentFound = true;
                                        break;
                                    }
                                }
                            }

                            if (alignmentFound == true)
                            {
                                // A cancelled or empty pick only writes a message and leaves
                                // errore empty, so no box appears.
                                m_VProfile = selDiagramma("Selezionare Profilo Altimetrico");
                                if (m_VProfile == null)
                                {
                                    m_Editor.WriteMessage("Nessun profilo selezionato!" + Convert.ToChar(10));
                                }
                                else if (checkDossi() == false)
                                {
                                    errore = "Il profilo " + m_VProfile.Name + " non ha dossi: nessuna perdita di tracciato.";
                                }
                                else
                                {
                                    // An empty list means the file could not be read or held no
                                    // entries, and the check stops before any drawing.
                                    List<distRicomparsa> distanze = leggeDistanzeRicomparsa();
                                    if (distanze.Count == 0)
                                    {
                                        errore = "Distanze di ricomparsa non lette da " + nomefile_distanze_ricomparsa;
                                    }
                                    else
                                    {
                                        var perdite = new List<tangentePerdita>();
                                        var linee = new List<tangenteTest>();
                                        var sensi = new List<string>();
                                        // Forward results are added before backward ones, so in
                                        // the table all "Andata" rows come first.
                                        calcolaPerdite(getTangentiDossi(), 1, distanze, perdite, linee, sensi);
                                        // Each call keeps its own per-crest map, so a crest can
                                        // give one forward row and one backward row.
                                        calcolaPerdite(getTangentiDossiRitorno(), -1, distanze, perdite, linee, sensi);

                                        if (perdite.Count == 0)
                                        {
                                            errore = "Nessuna perdita di tracciato sul profilo " + m_VProfile.Name;
                                        }
                                        else
                                        {
                                            // The lines are drawn before the table is built. A
                                            // cancelled insertion point skips the drawing but
                                            // still lets the table be made.
                                            disegnaPerdite(Tx, perdite, linee);

                                            var tabella = new List<List<string>>();
                                            tabella.Add(new List<string> { "Senso", "Progr. osservatore", "Progr. ricomparsa", "Distanza ricomparsa (m)", "Distanza minima (m)", "Verifica" });
                                            for (int i = 0; i < perdite.Count; i++)
                                            {
                                                // Column three is the reappearance station; the
                                                // distance is measured along the stations, and KO
                                                // marks a distance below the minimum.
                                                tabella.Add(new List<string> { sensi[i], ScriviProgressiva(perdite[i].stazione), ScriviProgressiva(linee[i].pInt.X),
                                                    perdite[i].dist.ToString("0.00"), perdite[i].distMin.ToString("0.00"), perdite[i].dist >= perdite[i].distMin ? "OK" : "KO" });
                                                m_Editor.WriteMessage("Perdita di tracciato " + sensi[i] + " da " + ScriviProgressiva(perdite[i].stazione) + ": distanza " + perdite[i].dist.ToString("0.00") + " (minima " + perdite[i].distMin.ToString("0.00") + ")" + Convert.ToChar(10));
                                            }
                                            // Committed only if the table was placed, as QuoteSezioni does.
                                            if (creaTabella("Perdita di tracciato: " + m_Alignment.Name, tabella, false, 3, false))
                                            {
                                                // Reached only when creaTabella reports success;
                                                // otherwise the view and lines drawn above are
                                                // discarded with the transaction.
                                                Tx.Commit();
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // For "R" the standard name printed here still carries its "#N#"
                                // marker, since no type matched.
                                m_Editor.WriteMessage("ERRORE: per la verifica si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML" + Convert.ToChar(10));
                                System.Windows.Forms.MessageBox.Show("ERRORE: per la verifica si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML", "Perdita di tracciato", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                }
                catch (SystemException erre)
                {
                    // Only exceptions derived from System.SystemException are caught here, and the
                    // transaction is disposed uncommitted.
                    m_Editor.WriteMessage("ERRORE: " + erre.Message + Convert.ToChar(10));
                }
            }
            // The regen runs on every path, including early failures.
            m_Editor.Regen();

            if (errore != "")
            {
                System.Windows.Forms.MessageBox.Show(errore, "Perdita di tracciato", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// For each tangent to a crest (verso 1 forward, -1 backward) finds where its line meets the
        /// road again ahead, once the road has dropped below it, and where it is ALTOCCHIO above
        /// the road behind (the driver's eye). Per crest only the shortest distance, against its minimum,
        /// is kept: in perdite, with its eye and reappearance points in linee.
        /// </summary>
        private void calcolaPerdite(List<tangente> tangenti, int verso, List<distRicomparsa> distanze,
            List<tangentePerdita> perdite, List<tangenteTest> linee, List<string> sensi)
        {
            // The road sampled every PASSOCALCOLO as (station, elevation) points.
            double inizio = m_VProfile.StartingStation, lung = m_VProfile.EndingStation - inizio;
            // Samples are taken from the profile start up to, but not including, the end station.
            var punti = new List<Point3d>();
            for (double s = inizio; s < m_VProfile.EndingStation; s += PASSOCALCOLO)
                punti.Add(new Point3d(s, m_VProfile.ElevationAt(s), 0));
            // The end station is added explicitly, so the last sample sits on the profile end even
            // when the length is not a multiple of PASSOCALCOLO.
            punti.Add(new Point3d(m_VProfile.EndingStation, m_VProfile.ElevationAt(m_VProfile.EndingStation), 0));

            // Maps a crest key to the index of its kept entry in perdite, linee and sensi.
            var migliori = new Dictionary<double, int>();
            foreach (tangente t in tangenti)
            {
                tangenteInt ti;
                ti.pStazione = t.pStazione;
                // The far end of the tangent, one profile length away in direction verso, so the
                // segment used for intersections covers the whole profile.
                ti.p2 = new Point3d(t.pStazione.X + verso * lung, t.pStazione.Y + t.coeff * verso * lung, 0);
                ti.pInt = new Point3dCollection();
                // Elevation of the tangent line at station s, from the tangent point and slope
                // coeff.
                Func<double, double> quota = s => t.pStazione.Y + t.coeff * (s - t.pStazione.X);
                // Index of the sample nearest the tangent point, clamped to the list. With inizio
                // 100, a step of 5 and the tangent at 132.4, it is round(6.48) = 6, the sample at
                // 130.
                int k0 = Math.Max(0, Math.Min(punti.Count - 1, (int)Math.Round((t.pStazione.X - inizio) / PASSOCALCOLO)));

                // Ahead: the road drops below the line, then comes back up to it.
                bool nascosto = false;
                // Walks the samples ahead of the tangent point in direction verso until the list
                // ends.
                for (int k = k0 + verso; k >= 0 && k < punti.Count; k += verso)
                {
                    // Road minus line: with the line at 250.00 and the road at 249.50, d is -0.50
                    // and the road is hidden. The 0.001 tolerance keeps rounding near the tangency
                    // from counting as a drop.
                    double d = punti[k].Y - quota(punti[k].X);
                    if (d < -0.001)
                        nascosto = true;
                    else if (nascosto && d >= 0)
                    {
                        // The reappearance point lies between the previous sample (still hidden)
                        // and this one, where the road reaches the line again.
                        ti.pInt.Add(getIntersect(ti.pStazione, ti.p2, punti[k - verso], punti[k]));
                        break;
                    }
                }
                // Behind: the driver's eye is where the line is ALTOCCHIO above the road; if the
                // road rises above the line first, no driver sees along it.
                for (int k = k0 - verso; ti.pInt.Count == 1 && k >= 0 && k < punti.Count; k -= verso)
                {
                    // Line minus road behind the tangent: the height of the sight line above the
                    // road.
                    double d = quota(punti[k].X) - punti[k].Y;
                    // The road rises above the line before the eye height is reached, so no driver
                    // sees along this tangent and no eye point is added.
                    if (d < -0.001)
                        break;
                    if (d >= ALTOCCHIO)
                    {
                        // Intersecting the line lowered by ALTOCCHIO with the road segment gives
                        // the point where the gap is exactly ALTOCCHIO. Raising it back gives the
                        // eye on the line.
                        Point3d piede = getIntersect(new Point3d(ti.pStazione.X, ti.pStazione.Y - ALTOCCHIO, 0),
                            new Point3d(ti.p2.X, ti.p2.Y - ALTOCCHIO, 0), punti[k + verso], punti[k]);
                        ti.pInt.Add(new Point3d(piede.X, piede.Y + ALTOCCHIO, 0));
                        break;
                    }
                }
                // Tangents with no reappearance ahead or no eye point behind give no result.
                if (ti.pInt.Count < 2)
                    continue;

                tangenteTest linea;
                // From here on, pStazione holds the eye point and pInt the reappearance point, the
                // order disegnaPerdite and the table read them in.
                linea.pStazione = ti.pInt[1];
                linea.pInt = ti.pInt[0];
                tangentePerdita perdita;
                perdita.stazione = linea.pStazione.X;
                // Horizontal distance in stations between eye and reappearance, positive in both
                // directions.
                perdita.dist = Math.Abs(linea.pInt.X - linea.pStazione.X);
                // The minimum is looked up at the driver's station, not at the crest.
                perdita.distMin = leggeDistanzaRicomparsaStazione(perdita.stazione, distanze);

                // The crest is known by the start of the profile entity holding the tangent point.
                double dosso = m_VProfile.Entities.First(e => e.EndStation >= t.pStazione.X).StartStation;
                // The first tangent of a crest adds a row; a later one replaces it only if its
                // margin dist - distMin is smaller.
                if (!migliori.TryGetValue(dosso, out int i))
                {
                    migliori[dosso] = perdite.Count;
                    perdite.Add(perdita);
                    linee.Add(linea);
                    sensi.Add(verso == 1 ? "Andata" : "Ritorno");
                }
                else if (perdita.dist - perdita.distMin < perdite[i].dist - perdite[i].distMin)
                {
                    // For example, a kept 140 against a minimum of 160 (margin -20) is replaced by
                    // 120 against 150 (margin -30); the direction label stays as first added.
                    perdite[i] = perdita;
                    linee[i] = linea;
                }
            }
        }

        /// <summary>
        /// Draws each sight line, from the driver's eye to where the road reappears, in a profile
        /// view of the 1:1 style: the view at the picked point if there is one, else a new one
        /// placed there. Green where the distance is enough, red where it is not.
        /// </summary>
        private void disegnaPerdite(Transaction Tx, List<tangentePerdita> perdite, List<tangenteTest> linee)
        {
            // A point inside an existing profile view reuses that view; any other point becomes
            // the insertion point of a new view.
            PromptPointResult ppr = m_Editor.GetPoint(new PromptPointOptions("\nSpecificare punto di inserimento per Perdita di tracciato (punto basso/sinistra), o un punto in una vista esistente"));
            // On cancel nothing is drawn and the lists are left as they are.
            if (ppr.Status != PromptStatus.OK)
                return;

            ObjectId pvId = FindProfileViewAtPoint(m_VProfile, ppr.Value);
            if (pvId.IsNull)
            {
                // Both style helpers return false when the style already exists, which is only
                // reported, not treated as an error.
                if (CreateProfileViewStyle(PROFILE_VIEW_STYLE_1to1) == false)
                    m_Editor.WriteMessage("Stile profilo " + PROFILE_VIEW_STYLE_1to1 + " esistente!" + Convert.ToChar(10));
                if (CreateBandStyleSet(PROFILEVIEW_BANDSET_STYLE_NAME) == false)
                    m_Editor.WriteMessage("Stile profilo finca esistente" + Convert.ToChar(10));
                // The view is built for this alignment, so its stations match the profile's.
                pvId = ProfileView.Create(m_CivilDoc, "Perdita di tracciato - " + m_Alignment.Name, PROFILEVIEW_BANDSET_STYLE_NAME, m_Alignment.Name, ppr.Value);
                // The new view spans the profile's elevations with 20 of margin, as CreateProfileView does.
                ProfileView nuova = Tx.GetObject(pvId, OpenMode.ForWrite) as ProfileView;
                nuova.ElevationRangeMode = ElevationRangeType.UserSpecified;
                nuova.ElevationMin = m_VProfile.ElevationMin - 20;
                nuova.ElevationMax = m_VProfile.ElevationMax + 20;
            }
            ProfileView pv = Tx.GetObject(pvId, OpenMode.ForWrite) as ProfileView;
            // The 1:1 style is set on existing views too, so a reused view changes its style.
            pv.StyleName = PROFILE_VIEW_STYLE_1to1;

            BlockTable bt = Tx.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
            BlockTableRecord ms = Tx.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
            for (int i = 0; i < perdite.Count; i++)
            {
                double x1 = 0, y1 = 0, x2 = 0, y2 = 0;
                // Station and elevation become drawing coordinates of this view, so the lines line
                // up with the drawn profile.
                pv.FindXYAtStationAndElevation(linee[i].pStazione.X, linee[i].pStazione.Y, ref x1, ref y1);
                pv.FindXYAtStationAndElevation(linee[i].pInt.X, linee[i].pInt.Y, ref x2, ref y2);
                Line linea = new Line(new Point3d(x1, y1, 0), new Point3d(x2, y2, 0));
                // ACI color 3 (green) when the distance reaches the minimum, 1 (red) when it falls
                // short, the same test as the table's OK/KO.
                linea.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, (short)(perdite[i].dist >= perdite[i].distMin ? 3 : 1));
                // Lines go in model space as separate entities, not inside the profile view, and
                // are registered with the transaction so a missing commit discards them.
                ms.AppendEntity(linea);
                Tx.AddNewlyCreatedDBObject(linea, true);
            }
        }
    }
}
