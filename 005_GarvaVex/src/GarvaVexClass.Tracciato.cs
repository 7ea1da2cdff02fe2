/*
 * Works on a Civil 3D alignment, mostly the one held in m_Alignment. ZoomToSegment turns an "n" or
 * "n.m" index into an alignment entity or sub-entity and passes its endpoints to ZoomToWindow,
 * which fits the current view to the box they span. WriteObjectXDATA and ReadObjectXDATA store and
 * read back a "T=" tagged string under the C3DCKIT registered application. listElements prints
 * every sub-entity of an alignment the user picks. leggeTracciato flattens all sub-entities of
 * m_Alignment into one ordered list and looks for arc patterns, handing each match to a
 * creaAllargamento variant. WriteObjectXDATA and leggeTracciato use
 * m_TransactionManager.TopTransaction, so a transaction must already be open when they are called.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;



using ACAD = Autodesk.AutoCAD.ApplicationServices.Application;
using acApp = Autodesk.AutoCAD.ApplicationServices.Application;
using TG = Autodesk.AutoCAD.ApplicationServices;

namespace GarvaVex
{
#pragma warning disable CA1416

    public partial class GarvaVexClass : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {

        /// <summary>
        /// Both parts of idx are 1-based. For "3.2", entity order 2 is used (0-based), and then its
        /// sub-entity at index 1. A plain "3" zooms to the whole entity at order 2.
        /// </summary>
        public void ZoomToSegment(string idx)
        {
            try
            {
                // A dot marks a sub-entity reference. The text before it selects the entity and
                // the text after it selects the sub-entity.
                if (idx.Contains("."))
                {
                    /* info sul subentity */
                    AlignmentEntity ApiEntity = m_Alignment.Entities.GetEntityByOrder(Convert.ToInt32(idx.Substring(0, idx.IndexOf("."))) - 1);

                    if (ApiEntity != null)
                    {
                        // Takes the text after the first dot, converts it and subtracts 1. For
                        // "3.2" this gives sub-entity index 1.
                        AlignmentSubEntity subEntity = ApiEntity[Convert.ToInt32((idx.Substring(idx.IndexOf(".")+1)))-1];
                        if (subEntity != null)
                        {
                            ZoomToWindow(subEntity.StartPoint, subEntity.EndPoint);
                        }
                    }
                }
                else
                {
                    // Without a dot, the whole string is the 1-based entity order.
                    AlignmentCurve ApiCurve = (AlignmentCurve)m_Alignment.Entities.GetEntityByOrder(Convert.ToInt32(idx) - 1);

                    if (ApiCurve != null)
                    {
                        ZoomToWindow(ApiCurve.StartPoint, ApiCurve.EndPoint);
                    }
                }

            }
            catch (System.Exception ex)
            {
                // Any failure is swallowed, such as a non-numeric part or an index out of range,
                // so the view simply stays unchanged.
                return;
            }

        }

        /// <summary>
        /// Builds the view from the axis-aligned box of the two points. For A(10,50) and B(30,20):
        /// width 20, height 30, centre (10+10, 20+15) = (20,35). Only AutoCAD runtime exceptions
        /// are caught, so other exception types propagate to the caller.
        /// </summary>
        void ZoomToWindow(Point2d PointA, Point2d PointB)
        {
            try
            {
                Editor ed = TG.Application.DocumentManager.MdiActiveDocument.Editor;
                Database db = TG.Application.DocumentManager.MdiActiveDocument.Database;
                ViewTableRecord view = ed.GetCurrentView();
                // Nothing is opened in this transaction. The view change goes through the editor.
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {                    
                    // CenterPoint is given relative to the view target. Putting the target at the
                    // origin lets the computed centre be used directly as plan coordinates.
                    view.Target = new Point3d(0.0, 0.0, 0.0);
                    view.Width = Math.Abs(PointB.X - PointA.X);
                    view.Height = Math.Abs(PointB.Y - PointA.Y);
                    view.CenterPoint = new Point2d(Math.Min(PointA.X, PointB.X) + view.Width / 2.0, Math.Min(PointA.Y, PointB.Y) + view.Height / 2.0);
                    ed.SetCurrentView(view);
                    tr.Commit();
                }
            }
            catch (Autodesk.AutoCAD.Runtime.Exception ex)
            {
                return;
            }
        }

        /// <summary>
        /// Replaces the C3DCKIT XData group on m_Alignment with two items: the application name,
        /// then "T=" followed by tipo. m_Alignment must be open for write inside the caller's top
        /// transaction. The method always returns true.
        /// </summary>
        public bool WriteObjectXDATA(string tipo)
        {
            Transaction tr = m_TransactionManager.TopTransaction;
            {
                // read/create RegAppTable
                RegAppTable rApps = tr.GetObject(m_Database.RegAppTableId, OpenMode.ForWrite) as RegAppTable;
                // The application name has to be registered before XData can reference it. The
                // check also stops a duplicate record from being added on later calls.
                if (!rApps.Has("C3DCKIT"))
                {
                    RegAppTableRecord rat = new RegAppTableRecord();
                    rat.Name = "C3DCKIT";
                    rApps.Add(rat);
                    // This hands the new record to the transaction, so it is saved when the
                    // transaction commits.
                    tr.AddNewlyCreatedDBObject(rat, true);
                }

                // read/create ATTRIB
                var xdata = m_Alignment.GetXDataForApplication("C3DCKIT");
                // For tipo "A", the stored string is "T=A".
                TypedValue[] dataBag = new TypedValue[2] { new TypedValue((int)DxfCode.ExtendedDataRegAppName, "C3DCKIT"), new TypedValue((int)DxfCode.ExtendedDataAsciiString, "T=" + tipo) };

                m_Alignment.XData = new ResultBuffer(dataBag);


            }
            return true;
        }

        /// <summary>
        /// Returns the text after "T=" from the first matching XData item; for "T=A" that is "A".
        /// It returns an empty string when the alignment has no C3DCKIT XData or no item starting
        /// with "T=". The first item, the application name, never matches.
        /// </summary>
        public string ReadObjectXDATA()
        {
            String ret = "";

            var xdata = m_Alignment.GetXDataForApplication("C3DCKIT");
            if (xdata != null)
            {
                var xdataEnumerator = xdata.GetEnumerator();
                while (xdataEnumerator.MoveNext())
                {
                    TypedValue xdataItem = xdataEnumerator.Current;
                    // Each value is compared as text, whatever its XData type.
                    if (xdataItem.Value.ToString().StartsWith("T="))
                    {
                        ret = xdataItem.Value.ToString().Substring(2);
                        break;
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// Opens its own transaction and asks the user to pick an alignment. It then walks the
        /// entities from FirstEntity through EntityAfter up to LastEntity. One line is written per
        /// sub-entity, for example "2.0: Line (100-250)", showing the entity counter, the
        /// sub-entity index and the start and end stations.
        /// </summary>
        public void listElements()
        {
            CivilDocument AcDocument = CivilApplication.ActiveDocument;
            Editor ed = TG.Application.DocumentManager.MdiActiveDocument.Editor;
            Database db = TG.Application.DocumentManager.MdiActiveDocument.Database;

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                // Prompt user to select an Alignment
                PromptEntityOptions alignmentOptions = new PromptEntityOptions("\nSelect Alignment to Offset:");
                alignmentOptions.SetRejectMessage("\nObject must be an Alignment:\n");
                alignmentOptions.AddAllowedClass(typeof(Alignment), false);
                Autodesk.AutoCAD.DatabaseServices.ObjectId AlignmentId
                            = ed.GetEntity(alignmentOptions).ObjectId;
                // A cancelled prompt leaves the id null: nothing to list.
                if (AlignmentId.IsNull)
                    return;

                // "Open" the Alignment
                Alignment myAlignment =
                    tr.GetObject(AlignmentId, OpenMode.ForRead) as Alignment;




                // Get entities
                int currAlignEntityId = myAlignment.Entities.FirstEntity;
                // A 1-based count of entities in traversal order; the sub-entity index sC printed
                // next to it starts at 0.
                int counter = 0;

                // The value -1 is set once LastEntity has been listed, which ends the walk.
                while (currAlignEntityId != -1)
                {

                    // Get entity
                    AlignmentEntity ApiEntity = myAlignment.Entities.EntityAtId(currAlignEntityId);
                    /* ogni entity può contenere più sub entity */
                    counter++;
                    
                    for (int sC = 0; sC < ApiEntity.SubEntityCount; sC++)
                    {
                        AlignmentSubEntity subEntity = ApiEntity[sC];
                        
                        // Each case writes a type label. Sub-entities of any other type are
                        // reported as "NoType".
                        switch (subEntity.SubEntityType)
                        {
                            case AlignmentSubEntityType.Arc:
                                AlignmentSubEntityArc ArcEntity = (AlignmentSubEntityArc)subEntity;
                                ed.WriteMessage("\n"+counter.ToString()+ "."+sC.ToString()+": Arc (" + subEntity.StartStation.ToString() + "-" + subEntity.EndStation.ToString() + ")");
                                // Arc and the default case also write to the console, besides the
                                // command line.
                                System.Console.WriteLine("AlignmentSubEntityType.Arc");
                                break;
                            case AlignmentSubEntityType.Line:
                                AlignmentSubEntityLine linEntity = (AlignmentSubEntityLine)subEntity;
                                ed.WriteMessage("\n" + counter.ToString() + "."+sC.ToString() + ": Line (" + subEntity.StartStation.ToString() + "-" + subEntity.EndStation.ToString() + ")");
                                break;
                            case AlignmentSubEntityType.Spiral:
                                AlignmentSubEntitySpiral SpiralEntity = (AlignmentSubEntitySpiral)subEntity;
                                ed.WriteMessage("\n" + counter.ToString() + "." + sC.ToString() + ": Spiral (" + subEntity.StartStation.ToString() + "-" + subEntity.EndStation.ToString() + ")");
                                break;
                            default:
                                // Do nothing
                                ed.WriteMessage("\n" + counter.ToString() + "."+sC.ToString() + ": NoType");
                                System.Console.WriteLine("Default case");
                                break;
                        }

                    }

                    // prep for next iteration
                    if (ApiEntity.EntityId != myAlignment.Entities.LastEntity)
                    { currAlignEntityId = ApiEntity.EntityAfter; }
                    else { currAlignEntityId = -1; }


                }

                // Committed even though nothing was changed.
                tr.Commit();
            }
        }

        /// <summary>
        /// Returns true if at least one creaAllargamento variant reported success. It returns false
        /// when none did, or when a SystemException stops the scan early; that case also writes a
        /// message to the command line.
        /// </summary>
        public bool leggeTracciato()
        {
            bool retVal = false;
            try
            {
                Transaction tr = m_TransactionManager.TopTransaction;
                {
                    List<AlignmentSubEntity> lstEnt = new List<AlignmentSubEntity>();
                    AlignmentEntity ApiEntity = null;

                    /* stiliamo una lista appiattita delle sub-entity */
                    do
                    {
                        // The first pass starts at FirstEntity and each later pass follows
                        // EntityAfter. The do-while condition ends the loop right after
                        // LastEntity's sub-entities are added, so the list keeps alignment order.
                        if (ApiEntity == null)
                        {
                            ApiEntity = m_Alignment.Entities.EntityAtId(m_Alignment.Entities.FirstEntity);
                        }
                        else
                        {
                            ApiEntity = m_Alignment.Entities.EntityAtId(ApiEntity.EntityAfter);
                        }

                        for (int sC = 0; sC < ApiEntity.SubEntityCount; sC++)
                        {
                            lstEnt.Add(ApiEntity[sC]);
                        }

                    }
                    while (ApiEntity.EntityId != (m_Alignment.Entities.LastEntity));

                    /* adesso dovrei avere la lista tutta spianata e quindi vado a cercare arco di allargamento */
                    for (int c = 0; c < (lstEnt.Count - 1); c++)
                    {
                        // The loop stops before the last element, so an arc in final position is
                        // never examined. This also keeps lstEnt[c + 1] inside the list for the
                        // Line-Arc-Line check below.
                        if (lstEnt[c].SubEntityType == AlignmentSubEntityType.Arc)
                        {
                            AlignmentSubEntityArc cArco = (AlignmentSubEntityArc)lstEnt[c];
                            // Logged for every arc found, before any pattern is tested.
                            scriveLog("ALLARGAMENTO", true);
                            // controlli per verificare se è tutto a posto
                            if (
                                c >= 2 && c + 2 < lstEnt.Count &&
                                lstEnt[c - 1].SubEntityType == AlignmentSubEntityType.Spiral &&
                                (lstEnt[c - 2].SubEntityType == AlignmentSubEntityType.Line || lstEnt[c - 2].SubEntityType == AlignmentSubEntityType.Spiral)
                                )
                            {
                                // Matches Spiral-Arc-Spiral with a Line or Spiral on each side.
                                // For [Line, Spiral, Arc, Spiral, Line] at c=2, c+2=4 < 5 holds.
                                // Note the argument order: the inner spiral c-1 is passed before
                                // the outer element c-2.
                                if (lstEnt[c + 1].SubEntityType == AlignmentSubEntityType.Spiral &&
                                    (lstEnt[c + 2].SubEntityType == AlignmentSubEntityType.Line || lstEnt[c + 2].SubEntityType == AlignmentSubEntityType.Spiral)
                                    )
                                {
                                    if (creaAllargamento(lstEnt[c - 1], lstEnt[c - 2], cArco, lstEnt[c + 1], lstEnt[c + 2]))
                                    {
                                        retVal = true;

                                    }
                                }
                            }

                            /* controlliamo se magari lo spiraling è un triplo */
                            if (
                                c >= 2 && c + 4 < lstEnt.Count &&
                                lstEnt[c - 1].SubEntityType == AlignmentSubEntityType.Spiral &&
                                (lstEnt[c - 2].SubEntityType == AlignmentSubEntityType.Line || lstEnt[c - 2].SubEntityType == AlignmentSubEntityType.Spiral)
                                )
                            {
                                // Matches the compound Spiral-Arc-Spiral-Arc-Spiral with Line or
                                // Spiral ends; this needs c+4 in range. It cannot fire at the same
                                // c as the single pattern, which needs a Line or Spiral at c+2.
                                // When the loop later reaches the second arc, its element at c-2
                                // is an arc, so the single pattern does not match it again.
                                if (lstEnt[c + 1].SubEntityType == AlignmentSubEntityType.Spiral &&
                                    lstEnt[c + 2].SubEntityType == AlignmentSubEntityType.Arc &&
                                    lstEnt[c + 3].SubEntityType == AlignmentSubEntityType.Spiral &&
                                    (lstEnt[c + 4].SubEntityType == AlignmentSubEntityType.Line || lstEnt[c + 4].SubEntityType == AlignmentSubEntityType.Spiral)
                                    )
                                {
                                    AlignmentSubEntityArc carco = (AlignmentSubEntityArc)lstEnt[c + 2];
                                    if (creaAllargamento2(lstEnt[c - 1], lstEnt[c - 2], cArco, lstEnt[c + 1], carco, lstEnt[c + 3], lstEnt[c + 4]))
                                    {
                                        retVal = true;

                                    }
                                }
                            }

                            /* caso speciale in cui non ci sono spirali ma delle line secche */
                            if (
                                c >= 1 &&
                                lstEnt[c - 1].SubEntityType == AlignmentSubEntityType.Line &&
                                lstEnt[c + 1].SubEntityType == AlignmentSubEntityType.Line
                                )
                            {
                                // Plain Line-Arc-Line with no spirals. c >= 1 keeps c-1 valid, and
                                // the loop bound keeps c+1 valid.
                                if (creaAllargamento3(lstEnt[c - 1], cArco, lstEnt[c + 1]))
                                {
                                    retVal = true;

                                }

                            }
                        }
                    }

                }
            }
            catch (System.SystemException ex)
            {
                // Convert.ToChar(10) appends a line feed after the message.
                m_Editor.WriteMessage("Errore lettura tracciato (" + ex.Message + ")"+Convert.ToChar(10));
            }
            // Keeps any true already set before an exception was caught.
            return retVal;
        }

    }
}
