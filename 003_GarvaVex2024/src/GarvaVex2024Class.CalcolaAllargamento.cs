/*
 * Draws widening outlines where the sight distance along m_Alignment falls short: for each station
 * whose MinimumSightDistance exceeds SightDistance, a circle of that radius around the observer
 * point is cut against a target offset line, and the chords to the accepted hits are merged into
 * one envelope per run of short stations. calcolaAllargamento runs up to four passes in fixed
 * order: right side, right side lane change, left side, left side lane change. Each pass has three
 * stages. A scan transaction builds point lists and is aborted, a cleanup transaction cuts loops
 * out of each list and is aborted too, and a committed transaction hands each list to
 * disegnaPolilinea3d and colours what it returns. The passes share only the inputs and the fields
 * m_Alignment, m_Database, m_TransactionManager and m_Editor, and each pass recomputes its own
 * offsets. One catch wraps all four passes, so an exception in one pass skips every pass after it
 * and only prints a message.
 */
using System;
using System.Collections.Generic;


using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Interop;

using Application = Autodesk.AutoCAD.ApplicationServices.Application;

using Autodesk.AutoCAD.Interop.Common;
using System.Windows.Forms;

using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.Customization;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.Aec.ApplicationServices;
using Autodesk.Aec.PropertyData;
using Autodesk.Aec;
using Autodesk.AutoCAD.Colors;
using Autodesk.Aec.Geometry;
using Autodesk.Aec.Land;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.Aec.Publishing.AutoCAD;

// calcolo formule SSP
using System.Diagnostics.PerformanceData;

// Selezione oggetti
using Autodesk.AutoCAD.Windows;
using Autodesk.Gis.Map;

// Evidenziazione
using Autodesk.AutoCAD.GraphicsInterface;

// Elenco

// Cartelle
using System.Management;

// Scrittura su TXT
using System.Runtime.Remoting.Metadata.W3cXsd2001;

// creazione punti
using Autodesk.AutoCAD.BoundaryRepresentation;
    
using Autodesk.AutoCAD.Customization.Internal;

// estrazione punti do polilinea
using Autodesk.Civil.DatabaseServices.Styles;
using System.Reflection.Emit;
using System.Xml.Linq;
// cogo
using Autodesk.AutoCAD.GraphicsSystem;
using Autodesk.Aec.PropertyData.DatabaseServices;
using System.Security.Cryptography;

// estrazione punti do polilinea
using Autodesk.Civil.DatabaseServices;
using Autodesk.AutoCAD.Windows.ToolPalette;
using Autodesk.AutoCAD.Windows.Data;
using Microsoft.VisualBasic.FileIO;
using System.Reflection.Emit;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : Autodesk.AutoCAD.Runtime.IExtensionApplication
    {

        /// <summary>
        /// datiVis feeds the two right-hand passes and datiVisR the two left-hand ones, and a null
        /// list skips its side entirely. tipoDiagramma chooses the offsets by exact, case-sensitive
        /// comparison with "Arresto", "Sorpasso" and "Corsia", and only "Corsia" enables the two
        /// lane-change passes. corsia is a lane number held as text and largCorsia the lane width;
        /// together they place the observer line. Nothing is returned: results appear only through
        /// disegnaPolilinea3d, the colours set on what it returns, and editor messages.
        /// </summary>
        public void calcolaAllargamento(List<subDatiVis> datiVis, List<subDatiVis> datiVisR, string tipoDiagramma, string corsia, double largCorsia)
        {
            // Any SystemException, including a FormatException from converting corsia, jumps to
            // the catch at the end. A using block left that way disposes its transaction without a
            // commit, so that transaction's changes are rolled back, while passes that already
            // committed keep their polylines.
            try
            {
                // VISIBILITA' DX
                if (datiVis != null)
                {
                    // linee receives one point list for each run of consecutive short entries, and
                    // each list later becomes one outline.
                    List<List<Point3d>> linee = new List<List<Point3d>>();

                    // Scratch transaction: circles and chords are appended to model space and
                    // intersected here, and the Abort at its end rolls them back. Only the Point3d
                    // values copied into linee outlive it.
                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        // Model space is opened for write because every circle and chord of the
                        // scan is appended to it.
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        // A non-numeric corsia throws here and ends the whole method through the
                        // outer catch. A null string converts to 0, which puts the observer half a
                        // lane width on the negative side.
                        int iCorsia = Convert.ToInt32(corsia);
                        // offsetVis places the observer in the middle of lane iCorsia, counted
                        // from the alignment outwards. Example with corsia "2" and largCorsia 3.5:
                        // (2 − 1) × 3.5 + 3.5 / 2 = 5.25.
                        double offsetVis = 0;
                        double offsetPuntiVis = 0;

                        // The target offset depends on the diagram. Arresto keeps the target on
                        // the observer line (5.25 in the example), Sorpasso moves it one lane
                        // width towards the alignment (1.75), and Corsia moves it one and a half
                        // widths, which is 0 for lane 2. Any other tipoDiagramma leaves both
                        // offsets at 0.
                        if (tipoDiagramma == "Arresto")
                        {
                            offsetVis = (iCorsia - 1) * largCorsia + largCorsia / 2;
                            offsetPuntiVis = (iCorsia - 1) * largCorsia + largCorsia / 2;
                        }
                        else if (tipoDiagramma == "Sorpasso")
                        {
                            offsetVis = (iCorsia - 1) * largCorsia + largCorsia / 2;
                            offsetPuntiVis = offsetVis - largCorsia; ;
                        }
                        else if (tipoDiagramma == "Corsia")
                        {
                            offsetVis = (iCorsia - 1) * largCorsia + largCorsia / 2;
                            offsetPuntiVis = offsetVis - largCorsia * 1.5;
                        }

                        // crea tracciato main
                        ObjectId newmain = Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offsetVis, m_Alignment.StyleId);
                        // Both offset alignments copy the style of m_Alignment. The right-hand
                        // passes use these offsets as positive values, and the left-hand passes
                        // use the same amounts negated.
                        Alignment tempPlineMain = tr.GetObject(newmain, OpenMode.ForRead) as Alignment;
                        Polyline plMain = tr.GetObject(tempPlineMain.GetPolyline(), OpenMode.ForRead) as Polyline;

                        // crea tracciato per punto minima distanza
                        ObjectId newpunti = Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetPuntiVis, m_Alignment.StyleId);
                        Alignment tempPlinePunti = tr.GetObject(newpunti, OpenMode.ForRead) as Alignment;
                        // Intersections below are taken on this offset polyline, and each hit's
                        // station on m_Alignment is compared with s.StartStation.
                        Polyline plTarget = tr.GetObject(tempPlinePunti.GetPolyline(), OpenMode.ForRead) as Polyline;

                        // rigaDaAggiungere receives the merged points of a run when that run
                        // closes, and lineeParziali holds the chords of the run that is still
                        // open.
                        List<Point3d> rigaDaAggiungere = new List<Point3d>();
                        List<Line> lineeParziali = new List<Line>();

                        // punti is replaced with a fresh collection before every IntersectWith
                        // call, because IntersectWith adds its results to the collection it
                        // receives and would otherwise mix in earlier hits.
                        Point3dCollection punti = new Point3dCollection();
                        // puntoMinimo holds the accepted hit and is read only in the same entry,
                        // after a hit has set it.
                        Point3d puntoMinimo = new Point3d();

                        // The loop runs one step past the last entry: the empty entry there counts
                        // as sufficient, so a deficit run that reaches the end is closed into linee.
                        for (int i = 0; i <= datiVis.Count; i++)
                        {
                            subDatiVis s = i < datiVis.Count ? datiVis[i] : new subDatiVis();

                            // An entry is short when the required distance exceeds the available
                            // one. Equal values count as sufficient, so such an entry closes the
                            // open run.
                            if (s.MinimumSightDistance > s.SightDistance)
                            {
                                double x = 0;
                                double y = 0;
                                // puntoCentro is the observer position: the point at the entry's
                                // StartStation, offsetVis away from m_Alignment, with Z forced to
                                // 0 so the circle and the chords lie in the XY plane.
                                m_Alignment.PointLocation(s.StartStation, offsetVis, ref x, ref y);

                                Point3d puntoCentro = new Point3d(x, y, 0);
                                // The radius is the required sight distance, so every crossing
                                // with plTarget lies exactly MinimumSightDistance from the
                                // observer.
                                Circle c = new Circle();
                                c.Center = puntoCentro;
                                c.Radius = s.MinimumSightDistance;
                                btr.AppendEntity(c);
                                tr.AddNewlyCreatedDBObject(c, true);

                                // The flag starts as true and turns false only when a hit beyond
                                // StartStation is accepted.
                                bool minimoNonTrovato = true;
                                punti = new Point3dCollection();
                                // OnBothOperands keeps only points that lie on both the circle and
                                // the target polyline. No extension of either curve contributes
                                // hits.
                                plTarget.IntersectWith(c, Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                // Hits are checked in the order IntersectWith returned them. The
                                // first hit whose station lies past StartStation is taken, and it
                                // is not necessarily the one with the smallest station.
                                foreach (Point3d p in punti)
                                {
                                    try
                                    {
                                        // A hit that throws is skipped, and the search goes on
                                        // with the next one.
                                        double stazionePunto = 0, offsetPunto = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stazionePunto, ref offsetPunto);

                                        // The test is strict, so a hit exactly at StartStation is
                                        // rejected. Example: observer at station 100 with radius
                                        // 80 and hits at roughly 22 and 178; only the hit near 178
                                        // qualifies.
                                        if (stazionePunto > s.StartStation)
                                        {
                                            puntoMinimo = p;
                                            minimoNonTrovato = false;
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        minimoNonTrovato = true;
                                    }
                                }

                                // se non hai trovato il punto di minima distanza, aggiungi i punti precedenti e ricomincia
                                if (!minimoNonTrovato)
                                {
                                    // disegna linea minima distanza

                                    Line l = new Line(puntoCentro, puntoMinimo);
                                    btr.AppendEntity(l);
                                    tr.AddNewlyCreatedDBObject(l, true);
                                    // In this pass each chord runs from the observer to the hit.
                                    // The merged list therefore starts at the first observer point
                                    // and ends at the last hit.
                                    lineeParziali.Add(l);
                                }
                                else
                                {
                                    // A short entry whose circle gives no accepted hit ends the
                                    // run the same way a sufficient entry does. The open chords
                                    // are merged and the list restarts, and this entry adds no
                                    // chord of its own.
                                    if (lineeParziali.Count > 0)
                                    {
                                        // With a single chord the inner loop never runs, and the
                                        // list is just that chord's two ends.
                                        rigaDaAggiungere = new List<Point3d>();

                                        rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                        Line lineaTest = lineeParziali[0];

                                        // Walks the chords in order and keeps the crossing of each
                                        // one with the last chord that produced a crossing. This
                                        // traces the envelope of the chords, up to the last chord.
                                        for (int j = 0; j < lineeParziali.Count - 1; j++)
                                        {
                                            punti = new Point3dCollection();
                                            // lineaTest moves on only when a crossing is found. A
                                            // chord that misses it is skipped, and the next chord
                                            // is still tested against the same lineaTest. Example
                                            // with chords A, B, C, where A meets B at P and B
                                            // meets C at Q: the list becomes A.start, P, Q, C.end.
                                            lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                            if (punti.Count > 0)
                                            {
                                                rigaDaAggiungere.Add(punti[0]);
                                                lineaTest = lineeParziali[j + 1];
                                            }
                                        }

                                        // The last chord's end point closes the list even if that
                                        // chord never crossed lineaTest.
                                        rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                        linee.Add(rigaDaAggiungere);
                                        // The reset lets the next short entry start a new run
                                        // instead of extending the closed one.
                                        lineeParziali = new List<Line>();
                                    }
                                }
                            }
                            else
                            {
                                // A sufficient entry runs the same merge as the branch above
                                // whenever a run is open. With no open run nothing happens, so
                                // consecutive sufficient entries leave linee unchanged.
                                if (lineeParziali.Count > 0)
                                {
                                    rigaDaAggiungere = new List<Point3d>();

                                    rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                    Line lineaTest = lineeParziali[0];

                                    for (int j = 0; j < lineeParziali.Count - 1; j++)
                                    {
                                        punti = new Point3dCollection();
                                        lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                        if (punti.Count > 0)
                                        {
                                            rigaDaAggiungere.Add(punti[0]);
                                            lineaTest = lineeParziali[j + 1];
                                        }
                                    }

                                    rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                    linee.Add(rigaDaAggiungere);
                                    lineeParziali = new List<Line>();
                                }
                            }
                        }

                        // The Abort rolls back every circle and chord appended during the scan.
                        // linee holds only Point3d values, which are structs, so the points
                        // survive it.
                        tr.Abort();
                    }

                    // pulitura receives one cleaned list per entry of linee, in the same order.
                    // raw is the list being filled and is replaced after each envelope.
                    List<List<Point3d>> pulitura = new List<List<Point3d>>();
                    List<Point3d> raw = new List<Point3d>();

                    // Second scratch transaction: the segments are appended to model space,
                    // intersected with each other, and rolled back by the Abort at its end.
                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        foreach (List<Point3d> l in linee)
                        {
                            List<Line> linePulite = new List<Line>();
                            int i = 0;

                            // The envelope is rebuilt as consecutive segments. A list of n points
                            // gives n − 1 segments, each one starting where the previous one ends.
                            for (i = 0; i < l.Count - 1; i++)
                            {
                                Line newLine = new Line(l[i], l[i + 1]);
                                btr.AppendEntity(newLine);
                                tr.AddNewlyCreatedDBObject(newLine, true);

                                linePulite.Add(newLine);
                            }

                            Point3dCollection punti = new Point3dCollection();

                            // Loop removal. For segment i the search starts at the last segment
                            // and walks back to i + 3, so the farthest crossing segment is found
                            // first and the largest loop is cut. Segment i + 1 shares an endpoint
                            // with i and is never tested, and neither is i + 2. With fewer than
                            // four segments the body never runs and the tail loop below copies
                            // every segment.
                            for (i = 0; i < linePulite.Count - 3; i++)
                            {
                                bool found = false;
                                int j = 0;

                                for (j = linePulite.Count - 1; j > i + 2; j--)
                                {
                                    punti = new Point3dCollection();
                                    linePulite[i].IntersectWith(linePulite[j], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                    if (punti.Count > 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                }

                                // A crossing replaces segments i to j with three points: the start
                                // of i, the crossing, and the end of j; everything in between is
                                // dropped. Example with segments s0 to s4 where s0 crosses s3: j =
                                // 4 misses and j = 3 hits, so raw gets s0.start, X, s3.end. i
                                // becomes 3 and then 4, which ends the loop because 4 is not below
                                // 5 − 3, and the tail loop adds s4.
                                if (found)
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(punti[0]);
                                    raw.Add(linePulite[j].EndPoint);
                                    // Setting i to j, followed by the loop's i++, resumes the scan
                                    // at the segment after j.
                                    i = j;
                                }
                                else
                                {
                                    // Without a crossing, segment i is kept whole. Its end point
                                    // equals the next segment's start, so raw ends up with
                                    // coincident pairs that the next stage of this pass merges.
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(linePulite[i].EndPoint);
                                }
                            }

                            // Emits the last segments the main loop never reached, from the index it
                            // stopped at. When it exits through i = j, that index can already be past
                            // the end and nothing is added.
                            for (int k = i; k < linePulite.Count; k++)
                            {
                                raw.Add(linePulite[k].StartPoint);
                                raw.Add(linePulite[k].EndPoint);
                            }

                            // Every envelope yields exactly one list in pulitura, even when
                            // nothing was cut.
                            pulitura.Add(raw);
                            raw = new List<Point3d>();
                        }

                        // The Abort rolls back the temporary segments, so the drawing keeps none
                        // of them.
                        tr.Abort();
                    }

                    // Consecutive points closer than 0.001 on each of X, Y and Z are merged, which
                    // collapses the coincident endpoint pairs left in raw. Example: A, B, B, C
                    // becomes A, B, C.
                    foreach (List<Point3d> dp in pulitura)
                    {
                        for (int i = 0; i < dp.Count - 1; i++)
                        {
                            try
                            {
                                // The test is made per axis, giving a box of half-width 0.001
                                // around dp[i], not a Euclidean distance.
                                if (Math.Abs(dp[i].X - dp[i + 1].X) < 0.001 && Math.Abs(dp[i].Y - dp[i + 1].Y) < 0.001 && Math.Abs(dp[i].Z - dp[i + 1].Z) < 0.001)
                                {
                                    // After a removal i still advances, so the point that moved
                                    // into position i + 1 is not compared with dp[i] in this pass.
                                    dp.RemoveAt(i + 1);
                                }
                            }
                            catch (System.SystemException se)
                            {
                            }
                        }
                    }

                    // One pass over each list swaps neighbours whose stations are out of order.
                    // Example with stations 10, 30, 20: at i = 1 the 30 and the 20 swap, giving
                    // 10, 20, 30. A single pass can carry a high station forward several places
                    // but moves a low station back by at most one place.
                    foreach (List<Point3d> dp in pulitura)
                    {
                        for (int i = 0; i < dp.Count - 1; i++)
                        {
                            try
                            {
                                // Each point is projected onto m_Alignment with extension allowed,
                                // and StationOffset reads the station of the projection. When
                                // StationOffset throws, the catch leaves that pair in its current
                                // order.
                                Point3d p1 = m_Alignment.GetClosestPointTo(dp[i], true);
                                double staz1 = 0;
                                double off1 = 0;
                                m_Alignment.StationOffset(p1.X, p1.Y, ref staz1, ref off1);

                                Point3d p2 = m_Alignment.GetClosestPointTo(dp[i + 1], true);
                                double staz2 = 0;
                                double off2 = 0;
                                m_Alignment.StationOffset(p2.X, p2.Y, ref staz2, ref off2);

                                // When the earlier point lies at the larger station, it is moved
                                // after its neighbour. The two points trade places and the list
                                // length stays the same.
                                if (staz1 > staz2)
                                {
                                    Point3d temp = dp[i];
                                    dp.RemoveAt(i);
                                    dp.Insert(i + 1, temp);
                                }
                            }
                            catch (System.SystemException se)
                            {

                            }
                        }
                    }

                    // disegna linea calcolate
                    if (pulitura.Count > 0)
                    {
                        // colori keeps the colour name of the last polyline that was drawn. It
                        // stays empty when no list yields a polyline, and then no message is
                        // printed.
                        string colori = "";
                        // Unlike the two transactions before it, this one is committed.
                        using (Transaction tr = m_TransactionManager.StartTransaction())
                        {
                            foreach (List<Point3d> p3 in pulitura)
                            {
                                // Empty lists are skipped, and a null result from
                                // disegnaPolilinea3d is skipped as well without any message.
                                if (p3.Count > 0)
                                {
                                    Polyline3d pline = disegnaPolilinea3d(p3);
                                    if (pline != null)
                                    {
                                        // colAndata has the same index, 140, as colRitornoCorsia
                                        // of the left-hand lane-change pass. The two other passes
                                        // use colAndataCorsia and colRitorno.
                                        Color c = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByColor, (short)colAndata);
                                        pline.Color = c;

                                        colori = c.ColorNameForDisplay;
                                    }
                                }
                            }

                            tr.Commit();
                        }
                        // Convert.ToChar(10) is a line feed, which ends the editor message line.
                        if (colori != "")
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità DX creata: colore " + colori + Convert.ToChar(10).ToString());
                    }
                }

                // VISIBILITA' DX (cambio corsia)

                // creazione allargamento cambio corsia
                if (datiVis != null && tipoDiagramma == "Corsia")
                {
                    // Right-hand lane-change pass. It uses the same observer and target offsets as
                    // the Corsia case above, but it accepts the first hit behind StartStation, and
                    // each chord runs from the hit to the observer.
                    List<List<Point3d>> linee = new List<List<Point3d>>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        int iCorsia = Convert.ToInt32(corsia);
                        double offsetVis = 0;
                        double offsetPuntiVis = 0;

                        // This block runs only for Corsia, so the Corsia formulas are used
                        // directly. For lane 2 and width 3.5 they give 5.25 for the observer and 0
                        // for the target.
                        offsetVis = (iCorsia - 1) * largCorsia + largCorsia / 2;
                        offsetPuntiVis = offsetVis - largCorsia * 1.5;

                        // crea tracciato main
                        ObjectId newmain = Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offsetVis, m_Alignment.StyleId);
                        Alignment tempPlineMain = tr.GetObject(newmain, OpenMode.ForRead) as Alignment;
                        Polyline plMain = tr.GetObject(tempPlineMain.GetPolyline(), OpenMode.ForRead) as Polyline;

                        // crea tracciato per punto minima distanza
                        ObjectId newpunti = Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetPuntiVis, m_Alignment.StyleId);
                        Alignment tempPlinePunti = tr.GetObject(newpunti, OpenMode.ForRead) as Alignment;
                        Polyline plTarget = tr.GetObject(tempPlinePunti.GetPolyline(), OpenMode.ForRead) as Polyline;

                        List<Point3d> rigaDaAggiungere = new List<Point3d>();
                        List<Line> lineeParziali = new List<Line>();

                        Point3dCollection punti = new Point3dCollection();
                        Point3d puntoMinimo = new Point3d();

                        // As in the first pass, the extra step with an empty entry closes a run
                        // that reaches the end of datiVis.
                        for (int i = 0; i <= datiVis.Count; i++)
                        {
                            subDatiVis s = i < datiVis.Count ? datiVis[i] : new subDatiVis();

                            if (s.MinimumSightDistance > s.SightDistance)
                            {
                                double x = 0;
                                double y = 0;
                                // The observer sits on the same positive offset as in the first
                                // pass, so the circles are the same; only the choice of hit
                                // differs.
                                m_Alignment.PointLocation(s.StartStation, offsetVis, ref x, ref y);

                                Point3d puntoCentro = new Point3d(x, y, 0);
                                Circle c = new Circle();
                                c.Center = puntoCentro;
                                c.Radius = s.MinimumSightDistance;
                                btr.AppendEntity(c);
                                tr.AddNewlyCreatedDBObject(c, true);

                                bool minimoNonTrovato = true;
                                punti = new Point3dCollection();
                                plTarget.IntersectWith(c, Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                foreach (Point3d p in punti)
                                {
                                    try
                                    {
                                        double stazionePunto = 0, offsetPunto = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stazionePunto, ref offsetPunto);

                                        // The test is strict: the hit must lie before
                                        // StartStation, which mirrors the first pass's test.
                                        if (stazionePunto < s.StartStation)
                                        {
                                            puntoMinimo = p;
                                            minimoNonTrovato = false;
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        minimoNonTrovato = true;
                                    }
                                }

                                // se non hai trovato il punto di minima distanza, aggiungi i punti precedenti e ricomincia
                                if (!minimoNonTrovato)
                                {
                                    // disegna linea minima distanza

                                    Line l = new Line(puntoMinimo, puntoCentro);
                                    btr.AppendEntity(l);
                                    tr.AddNewlyCreatedDBObject(l, true);
                                    // Because each chord runs from hit to observer here, the
                                    // merged list starts at the first hit and ends at the last
                                    // observer point.
                                    lineeParziali.Add(l);
                                }
                                else
                                {
                                    // A short entry with no hit behind its station closes the open
                                    // run and adds nothing.
                                    if (lineeParziali.Count > 0)
                                    {
                                        rigaDaAggiungere = new List<Point3d>();

                                        rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                        Line lineaTest = lineeParziali[0];

                                        // The same envelope walk as in the first pass, applied to
                                        // chords whose StartPoint is the hit.
                                        for (int j = 0; j < lineeParziali.Count - 1; j++)
                                        {
                                            punti = new Point3dCollection();
                                            lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                            if (punti.Count > 0)
                                            {
                                                rigaDaAggiungere.Add(punti[0]);
                                                lineaTest = lineeParziali[j + 1];
                                            }
                                        }

                                        rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                        linee.Add(rigaDaAggiungere);
                                        lineeParziali = new List<Line>();
                                    }
                                }
                            }
                            else
                            {
                                if (lineeParziali.Count > 0)
                                {
                                    rigaDaAggiungere = new List<Point3d>();

                                    rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                    Line lineaTest = lineeParziali[0];

                                    for (int j = 0; j < lineeParziali.Count - 1; j++)
                                    {
                                        punti = new Point3dCollection();
                                        lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                        if (punti.Count > 0)
                                        {
                                            rigaDaAggiungere.Add(punti[0]);
                                            lineaTest = lineeParziali[j + 1];
                                        }
                                    }

                                    rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                    linee.Add(rigaDaAggiungere);
                                    lineeParziali = new List<Line>();
                                }
                            }
                        }

                        // The Abort discards the circles and chords of this scan.
                        tr.Abort();
                    }

                    // From here this pass repeats the first pass's loop removal but goes straight
                    // to drawing, with no merging of coincident points and no station reordering.
                    List<List<Point3d>> pulitura = new List<List<Point3d>>();
                    List<Point3d> raw = new List<Point3d>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        foreach (List<Point3d> l in linee)
                        {
                            List<Line> linePulite = new List<Line>();
                            int i = 0;

                            for (i = 0; i < l.Count - 1; i++)
                            {
                                Line newLine = new Line(l[i], l[i + 1]);
                                btr.AppendEntity(newLine);
                                tr.AddNewlyCreatedDBObject(newLine, true);

                                linePulite.Add(newLine);
                            }

                            Point3dCollection punti = new Point3dCollection();

                            // Same farthest-first loop cutting as in the first pass. The
                            // coincident endpoint pairs in raw reach disegnaPolilinea3d unchanged.
                            for (i = 0; i < linePulite.Count - 3; i++)
                            {
                                bool found = false;
                                int j = 0;

                                for (j = linePulite.Count - 1; j > i + 2; j--)
                                {
                                    punti = new Point3dCollection();
                                    linePulite[i].IntersectWith(linePulite[j], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                    if (punti.Count > 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                }

                                if (found)
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(punti[0]);
                                    raw.Add(linePulite[j].EndPoint);
                                    i = j;
                                }
                                else
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(linePulite[i].EndPoint);
                                }
                            }

                            // This loop adds the segments the main loop never reached; if the main
                            // loop never ran, it adds every segment.
                            for (int k = i; k < linePulite.Count; k++)
                            {
                                raw.Add(linePulite[k].StartPoint);
                                raw.Add(linePulite[k].EndPoint);
                            }

                            pulitura.Add(raw);
                            raw = new List<Point3d>();
                        }

                        // The Abort rolls back the temporary segments.
                        tr.Abort();
                    }

                    // disegna linea calcolate
                    if (pulitura.Count > 0)
                    {
                        // As above, colori ends up holding the colour name of the last polyline
                        // drawn in this pass.
                        string colori = "";
                        using (Transaction tr = m_TransactionManager.StartTransaction())
                        {
                            foreach (List<Point3d> p3 in pulitura)
                            {
                                if (p3.Count > 0)
                                {
                                    Polyline3d pline = disegnaPolilinea3d(p3);
                                    if (pline != null)
                                    {
                                        // colAndataCorsia is the colour that marks this pass's
                                        // outlines, and the message names it.
                                        Color c = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByColor, (short)colAndataCorsia);
                                        pline.Color = c;

                                        colori = c.ColorNameForDisplay;
                                    }
                                }
                            }

                            tr.Commit();
                        }
                        if (colori != "")
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità DX cambio corsia creata: colore " + colori + Convert.ToChar(10).ToString());
                    }
                }

                // VISIBILITA' SX
                if (datiVisR != null)
                {
                    // Left-hand pass over datiVisR. Its offsets are the right-hand amounts
                    // negated, it accepts hits behind StartStation, and each chord runs from the
                    // observer to the hit.
                    List<List<Point3d>> linee = new List<List<Point3d>>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        int iCorsia = Convert.ToInt32(corsia);
                        double offsetVisR = 0;
                        double offsetPuntiVisR = 0;

                        // Example with lane 2 and width 3.5: Arresto gives −5.25 for both offsets,
                        // Sorpasso gives −5.25 and −1.75, and Corsia gives −5.25 and 0. Adding
                        // largCorsia here moves the target towards the alignment, just as
                        // subtracting it does on the positive side.
                        if (tipoDiagramma == "Arresto")
                        {
                            offsetVisR = -((iCorsia - 1) * largCorsia + largCorsia / 2);
                            offsetPuntiVisR = -((iCorsia - 1) * largCorsia + largCorsia / 2);
                        }
                        else if (tipoDiagramma == "Sorpasso")
                        {
                            offsetVisR = -((iCorsia - 1) * largCorsia + largCorsia / 2);
                            offsetPuntiVisR = offsetVisR + largCorsia;
                        }
                        else if (tipoDiagramma == "Corsia")
                        {
                            offsetVisR = -((iCorsia - 1) * largCorsia + largCorsia / 2);
                            offsetPuntiVisR = offsetVisR + largCorsia * 1.5;
                        }

                        // crea tracciato main
                        ObjectId newmain = Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offsetVisR, m_Alignment.StyleId);
                        Alignment tempPlineMain = tr.GetObject(newmain, OpenMode.ForRead) as Alignment;
                        Polyline plMain = tr.GetObject(tempPlineMain.GetPolyline(), OpenMode.ForRead) as Polyline;

                        // crea tracciato per punto minima distanza
                        ObjectId newpunti = Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetPuntiVisR, m_Alignment.StyleId);
                        Alignment tempPlinePunti = tr.GetObject(newpunti, OpenMode.ForRead) as Alignment;
                        Polyline plTarget = tr.GetObject(tempPlinePunti.GetPolyline(), OpenMode.ForRead) as Polyline;

                        List<Point3d> rigaDaAggiungere = new List<Point3d>();
                        List<Line> lineeParziali = new List<Line>();

                        Point3dCollection punti = new Point3dCollection();
                        Point3d puntoMinimo = new Point3d();

                        // The extra step with an empty subDatiVis closes a run that reaches the
                        // end of datiVisR.
                        for (int i = 0; i <= datiVisR.Count; i++)
                        {
                            subDatiVis s = i < datiVisR.Count ? datiVisR[i] : new subDatiVis();

                            if (s.MinimumSightDistance > s.SightDistance)
                            {
                                double x = 0;
                                double y = 0;
                                // With the negative offsetVisR, PointLocation puts the observer on
                                // the opposite side of m_Alignment from the right-hand passes.
                                m_Alignment.PointLocation(s.StartStation, offsetVisR, ref x, ref y);

                                Point3d puntoCentro = new Point3d(x, y, 0);
                                Circle c = new Circle();
                                c.Center = puntoCentro;
                                c.Radius = s.MinimumSightDistance;
                                btr.AppendEntity(c);
                                tr.AddNewlyCreatedDBObject(c, true);

                                bool minimoNonTrovato = true;
                                punti = new Point3dCollection();
                                plTarget.IntersectWith(c, Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                foreach (Point3d p in punti)
                                {
                                    try
                                    {
                                        double stazionePunto = 0, offsetPunto = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stazionePunto, ref offsetPunto);

                                        // Hits behind StartStation are accepted here, as in the
                                        // right-hand lane-change pass, while the chord still runs
                                        // from the observer to the hit.
                                        if (stazionePunto < s.StartStation)
                                        {
                                            puntoMinimo = p;
                                            minimoNonTrovato = false;
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        minimoNonTrovato = true;
                                    }
                                }

                                // se non hai trovato il punto di minima distanza, aggiungi i punti precedenti e ricomincia
                                if (!minimoNonTrovato)
                                {
                                    // disegna linea minima distanza

                                    Line l = new Line(puntoCentro, puntoMinimo);
                                    btr.AppendEntity(l);
                                    tr.AddNewlyCreatedDBObject(l, true);
                                    // Because each chord starts at the observer, the merged list
                                    // begins at the first observer point of the run.
                                    lineeParziali.Add(l);
                                }
                                else
                                {
                                    // As in the first pass, a short entry with no accepted hit
                                    // closes the open run without adding a chord.
                                    if (lineeParziali.Count > 0)
                                    {
                                        rigaDaAggiungere = new List<Point3d>();

                                        rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                        Line lineaTest = lineeParziali[0];

                                        // The crossing of each chord with the last chord that
                                        // produced a crossing is kept, in chord order.
                                        for (int j = 0; j < lineeParziali.Count - 1; j++)
                                        {
                                            punti = new Point3dCollection();
                                            lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                            if (punti.Count > 0)
                                            {
                                                rigaDaAggiungere.Add(punti[0]);
                                                lineaTest = lineeParziali[j + 1];
                                            }
                                        }

                                        rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                        linee.Add(rigaDaAggiungere);
                                        lineeParziali = new List<Line>();
                                    }
                                }
                            }
                            else
                            {
                                if (lineeParziali.Count > 0)
                                {
                                    rigaDaAggiungere = new List<Point3d>();

                                    rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                    Line lineaTest = lineeParziali[0];

                                    for (int j = 0; j < lineeParziali.Count - 1; j++)
                                    {
                                        punti = new Point3dCollection();
                                        lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                        if (punti.Count > 0)
                                        {
                                            rigaDaAggiungere.Add(punti[0]);
                                            lineaTest = lineeParziali[j + 1];
                                        }
                                    }

                                    rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                    linee.Add(rigaDaAggiungere);
                                    lineeParziali = new List<Line>();
                                }
                            }
                        }

                        // The Abort discards the circles and chords of this scan.
                        tr.Abort();
                    }

                    // The cleanup matches the right-hand lane-change pass: loops are cut, and no
                    // merging or reordering follows.
                    List<List<Point3d>> pulitura = new List<List<Point3d>>();
                    List<Point3d> raw = new List<Point3d>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        foreach (List<Point3d> l in linee)
                        {
                            List<Line> linePulite = new List<Line>();
                            int i = 0;

                            for (i = 0; i < l.Count - 1; i++)
                            {
                                Line newLine = new Line(l[i], l[i + 1]);
                                btr.AppendEntity(newLine);
                                tr.AddNewlyCreatedDBObject(newLine, true);

                                linePulite.Add(newLine);
                            }

                            Point3dCollection punti = new Point3dCollection();

                            // A list of n points gives n − 1 segments. With at least four
                            // segments, segment i is tested against j from the last segment down
                            // to i + 3.
                            for (i = 0; i < linePulite.Count - 3; i++)
                            {
                                bool found = false;
                                int j = 0;

                                for (j = linePulite.Count - 1; j > i + 2; j--)
                                {
                                    punti = new Point3dCollection();
                                    linePulite[i].IntersectWith(linePulite[j], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                    if (punti.Count > 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                }

                                if (found)
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(punti[0]);
                                    raw.Add(linePulite[j].EndPoint);
                                    // The scan resumes after segment j, so the segments between i
                                    // and j never reach raw.
                                    i = j;
                                }
                                else
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(linePulite[i].EndPoint);
                                }
                            }

                            // This loop adds the segments the main loop never reached; if the main
                            // loop never ran, it adds every segment.
                            for (int k = i; k < linePulite.Count; k++)
                            {
                                raw.Add(linePulite[k].StartPoint);
                                raw.Add(linePulite[k].EndPoint);
                            }

                            pulitura.Add(raw);
                            raw = new List<Point3d>();
                        }

                        // The Abort rolls back the temporary segments.
                        tr.Abort();
                    }

                    // disegna linea calcolate
                    if (pulitura.Count > 0)
                    {
                        string colori = "";
                        using (Transaction tr = m_TransactionManager.StartTransaction())
                        {
                            foreach (List<Point3d> p3 in pulitura)
                            {
                                if (p3.Count > 0)
                                {
                                    Polyline3d pline = disegnaPolilinea3d(p3);
                                    if (pline != null)
                                    {
                                        // colRitorno is the colour that marks the left-hand
                                        // outlines, and the message names it.
                                        Color c = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByColor, (short)colRitorno);
                                        pline.Color = c;

                                        colori = c.ColorNameForDisplay;
                                    }
                                }
                            }

                            tr.Commit();
                        }
                        if (colori != "")
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità SX creata: colore " + colori + Convert.ToChar(10).ToString());
                    }
                }

                // VISIBILITA' SX (cambio corsia)
                if (datiVisR != null && tipoDiagramma == "Corsia" )
                {
                    // Left-hand lane-change pass. Its offsets follow the Corsia case of the
                    // left-hand pass, it accepts hits ahead of StartStation, and each chord runs
                    // from the hit to the observer.
                    List<List<Point3d>> linee = new List<List<Point3d>>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        int iCorsia = Convert.ToInt32(corsia);
                        double offsetVisR = 0;
                        double offsetPuntiVisR = 0;

                        // Lane 2 and width 3.5 give −5.25 for the observer and 0 for the target,
                        // the negatives of the right-hand lane-change offsets.
                        offsetVisR = -((iCorsia - 1) * largCorsia + largCorsia / 2);
                        offsetPuntiVisR = offsetVisR + largCorsia * 1.5;

                        // crea tracciato main
                        ObjectId newmain = Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offsetVisR, m_Alignment.StyleId);
                        Alignment tempPlineMain = tr.GetObject(newmain, OpenMode.ForRead) as Alignment;
                        Polyline plMain = tr.GetObject(tempPlineMain.GetPolyline(), OpenMode.ForRead) as Polyline;

                        // crea tracciato per punto minima distanza
                        ObjectId newpunti = Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetPuntiVisR, m_Alignment.StyleId);
                        Alignment tempPlinePunti = tr.GetObject(newpunti, OpenMode.ForRead) as Alignment;
                        Polyline plTarget = tr.GetObject(tempPlinePunti.GetPolyline(), OpenMode.ForRead) as Polyline;

                        List<Point3d> rigaDaAggiungere = new List<Point3d>();
                        List<Line> lineeParziali = new List<Line>();

                        Point3dCollection punti = new Point3dCollection();
                        Point3d puntoMinimo = new Point3d();

                        for (int i = 0; i <= datiVisR.Count; i++)
                        {
                            subDatiVis s = i < datiVisR.Count ? datiVisR[i] : new subDatiVis();

                            if (s.MinimumSightDistance > s.SightDistance)
                            {
                                double x = 0;
                                double y = 0;
                                // The observer lies on the negative offset, as in the left-hand
                                // pass before this one.
                                m_Alignment.PointLocation(s.StartStation, offsetVisR, ref x, ref y);

                                Point3d puntoCentro = new Point3d(x, y, 0);
                                Circle c = new Circle();
                                c.Center = puntoCentro;
                                c.Radius = s.MinimumSightDistance;
                                btr.AppendEntity(c);
                                tr.AddNewlyCreatedDBObject(c, true);

                                bool minimoNonTrovato = true;
                                punti = new Point3dCollection();
                                plTarget.IntersectWith(c, Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                foreach (Point3d p in punti)
                                {
                                    try
                                    {
                                        double stazionePunto = 0, offsetPunto = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stazionePunto, ref offsetPunto);

                                        // The test is strict, as in the first pass: a hit exactly
                                        // at StartStation is rejected.
                                        if (stazionePunto > s.StartStation)
                                        {
                                            puntoMinimo = p;
                                            minimoNonTrovato = false;
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        minimoNonTrovato = true;
                                    }
                                }

                                // se non hai trovato il punto di minima distanza, aggiungi i punti precedenti e ricomincia
                                if (!minimoNonTrovato)
                                {
                                    // disegna linea minima distanza

                                    Line l = new Line(puntoMinimo, puntoCentro);
                                    btr.AppendEntity(l);
                                    tr.AddNewlyCreatedDBObject(l, true);
                                    // Because each chord runs from the hit to the observer, the
                                    // merged list starts at a hit and ends at the last observer
                                    // point.
                                    lineeParziali.Add(l);
                                }
                                else
                                {
                                    // A short entry with no hit ahead of its station closes the
                                    // open run and adds nothing.
                                    if (lineeParziali.Count > 0)
                                    {
                                        rigaDaAggiungere = new List<Point3d>();

                                        rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                        Line lineaTest = lineeParziali[0];

                                        for (int j = 0; j < lineeParziali.Count - 1; j++)
                                        {
                                            punti = new Point3dCollection();
                                            lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                            if (punti.Count > 0)
                                            {
                                                rigaDaAggiungere.Add(punti[0]);
                                                lineaTest = lineeParziali[j + 1];
                                            }
                                        }

                                        rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                        linee.Add(rigaDaAggiungere);
                                        lineeParziali = new List<Line>();
                                    }
                                }
                            }
                            else
                            {
                                if (lineeParziali.Count > 0)
                                {
                                    rigaDaAggiungere = new List<Point3d>();

                                    rigaDaAggiungere.Add(lineeParziali[0].StartPoint);

                                    Line lineaTest = lineeParziali[0];

                                    for (int j = 0; j < lineeParziali.Count - 1; j++)
                                    {
                                        punti = new Point3dCollection();
                                        lineaTest.IntersectWith(lineeParziali[j + 1], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                        if (punti.Count > 0)
                                        {
                                            rigaDaAggiungere.Add(punti[0]);
                                            lineaTest = lineeParziali[j + 1];
                                        }
                                    }

                                    rigaDaAggiungere.Add(lineeParziali[lineeParziali.Count - 1].EndPoint);
                                    linee.Add(rigaDaAggiungere);
                                    lineeParziali = new List<Line>();
                                }
                            }
                        }

                        // The Abort discards the circles and chords of this scan.
                        tr.Abort();
                    }

                    // The cleanup is the same as in the other lane-change pass, and its results go
                    // straight to drawing.
                    List<List<Point3d>> pulitura = new List<List<Point3d>>();
                    List<Point3d> raw = new List<Point3d>();

                    using (Transaction tr = m_TransactionManager.StartTransaction())
                    {
                        BlockTable bt = tr.GetObject(m_Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                        BlockTableRecord btr = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                        foreach (List<Point3d> l in linee)
                        {
                            List<Line> linePulite = new List<Line>();
                            int i = 0;

                            for (i = 0; i < l.Count - 1; i++)
                            {
                                Line newLine = new Line(l[i], l[i + 1]);
                                btr.AppendEntity(newLine);
                                tr.AddNewlyCreatedDBObject(newLine, true);

                                linePulite.Add(newLine);
                            }

                            Point3dCollection punti = new Point3dCollection();

                            // Farthest-first loop cutting on segment i, as in the first pass;
                            // lists with fewer than four segments pass through whole.
                            for (i = 0; i < linePulite.Count - 3; i++)
                            {
                                bool found = false;
                                int j = 0;

                                for (j = linePulite.Count - 1; j > i + 2; j--)
                                {
                                    punti = new Point3dCollection();
                                    linePulite[i].IntersectWith(linePulite[j], Intersect.OnBothOperands, punti, (IntPtr)0, (IntPtr)0);

                                    if (punti.Count > 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                }

                                if (found)
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(punti[0]);
                                    raw.Add(linePulite[j].EndPoint);
                                    i = j;
                                }
                                else
                                {
                                    raw.Add(linePulite[i].StartPoint);
                                    raw.Add(linePulite[i].EndPoint);
                                }
                            }

                            // This loop adds the segments the main loop never reached; if the main
                            // loop never ran, it adds every segment.
                            for (int k = i; k < linePulite.Count; k++)
                            {
                                raw.Add(linePulite[k].StartPoint);
                                raw.Add(linePulite[k].EndPoint);
                            }

                            pulitura.Add(raw);
                            raw = new List<Point3d>();
                        }

                        // The Abort rolls back the temporary segments.
                        tr.Abort();
                    }

                    // disegna linea calcolate
                    if (pulitura.Count > 0)
                    {
                        // colori stays empty when no polyline is produced, and then the final
                        // message is suppressed.
                        string colori = "";
                        using (Transaction tr = m_TransactionManager.StartTransaction())
                        {
                            foreach (List<Point3d> p3 in pulitura)
                            {
                                if (p3.Count > 0)
                                {
                                    Polyline3d pline = disegnaPolilinea3d(p3);
                                    if (pline != null)
                                    {
                                        // colRitornoCorsia has the same index, 140, as colAndata
                                        // of the first right-hand pass, so the two outlines can't
                                        // be told apart by colour.
                                        Color c = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByColor, (short)colRitornoCorsia);
                                        pline.Color = c;

                                        colori = c.ColorNameForDisplay;
                                    }
                                }
                            }

                            tr.Commit();
                        }
                        if (colori != "")
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità SX cambio corsia creata: colore " + colori + Convert.ToChar(10).ToString());
                    }
                }
            }
            catch(System.SystemException ex)
            {
                // The message includes the exception text. Passes that committed before the
                // failure keep their polylines, and later passes do not run.
                m_Editor.WriteMessage("Errore creazione allargamento Visibilità (" + ex.Message + ")" + Convert.ToChar(10).ToString());
            }

        }
    }

}
