/*
 * Adds Civil 3D commands that work on one alignment: QuoteSezioni, AllargamentoCurva and its ramp
 * variant, and three VerificaAltimetrica entry points. QuoteSezioni lets the user pick link codes
 * and measures, for each station and code, the offset extent of the corridor link points. It then
 * passes the rows to creaTabella, which draws a Table in model space inside the caller's open
 * transaction. allargamentoCurva checks the alignment's design criteria file, preselects the road
 * class saved in xdata, stores the dialog values in shared fields, and commits only if
 * leggeTracciato returns true. Every command calls initGlobal first and shares m_Alignment,
 * m_Editor, errore and the nomefile_ fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using GarvaVex.Common;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices.Styles;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using System.Data;
using System.Windows.Forms;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// Builds a table of section lengths per station and link code. Nothing is computed unless
        /// leggeStili succeeds, but the screen is still regenerated and any collected error is
        /// shown.
        /// </summary>
        [CommandMethod("QuoteSezioni")]
        public void quoteSezioni()
        {
            // Resets the shared state before the file-name fields are set, so those paths are not
            // overwritten afterwards.
            initGlobal();

            nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali.xml";
            nomefile_stili = AssemblyDirectory + @"\stili.xml";

            // Cleared here so the message box at the end shows only errors gathered during this
            // run.
            errore = "";

            if (leggeStili())
            {
                try
                {
                    CivilDocument civDoc = CivilApplication.ActiveDocument;

                    // The alignment and subassemblies are opened ForWrite inside this transaction.
                    // If it is disposed without the Commit at the table step, every change,
                    // including the new table, is rolled back.
                    using (Transaction tr = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        ObjectIdCollection m_ObjectIds = civDoc.GetAlignmentIds();

                        bool bAlFound = false;

                        if (m_ObjectIds.Count == 0)
                        {
                            m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));

                            MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Quote Sezioni", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else if (m_ObjectIds.Count == 1)
                        {
                            // With exactly one alignment there is no prompt, and that alignment is
                            // used directly.
                            m_Alignment = tr.GetObject(m_ObjectIds[0], OpenMode.ForWrite) as Alignment;

                            bAlFound = true;
                        }
                        else
                        {
                            // Create a prompt options object so that we can control our
                            // prompt for the entity selection    
                            PromptEntityOptions entOpts =
                                new PromptEntityOptions(
                                  "\nSelezionare tracciato:"
                                );

                            // Set the reject message and add the Alignment type
                            // to the list of allowable classes, excluding subclasses
                            entOpts.SetRejectMessage(
                              "\nLa selezione deve essere un tracciato:\n"
                            );
                            // Passing false for match-derived restricts the pick to Alignment
                            // itself.
                            entOpts.AddAllowedClass(typeof(Alignment), false);

                            // Ask the user to select an entity
                            PromptEntityResult entRes = m_Editor.GetEntity(entOpts);

                            // If the prompt status is OK, objects were selected
                            if (entRes.ObjectId.IsNull == false)
                            {
                                // The check above uses the returned ObjectId rather than the
                                // prompt status. A cancelled pick leaves the id null, so bAlFound
                                // stays false and the command ends quietly.
                                ObjectId id = entRes.ObjectId;
                                m_Alignment = tr.GetObject(id, OpenMode.ForWrite) as Alignment;
                                bAlFound = true;
                            }
                        }

                        if (bAlFound)
                        {
                            // Every code returned by getCodiciSezioni becomes one grid row, and
                            // the user ticks the ones to measure.
                            List<string> codici = getCodiciSezioni();

                            CodesSelectionDialog customUI = new CodesSelectionDialog();

                            customUI.tema = m_tema;

                            foreach (String codice in codici)
                            {
                                customUI.lstCodici.Rows.Add();
                                // Rows are filled through the last index because Rows.Add()
                                // appends an empty row at the end.
                                customUI.lstCodici.Rows[customUI.lstCodici.Rows.Count - 1].Cells["Codice"].Value = codice;
                                // Every row starts with Calcola set to false, so the (bool) cast
                                // below never meets a null cell value.
                                customUI.lstCodici.Rows[customUI.lstCodici.Rows.Count - 1].Cells["Calcola"].Value = false;
                            }

                            // In this dialog, DialogResult.None is the result that means
                            // "proceed". Any other value skips the calculation and leaves the
                            // transaction uncommitted.
                            DialogResult res = (DialogResult)customUI.Display();

                            if (res == DialogResult.None)
                            {
                                List<string> codCalc = new List<string>();

                                foreach (DataGridViewRow row in customUI.lstCodici.Rows)
                                {
                                    // Only ticked rows are collected. If none are ticked, the
                                    // table still gets its header row.
                                    if ((bool)row.Cells["Calcola"].Value)
                                    {
                                        codCalc.Add(row.Cells["Codice"].Value.ToString());
                                    }
                                }

                                // Sorting by station, then by code, places rows with the same
                                // station next to each other. creaTabella's first-column merge
                                // depends on that, because it only joins consecutive equal texts.
                                List<datiSezione> lSezioni = getLinksSezioni(codCalc).OrderBy(x => x.stazione).ThenBy(y => y.codice).ToList();

                                List<List<string>> tabella = new List<List<string>>();

                                // The first record is the header. creaTabella styles data row 0 as
                                // _HEADER, and the number of columns it draws comes from this
                                // record.
                                List<string> newRec = new List<string>();
                                newRec.Add("Progr.");
                                newRec.Add("Codice");
                                newRec.Add("Lunghezza (m)");
                                tabella.Add(newRec);

                                foreach (datiSezione sez in lSezioni)
                                {
                                    datiSezione s = sez;

                                    try
                                    {
                                        newRec = new List<string>();
                                        // The station is shown with at most two decimals in the
                                        // current culture, with "0+" placed in front. For example,
                                        // 125.456 becomes "0+125.46".
                                        newRec.Add("0+" + s.stazione.ToString("0.##"));
                                        newRec.Add(s.codice);

                                        // -999.0 means "no point seen yet" for each bound. A side
                                        // with no points keeps both bounds at -999, so it adds 0
                                        // to the length.
                                        double minY = -999.0;
                                        double maxY = -999.0;

                                        double minYRight = -999.0;
                                        double maxYRight = -999.0;

                                        foreach (CalculatedLink link in s.links)
                                        {
                                            // The subassembly is looked up only to find which side
                                            // of the baseline the link belongs to.
                                            using (Subassembly subAsm = tr.GetObject(link.SubassemblyBelongedTo.SubassemblyId, OpenMode.ForWrite) as Subassembly)
                                            {
                                                foreach (CalculatedPoint p in link.CalculatedPoints)
                                                {
                                                    try
                                                    {
                                                        // The Y of StationOffsetElevationToBaseline is the
                                                        // offset from the baseline. Left points widen the
                                                        // left min/max pair, and all other sides widen the
                                                        // right pair.
                                                        if (subAsm.Side == SubassemblySideType.Left)
                                                        {
                                                            if (p.StationOffsetElevationToBaseline.Y < minY || minY == -999.0)
                                                            {
                                                                minY = p.StationOffsetElevationToBaseline.Y;
                                                            }
                                                            if (p.StationOffsetElevationToBaseline.Y > maxY || maxY == -999.0)
                                                            {
                                                                maxY = p.StationOffsetElevationToBaseline.Y;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            if (p.StationOffsetElevationToBaseline.Y < minYRight || minYRight == -999.0)
                                                            {
                                                                minYRight = p.StationOffsetElevationToBaseline.Y;
                                                            }
                                                            if (p.StationOffsetElevationToBaseline.Y > maxYRight || maxYRight == -999.0)
                                                            {
                                                                maxYRight = p.StationOffsetElevationToBaseline.Y;
                                                            }
                                                        }
                                                    }
                                                    catch
                                                    {
                                                        // This runs when reading the side fails, for example
                                                        // when the cast left subAsm null. The point then
                                                        // stretches the left minimum and the right maximum,
                                                        // and 0 (the baseline) is forced in as the left
                                                        // maximum and right minimum. The span therefore
                                                        // covers both sides up to the centre.
                                                        if (p.StationOffsetElevationToBaseline.Y < minY || minY == -999.0)
                                                        {
                                                            minY = p.StationOffsetElevationToBaseline.Y;
                                                        }
                                                        if (0.0 > maxY || maxY == -999.0)
                                                        {
                                                            maxY = 0.0;
                                                        }
                                                        if (0.0 < minYRight || minYRight == -999.0)
                                                        {
                                                            minYRight = 0.0;
                                                        }
                                                        if (p.StationOffsetElevationToBaseline.Y > maxYRight || maxYRight == -999.0)
                                                        {
                                                            maxYRight = p.StationOffsetElevationToBaseline.Y;
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                        // The length is the left span plus the right span. For
                                        // example, left offsets from -3.5 to -0.5 give 3.0, right
                                        // offsets from 0.5 to 4.0 give 3.5, and the cell reads
                                        // "6.5".
                                        newRec.Add(((maxY - minY) + (maxYRight - minYRight)).ToString("0.##"));

                                        tabella.Add(newRec);
                                    }
                                    catch (System.SystemException exc)
                                    {
                                        m_Editor.WriteMessage("ERRORE: " + exc.Message + Convert.ToChar(10));
                                    }
                                }

                                // The title carries the alignment name. The arguments merge equal
                                // stations in column 0, right-align only the last column, and
                                // enable table breaking. The commit depends on the table being
                                // placed.
                                if (creaTabella("Lunghezze Codici Sezioni Tracciato: " + m_Alignment.Name, tabella, true, 1, true))
                                {
                                    tr.Commit();
                                }
                            }
                        }
                    }
                }
                catch (System.SystemException exc)
                {
                    // Errors from the selection, dialog or table steps end up here, and the
                    // transaction is disposed without a commit.
                    m_Editor.WriteMessage("ERRORE: " + exc.Message + Convert.ToChar(10));
                }
            }

            m_Editor.Regen();

            if (errore != "")
            {
                MessageBox.Show(errore, "Quote Sezioni", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Draws datiTabella as an AutoCAD Table at a point the user picks. Row 0 of datiTabella is
        /// the header, and its length sets the column count, so the list must have at least one
        /// record. It uses m_TransactionManager.TopTransaction, so the caller must already have a
        /// transaction open and must commit it. Returns true only after the table has been appended
        /// to model space. It returns false if the point prompt is cancelled or an exception is
        /// logged.
        /// </summary>
        bool creaTabella(string titolo, List<List<string>> datiTabella, bool unisciPrimaCol, int colDx, bool divideTab)
        {
            bool ris = false;

            try
            {
                Document acDoc = Application.DocumentManager.MdiActiveDocument;
                Database acCurDb = acDoc.Database;
                Editor acEd = acDoc.Editor;

                //Recupero numero e lunghezza Dati
                int nRec = datiTabella.Count();
                // Every record is expected to have as many entries as the header. A shorter record
                // would make the indexing below throw, and the catch would turn that into false.
                int nCols = datiTabella[0].Count();

                // Cancelling this prompt skips everything else and returns false, so the caller
                // does not commit.
                PromptPointResult pPtRes = acEd.GetPoint("\nSeleziona punto di inserimento della tabella: ");

                if (pPtRes.Status == PromptStatus.OK)
                {
                    // Use the caller's transaction
                    Transaction acTrans = m_TransactionManager.TopTransaction;
                    {
                        // Definizione del DB delle proprietà delle tabelle
                        DBDictionary acTableDic = (DBDictionary)acTrans.GetObject(acCurDb.TableStyleDictionaryId, OpenMode.ForRead);

                        // Controllo nomina stile tabella
                        if (!acTableDic.Contains(TABLE_TRACKLOSS_STYLE_NAME))
                            TABLE_TRACKLOSS_STYLE_NAME = "Standard";

                        Table acTable = new Table();
                        
                        acTable.TableStyle = acTableDic.GetAt(TABLE_TRACKLOSS_STYLE_NAME);

                        // One extra row is reserved at the top for the title. For example, 1
                        // header and 5 data records give 7 rows.
                        acTable.SetSize(nRec + 1, nCols);
                        acTable.SetRowHeight(3);

                        for (int i = 0; i < nCols; i++)
                        {
                            // Every column gets the same width of 70 drawing units, whatever its
                            // content.
                            acTable.Columns[i].Width = 70;
                        }

                        acTable.Position = pPtRes.Value;

                        // Row 0 is merged across all columns to hold the centred title.
                        CellRange range = CellRange.Create(acTable, 0, 0, 0, nCols - 1);
                        acTable.MergeCells(range);

                        acTable.Cells[0, 0].TextString = titolo;
                        acTable.Cells[0, 0].Style = "_TITLE";
                        acTable.Cells[0, 0].Alignment = CellAlignment.MiddleCenter;

                        for (int i = 0; i < nRec; i++)
                        {
                            for (int j = 0; j < nCols; j++)
                            {
                                // Data record i goes in table row i + 1 because row 0 holds the
                                // title.
                                acTable.Cells[i + 1, j].TextString = datiTabella[i][j];

                                if (i == 0)
                                {
                                    acTable.Cells[i + 1, j].Style = "_HEADER";
                                }
                                else
                                {
                                    acTable.Cells[i + 1, j].Style = "_DATA";
                                }

                                // Only the last colDx columns are right-aligned. With 3 columns
                                // and colDx = 1, columns 0 and 1 are left-aligned and column 2 is
                                // right-aligned.
                                if (j < nCols - colDx)
                                {
                                    acTable.Cells[i + 1, j].Alignment = CellAlignment.MiddleLeft;
                                }
                                else
                                {
                                    acTable.Cells[i + 1, j].Alignment = CellAlignment.MiddleRight;
                                }
                            }
                        }

                        // Merges runs of equal text in column 0, starting from row 2 because rows
                        // 0 and 1 are the title and the header.
                        if (unisciPrimaCol)
                        {
                            string pk = "";
                            int lastPK = -1;

                            for (int i = 2; i < acTable.Rows.Count; i++)
                            {
                                // When the text changes, the run that started at lastPK is closed
                                // at the previous row. For example, with rows 2 and 3 reading
                                // "0+10" and row 4 reading "0+20", reaching row 4 merges rows 2 to
                                // 3 and starts a new run at row 4.
                                if (acTable.Cells[i, 0].TextString != pk)
                                {
                                    if (lastPK != -1)
                                    {
                                        range = CellRange.Create(acTable, lastPK, 0, i - 1, 0);
                                        acTable.MergeCells(range);
                                        acTable.Cells[lastPK, 0].Alignment = CellAlignment.MiddleCenter;
                                    }

                                    lastPK = i;
                                    pk = acTable.Cells[i, 0].TextString;
                                }
                            }

                            // Closes the last run, which the loop never closes itself. A run of
                            // one row produces a merge over a single cell.
                            if (lastPK != -1)
                            {
                                range = CellRange.Create(acTable, lastPK, 0, acTable.Rows.Count - 1, 0);
                                acTable.MergeCells(range);
                                acTable.Cells[lastPK, 0].Alignment = CellAlignment.MiddleCenter;
                            }
                        }

                        // The table block is recomputed so that Height reflects the real contents
                        // before it is used for the break height.
                        acTable.RecomputeTableBlock(true);

                        acTable.BreakFlowDirection = TableBreakFlowDirection.Right;       // Pagine una a fianco all'altra
                        acTable.BreakOptions = TableBreakOptions.RepeatTopLabels;      // Creare un'interruzione
                        acTable.SetBreakSpacing(5);                  // Imposta lo spazio di interruzione
                        // The break height is half of the current total height, so a broken table
                        // splits into about two parts placed side by side to the right.
                        acTable.SetBreakHeight(0, acTable.Height / 2); // Imposta l'altezza massima della tabella
                        acTable.RecomputeTableBlock(true);
                        acTable.GenerateLayout();

                        // The layout is set up before this flag is applied. When divideTab is
                        // false, the table is drawn as a single unbroken block.
                        acTable.BreakEnabled = divideTab;        // Abilitarel'interruzione della tabella

                        // Assegna lo spazio di Layout al DB
                        BlockTable acBlkTbl;
                        acBlkTbl = acTrans.GetObject(acDoc.Database.BlockTableId,
                                                        OpenMode.ForRead) as BlockTable;

                        BlockTableRecord acBlkTblRec;
                        // The table always goes into model space, whatever layout is current.
                        acBlkTblRec = acTrans.GetObject(acBlkTbl[BlockTableRecord.ModelSpace],
                                                        OpenMode.ForWrite) as BlockTableRecord;

                        // Aggiungere la nuova tabella al record di blocco e al trans
                        acBlkTblRec.AppendEntity(acTable);
                        // The table belongs to the caller's transaction, so it disappears if that
                        // transaction is not committed.
                        acTrans.AddNewlyCreatedDBObject(acTable, true);

                        ris = true;
                    }
                }
            }
            catch (System.SystemException exc)
            {
                // The error is logged, and ris stays false so the caller knows not to commit.
                m_Editor.WriteMessage("ERRORE: " + exc.Message + Convert.ToChar(10));
            }

            return ris;
        }

        [CommandMethod("AllargamentoCurva")]
        public void allargamentoCurvaS()
        {
            // "S" selects the road criteria files.
            allargamentoCurva("S");
        }

        [CommandMethod("AllargamentoCurvaRampe")]
        public void allargamentoCurvaR()
        {
            // "R" selects the ramp criteria files, whose names contain the #N# placeholder.
            allargamentoCurva("R");
        }

        /// <summary>
        /// Runs the curve-widening calculation on one alignment. tipoCalcolo chooses which criteria
        /// file the alignment must use and which road-class XML file is read. The transaction is
        /// committed only when leggeTracciato reports that widening was applied. Otherwise it is
        /// aborted and the user is told no widening is needed.
        /// </summary>
        public void allargamentoCurva(string tipoCalcolo)
        {
            // The command name is logged before any global state is reset.
            scriveLog("AllargamentoCurva", false);

            initGlobal();

            if (tipoCalcolo == "S")
            {
                nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali.xml";
                nomefile_DM = "IT_DM-STRADE_05.11.2001";
            }
            else if (tipoCalcolo == "R")
            {
                // #N# is still in this name. It is replaced by 1 or 2 once the alignment's
                // criteria file shows which type applies.
                nomefile_classi_stradali = AssemblyDirectory + @"\classi_stradali_rampe_Tipo#N#.xml";
                nomefile_DM = "IT_DM-INTERSEZIONI_2006_Tipo#N#";
            }

            nomefile_stili = AssemblyDirectory + @"\stili.xml";

            // Cleared so the closing message box shows only errors raised during this run.
            errore = "";

            try
            {
                CivilDocument civDoc = CivilApplication.ActiveDocument;

                using (Transaction tr = m_MdiActiveDoc.Database.TransactionManager.StartTransaction())
                {
                    // Same choice as in QuoteSezioni: no alignment ends the command, and a single
                    // alignment is used directly. With several, a list dialog is shown that also
                    // offers a manual pick.
                    ObjectIdCollection m_ObjectIds = civDoc.GetAlignmentIds();

                    bool bAlFound = false;

                    if (m_ObjectIds.Count == 0)
                    {
                        m_Editor.WriteMessage("Non è presente alcun tracciato da analizzare!" + Convert.ToChar(10));

                        MessageBox.Show("Non è presente alcun tracciato da analizzare!", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    else
                    {
                        if (m_ObjectIds.Count == 1)
                        {
                            m_Alignment = tr.GetObject(m_ObjectIds[0], OpenMode.ForWrite) as Alignment;
                            bAlFound = true;
                        }
                        else
                        {
                            AlignmentSelectionDialog customUI = new AlignmentSelectionDialog();
                            customUI.alignmentCombo.Items.Clear();
                            // The combo is bound to the list from comboTracciati, showing "nome"
                            // and holding "id". Setting BindingContext before SelectedIndex lets
                            // the binding fill the items before the first one is selected.
                            customUI.alignmentCombo.DataSource = comboTracciati(tr, m_ObjectIds);
                            customUI.alignmentCombo.DisplayMember = "nome";
                            customUI.alignmentCombo.ValueMember = "id";
                            customUI.alignmentCombo.BindingContext = customUI.BindingContext;
                            customUI.alignmentCombo.SelectedIndex = 0;
                            customUI.Text = "Allargamento in curva";
                            customUI.tema = m_tema;

                            AlignmentSelectionDialog.status res = (AlignmentSelectionDialog.status)customUI.Display();

                            if (res == AlignmentSelectionDialog.status.LIST)
                            {
                                // The value returned by the dialog is compared with each
                                // ObjectId's string form, so comboTracciati's "id" must use that
                                // same form. If nothing matches, bAlFound stays false.
                                string id = customUI.alignmentName;

                                foreach (ObjectId objId in m_ObjectIds)
                                {
                                    if (objId.ToString() == id)
                                    {
                                        m_Alignment = tr.GetObject(objId, OpenMode.ForWrite) as Alignment;
                                        bAlFound = true;
                                        break;
                                    }
                                }
                            }
                            else if (res == AlignmentSelectionDialog.status.MANUAL)
                            {
                                // Create a prompt options object so that we can control our
                                // prompt for the entity selection
                                PromptEntityOptions entOpts = new PromptEntityOptions("\nSelezionare tracciato:");

                                // Set the reject message and add the Alignment type to the list of allowable classes, excluding subclasses
                                entOpts.SetRejectMessage("\nLa selezione deve essere un tracciato:\n");
                                // Passing false for match-derived restricts the pick to Alignment
                                // itself.
                                entOpts.AddAllowedClass(typeof(Alignment), false);

                                // Ask the user to select an entity
                                PromptEntityResult entRes = m_Editor.GetEntity(entOpts);

                                // If the prompt status is OK, objects were selected
                                if (entRes.ObjectId.IsNull == false)
                                {
                                    // A cancelled pick leaves the id null, so bAlFound stays
                                    // false.
                                    ObjectId id = entRes.ObjectId;
                                    m_Alignment = tr.GetObject(id, OpenMode.ForWrite) as Alignment;
                                    bAlFound = true;
                                }
                            }
                        }

                        if (bAlFound)
                        {
                            // bAlFound is reused here to mean "the criteria file is suitable".
                            bAlFound = false;
                            // This is the design criteria file name assigned to the alignment. The
                            // check below is a case-insensitive substring match against
                            // nomefile_DM.
                            string tmp = m_Alignment.CriteriaFileName;

                            if (tipoCalcolo == "S" || tipoCalcolo == "C")
                            {
                                if (tmp.Contains(nomefile_DM, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    bAlFound = true;
                                }
                            }
                            if (tipoCalcolo == "R")
                            {
                                // Type 1 is tested before type 2. For example, a criteria file
                                // containing "IT_DM-INTERSEZIONI_2006_Tipo2" leads to
                                // classi_stradali_rampe_Tipo2.xml being read.
                                if (tmp.Contains(nomefile_DM.Replace("#N#", "1"), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    nomefile_classi_stradali = nomefile_classi_stradali.Replace("#N#", "1");
                                    bAlFound = true;
                                }
                                else if (tmp.Contains(nomefile_DM.Replace("#N#", "2"), StringComparison.InvariantCultureIgnoreCase))
                                {
                                    nomefile_classi_stradali = nomefile_classi_stradali.Replace("#N#", "2");
                                    bAlFound = true;
                                }
                            }

                            if (bAlFound)
                            {
                                // Reads the road class stored on the alignment by an earlier run.
                                // An empty string means none is stored.
                                String codicecategoria = ReadObjectXDATA();

                                AllargamentoCurvaDialog customUI = new AllargamentoCurvaDialog();
                                customUI.roadclassCombo.Items.Clear();
                                // The combo shows each class's "descrizione" and holds its "nome".
                                // A saved code is matched against "nome" through SelectedValue.
                                customUI.roadclassCombo.DataSource = comboClassi();
                                customUI.roadclassCombo.DisplayMember = "descrizione";
                                customUI.roadclassCombo.ValueMember = "nome";
                                customUI.roadclassCombo.BindingContext = customUI.BindingContext;

                                customUI.tema = m_tema;

                                if (codicecategoria == "")
                                {
                                    // With no saved class, the first entry is preselected.
                                    customUI.roadclassCombo.SelectedIndex = 0;
                                }
                                else
                                {
                                    customUI.roadclassCombo.SelectedValue = codicecategoria;
                                }

                                DialogResult res = (DialogResult)customUI.Display();

                                // DialogResult.None is the confirming result here as well. Any
                                // other value leaves the transaction neither committed nor aborted
                                // before it is disposed.
                                if (res == DialogResult.None)
                                {
                                    // The dialog values are copied into shared fields before
                                    // leggeTracciato runs, and they stay set after this command
                                    // returns.
                                    ROAD_CLASS = customUI.roadClass;
                                    LARG_CORSIA = customUI.largCorsia;
                                    NUM_CORSIE = customUI.numCorsie;
                                    RIDUZ_ALL = customUI.riduzAllargCorsia;
                                    DIST_CARR = customUI.distCarr;

                                    // Saving the class on the alignment lets the next run
                                    // preselect it. A failed write only skips the message.
                                    if (WriteObjectXDATA(ROAD_CLASS))
                                    {
                                        m_Editor.WriteMessage("Classe stradale " + ROAD_CLASS + " associata al tracciato " + m_Alignment.Name + Convert.ToChar(10));
                                    }

                                    // leggeTracciato's result decides the outcome: true commits
                                    // and reports success, false aborts every change made in this
                                    // transaction.
                                    if (leggeTracciato())
                                    {
                                        tr.Commit();

                                        m_Editor.WriteMessage("Allargamento in curva calcolato correttamente" + Convert.ToChar(10));
                                        MessageBox.Show("Allargamento in curva calcolato correttamente", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    else
                                    {
                                        tr.Abort();

                                        m_Editor.WriteMessage("Allargamento in curva non necessario" + Convert.ToChar(10));
                                        MessageBox.Show("Allargamento in curva non necessario", "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                }
                            }
                            else
                            {
                                // Reached when the alignment's criteria file does not contain the
                                // expected name. The message shows the base name with "-(v.*).XML"
                                // so the user knows which file to assign.
                                m_Editor.WriteMessage("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML" + Convert.ToChar(10));

                                MessageBox.Show("ERRORE: per la creazione diagrammi si deve assegnare al tracciato un file di parametri " + nomefile_DM + "-(v.*).XML", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                }
            }
            catch (System.SystemException exc)
            {
                // Errors from any step are logged here, and the transaction is disposed without a
                // commit.
                m_Editor.WriteMessage("ERRORE: " + exc.Message + Convert.ToChar(10));
            }

            // The regen and the error message box run whether or not the calculation went ahead.
            m_Editor.Regen();

            if (errore != "")
            {
                MessageBox.Show(errore, "Allargamento in Curva", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        [CommandMethod("VerificaAltimetrica")]
        public void ProfileCheckS()
        {
            // Same entry pattern as the widening commands: each command passes a one-letter mode
            // to ProfileCheck, here "S".
            ProfileCheck("S");
        }

        [CommandMethod("VerificaAltimetricaRampe")]
        public void ProfileCheckR()
        {
            // Mode "R" is the ramp variant.
            ProfileCheck("R");
        }

        [CommandMethod("VerificaAltimetricaCiclo")]
        public void ProfileCheckC()
        {
            // Mode "C" is the third variant of the profile check.
            ProfileCheck("C");
        }
    }
}
