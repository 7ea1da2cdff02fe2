/*
 * Builds 3D polylines that show where the roadside must widen so a required sight distance is met
 * along m_Alignment. There are up to four cases: datiVis at positive offsets, datiVis again when
 * tipoDiagramma is "Corsia", and the same two cases mirrored to negative offsets for datiVisR.
 * Each case first works in an aborted transaction, where every record whose MinimumSightDistance
 * exceeds SightDistance gets a circle of that radius at its start station, and a sight line joins
 * the circle's centre to where the circle cuts an offset target alignment. Unbroken runs of such
 * lines are reduced to envelope points, then a second aborted transaction cuts out loops where
 * non-adjacent segments of an envelope cross. A committed transaction then draws each vertex list
 * through disegnaPolilinea3d, colours it and reports the colour. All cases share one try block, so
 * an exception in any case skips the cases after it and prints only an error message.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace GarvaVex
{
    public partial class GarvaVexClass
    { //allargamento verifica visibilità
        /// <summary>
        /// Uses the class members m_Alignment, m_TransactionManager, m_Database and m_Editor, and
        /// colAndataCorsia and colRitorno for colours; it returns nothing and reports only through
        /// editor messages. corsia must parse as an integer lane number, where 1 puts the observer
        /// half a lane width from the axis. A non-numeric string throws a FormatException, which
        /// the outer catch turns into a message. A null list skips its cases, and an empty list
        /// draws nothing and prints nothing.
        /// </summary>
        public void calcolaAllargamento(List<subDatiVis> datiVis, List<subDatiVis> datiVisR, String tipoDiagramma, String corsia, double largCorsia)
        {
            // One try block covers all four cases, so a failure in the first case also stops the
            // later ones, while polylines already committed by earlier cases stay in the drawing.
            try
            {
                // First case: datiVis at positive offsets, run for every tipoDiagramma. It is also
                // the only case that later removes duplicate vertices and reorders them by station
                // before drawing.
                if ((datiVis != null))
                {
                    // Each inner list is one run's envelope. The points are stored as Point3d
                    // values, not as entity references, so they are still usable after the
                    // transaction that built them is aborted.
                    List<List<Point3d>> lineAllargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    // This transaction holds only scaffolding for geometry queries (circles and
                    // sight lines) and is aborted at the end, so none of these entities stays in
                    // model space.
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        // Model space is opened for write so the temporary circles and lines can
                        // be appended to it and registered with this transaction.
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        // Convert.ToInt32 returns 0 for a null string, which would put the
                        // observer at minus half a lane width. A non-numeric string throws
                        // instead.
                        int numCorsiaIdx = System.Convert.ToInt32(corsia);
                        //creo un tracciato temporaneo di fianco a quello principale
                        double offset = 0;
                        // offset is the observer's lateral position at the centre of the chosen
                        // lane, and offsetTarget is the lateral position the sight line must
                        // reach. If tipoDiagramma matches none of the three names, both stay 0,
                        // which is the axis itself.
                        double offsetTarget = 0;
                        // For "Arresto" the target equals the observer offset, so the sight line
                        // ends in the observer's own lane. Example: corsia "2" and largCorsia 3.5
                        // give 1 * 3.5 + 1.75 = 5.25 for both values.
                        if (tipoDiagramma == "Arresto")
                        {
                            offset = ((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                            offsetTarget = ((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                        }
                        else if (tipoDiagramma == "Sorpasso")
                        {
                            // For "Sorpasso" the target is one lane width nearer the axis: with
                            // corsia "2" and largCorsia 3.5 the target is 5.25 - 3.5 = 1.75.
                            offset = ((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                            offsetTarget = offset - largCorsia;
                        }
                        else if (tipoDiagramma == "Corsia")
                        {
                            offset = ((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                            // offset - 1.5 * largCorsia works out to (numCorsiaIdx - 2) *
                            // largCorsia. That is 0, the axis, for lane 2, and -3.5 for lane 1
                            // with largCorsia 3.5, which is on the other side of the axis.
                            offsetTarget = offset - (largCorsia * 1.5);
                        }
                        ObjectId al = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offset, m_Alignment.StyleId);
                        Alignment curAlOff = myT.GetObject(al, OpenMode.ForRead) as Alignment;
                        Polyline polAl = myT.GetObject(curAlOff.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo main

                        // The offset alignment at offsetTarget keeps m_Alignment's style. Its
                        // polyline polAlt is the curve every sight circle is intersected with
                        // below.
                        ObjectId alOFF = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetTarget, m_Alignment.StyleId);
                        Alignment curAlOFF = myT.GetObject(alOFF, OpenMode.ForRead) as Alignment;
                        Polyline polAlt = myT.GetObject(curAlOFF.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo target

                        List<Point3d> linePoint = new List<Point3d>();

                        // lineeVis holds the sight lines of the run that is still open. It grows
                        // while consecutive records need widening and find a crossing, and it is
                        // emptied whenever a run is closed.
                        List<Line> lineeVis = new List<Line>();
                        Point3dCollection collectionPoint = new Point3dCollection();
                        // point is overwritten for each record and read only when uscita has just
                        // been cleared for that same record, so a crossing from an earlier record
                        // is never reused.
                        Point3d point = new Point3d();
                        // The loop runs one step past the last record: the empty record there counts
                        // as satisfied, so a run still open at the end is closed into lineAllargamento.
                        for (int ind = 0; ind <= datiVis.Count; ind++)
                        {
                            // The extra step gets a freshly built subDatiVis so that the closing
                            // branch can run without indexing past the end of the list.
                            var data = ind < datiVis.Count ? datiVis[ind] : new subDatiVis();
                            // Equal values count as satisfied and produce no circle. Example:
                            // MinimumSightDistance 80 and SightDistance 65 give a circle of radius
                            // 80 centred on the observer.
                            if (data.MinimumSightDistance > data.SightDistance) //se la Ds è inferiore alla Dr si crea la visibilità e si verifica il nuovo allargamento
                            {
                                double tmpx = 0;
                                double tmpy = 0;
                                // PointLocation returns the plan coordinates at station
                                // StartStation and lateral distance offset from m_Alignment. This
                                // places the observer on the line of the temporary main alignment.
                                m_Alignment.PointLocation(data.StartStation, offset, ref tmpx, ref tmpy);

                                // Z is fixed at 0, so the circles, sight lines and every envelope
                                // vertex built from them lie in the plane Z = 0.
                                Point3d ptcenter = new Point3d(tmpx, tmpy, 0);
                                Circle circle = new Circle();
                                circle.Center = ptcenter;
                                // With the radius set to the required distance, any point where
                                // polAlt meets this circle is exactly that straight-line distance
                                // from the observer.
                                circle.Radius = data.MinimumSightDistance;

                                // The circle is appended only so it can take part in
                                // IntersectWith. The abort at the end of this transaction removes
                                // it again.
                                ms.AppendEntity(circle);
                                myT.AddNewlyCreatedDBObject(circle, true);

                                bool uscita = true;
                                // A new collection for each record keeps crossings found for
                                // earlier records out of this search.
                                collectionPoint = new Point3dCollection();
                                // Intersect.OnBothOperands reports only points that lie on both
                                // the real polyline and the circle, not on their extensions. If
                                // polAlt ends before the circle reaches it, no crossing is found.
                                polAlt.IntersectWith(circle, Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                foreach (Point3d p in collectionPoint)
                                {
                                    try
                                    {
                                        // The crossing's own station on m_Alignment is compared
                                        // with the record's start station. The first point in
                                        // collection order that passes wins, not the nearest one.
                                        double stAtP = 0, offAtP = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stAtP, ref offAtP);
                                        // Strictly greater, so a crossing exactly at the start
                                        // station is rejected. In this case the sight line looks
                                        // ahead of the observer; the "Corsia" copy for datiVis
                                        // further down looks behind instead.
                                        if (stAtP > data.StartStation) //se il punto è dopo
                                        {
                                            point = p;
                                            uscita = false; //è valido
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        // A crossing whose station cannot be computed is skipped,
                                        // and the search continues with the next point in the
                                        // collection.
                                        uscita = true;
                                    }
                                }
                                // Finding no crossing (none at all, none ahead, or every lookup
                                // failing) ends the current run just as a satisfied record does,
                                // instead of adding a line.
                                if (uscita == false) //se esiste il punto di incontro...
                                {
                                    // The start is the observer and the end is the target
                                    // crossing. The envelope built below relies on this direction:
                                    // it takes StartPoint of the run's first line and EndPoint of
                                    // its last.
                                    Line linAcc = new Line(ptcenter, point);//crea la linea fra il centro e il punto d'incontro della dr
                                    ms.AppendEntity(linAcc);
                                    myT.AddNewlyCreatedDBObject(linAcc, true);
                                    // Lines accumulate in record order, so a run is a stretch of
                                    // consecutive records that all need widening and all found a
                                    // qualifying crossing.
                                    lineeVis.Add(linAcc);
                                }
                                else if (lineeVis.Count > 0)
                                {
                                    // Closing a run. Example: lines L0, L1 and L2, where L0
                                    // crosses L1 at A and L1 crosses L2 at B, give [L0.StartPoint,
                                    // A, B, L2.EndPoint]. A single line gives just its two ends.
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    // lTmp advances only when two lines cross. A line that does
                                    // not cross lTmp is passed over, and the next one is tested
                                    // against the same lTmp. With one line the loop does not run
                                    // and only the two ends are kept.
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        // Each pair gets a new collection, so collectionPoint[0]
                                        // is always a crossing of the pair just tested.
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            // Only the first reported crossing is kept, and lines
                                            // that do not cross the current lTmp add no point of
                                            // their own.
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    // Each closed run becomes a separate vertex list, and later a
                                    // separate polyline.
                                    lineAllargamento.Add(linePoint);
                                    // Because the run is reset here, a single record without a
                                    // crossing between two needy stretches splits the widening
                                    // into two polylines.
                                    lineeVis = new List<Line>();
                                }
                            }
                            else
                            {//c'è visibilità: if con il cerchio non creato...
                                // The same closing logic as above, reached when the record is
                                // satisfied or is the end-of-list record. This is where the last
                                // open run is written out.
                                if (lineeVis.Count > 0)
                                {
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                        }
                        // The abort discards the circles and sight lines appended in this
                        // transaction. Only the Point3d values copied into lineAllargamento carry
                        // on to the next stage.
                        myT.Abort();
                    } //FINE PRIMO INTERNO

                    //SEMPLIFICO LE LINEE CREANDO UNA POLILINEA 3D per ciascuna di esse gestendo tutte le intersezioni
                    List<List<Point3d>> allargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    // A buffer for one simplified vertex list. It is handed to allargamento and
                    // then replaced with a new list, so each entry owns its own list.
                    List<Point3d> vertPolAL = new List<Point3d>();
                    // A second scratch transaction: the envelopes are rebuilt as Line entities
                    // only so that IntersectWith can find where non-adjacent segments cross.
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        foreach (List<Point3d> item in lineAllargamento)
                        {
                            List<Line> lings = new List<Line>();
                            int i = 0;
                            // n envelope points give n - 1 segments. Every envelope has at least
                            // the two ends of its lines, so there is at least one segment.
                            for (i = 0; i < item.Count - 1; i++) //forma le linee di base
                            {
                                Line lTmp = new Line(item[i], item[i + 1]);
                                ms.AppendEntity(lTmp);
                                myT.AddNewlyCreatedDBObject(lTmp, true);
                                lings.Add(lTmp);
                            }
                            Point3dCollection collectionPoint = new Point3dCollection();
                            // Only segments at least three apart are tested, because neighbours
                            // share an endpoint and i + 2 is skipped. This loop therefore runs
                            // only when there are four or more segments. With fewer, i stays 0 and
                            // the tail copies every segment.
                            for (i = 0; i < lings.Count - 3; i++)
                            {
                                bool esci = false;
                                int y = 0;
                                // Searching from the far end finds the farthest segment that
                                // crosses lings[i], so the largest loop is cut away in a single
                                // step.
                                for (y = lings.Count - 1; y > i + 2; y--) //dall'ultimo tratto fino a X, lo aggiungo al punto se c'è almeno interesezione...
                                {
                                    collectionPoint = new Point3dCollection();
                                    // A new collection for each pair means a crossing found
                                    // earlier for another y cannot be mistaken for this pair's
                                    // crossing.
                                    lings[i].IntersectWith(lings[y], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                    if (collectionPoint.Count > 0)
                                    {
                                        esci = true;
                                        break;
                                    }
                                }
                                // On a crossing, the kept vertices are the start of segment i, the
                                // crossing and the end of segment y. Segments i + 1 to y - 1 are
                                // dropped. Setting i = y makes the loop's increment resume at y +
                                // 1.
                                if (esci == true)
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(collectionPoint[0]);
                                    vertPolAL.Add(lings[y].EndPoint);
                                    i = y;
                                }
                                else
                                {
                                    // A segment that crosses nothing is copied as a start/end
                                    // pair, so the vertex it shares with the next segment appears
                                    // twice in a row. In this case the duplicate pass below
                                    // removes those repeats.
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(lings[i].EndPoint);
                                }
                            }
                            // The tail copies the segments from the index the loop stopped at on,
                            // again as start/end pairs.
                            for (int idx = i; idx < lings.Count; idx++)
                            {
                                // Each tail segment is again copied as a start/end pair, so shared
                                // vertices are doubled here as well.
                                vertPolAL.Add(lings[idx].StartPoint);
                                vertPolAL.Add(lings[idx].EndPoint);
                            }
                            // Example with five segments and no crossings: the loop copies
                            // segments 0 and 1, stops at i = 2, and the tail copies segments 2 to
                            // 4. If segment 0 crosses segment 4, the loop adds start0, the
                            // crossing and end4, ends at i = 5, and the tail adds nothing.
                            allargamento.Add(vertPolAL); //aggiunge il vertice della polilinea
                            vertPolAL = new List<Point3d>();
                        }
                        // The helper segments are discarded here; allargamento holds only plain
                        // point lists.
                        myT.Abort(); //abortisce la lista di transazioni per la semplificazione delle linee
                    } //FINE PRIMO INTERNO

                    //correzione alquanto rudimentale dei vertici non in sequenza con lo stazionamento
                    foreach (List<Point3d> pol in allargamento)
                    {
                        // Points count as duplicates when X, Y and Z each differ by less than
                        // 0.001. After a removal i still advances, so the point that moves into i
                        // + 1 is compared with the point after it rather than with pol[i]. Of
                        // three equal points in a row, two therefore remain.
                        for (int i = 0; i < pol.Count - 1; i++) //rimuove i vertici doppi consecutivi
                        {
                            try
                            {
                                if (Math.Abs(pol[i].X - pol[i + 1].X) < 0.001)
                                {
                                    if (Math.Abs(pol[i].Y - pol[i + 1].Y) < 0.001)
                                    {
                                        if (Math.Abs(pol[i].Z - pol[i + 1].Z) < 0.001)
                                        {
                                            pol.RemoveAt(i + 1); //rimuovi il punto perchè doppione
                                        }
                                    }
                                }
                            }
                            catch (System.SystemException ex)
                            {
                            }
                        }
                    }
                    // A single pass of adjacent swaps ordered by station, where each point's
                    // station is read from its projection on m_Alignment. A point can move forward
                    // several places but back only one. Example: stations [20, 30, 10] become [20,
                    // 10, 30] after i = 1, and the pass ends there.
                    foreach (List<Point3d> pol in allargamento)
                    {
                        for (int i = 0; i < pol.Count - 1; i++) //trova il punto più vicino al preedente e controlla che la stazione sia progressiva
                        {
                            try
                            {
                                // Both points of the pair are projected onto m_Alignment before
                                // StationOffset, so the station compared is that of the nearest
                                // point on the alignment.
                                Point3d p = m_Alignment.GetClosestPointTo(pol[i], true);
                                double stAtx = 0;
                                double offAtx = 0;
                                m_Alignment.StationOffset(p.X, p.Y, ref stAtx, ref offAtx);
                                Point3d pTIdx = m_Alignment.GetClosestPointTo(pol[i + 1], true);
                                double stAtT = 0;
                                double offAtT = 0;
                                m_Alignment.StationOffset(pTIdx.X, pTIdx.Y, ref stAtT, ref offAtT);
                                // Strictly greater, so points with equal stations keep their
                                // order.
                                if (stAtx > stAtT)
                                {
                                    Point3d pt = pol[i];
                                    pol.RemoveAt(i);
                                    // RemoveAt followed by Insert at i + 1 swaps pol[i] and pol[i
                                    // + 1]. The moved point is then compared with the one after it
                                    // on the next step.
                                    pol.Insert(i + 1, pt);
                                }
                            }
                            catch (System.SystemException ex)
                            {
                            }
                        }
                    }

                    // Nothing is drawn and no message is printed when no run survived.
                    if (allargamento.Count > 0)
                    {
                        // Holds the display name of the last colour applied. It stays empty when
                        // disegnaPolilinea3d returns null for every list, and that suppresses the
                        // message.
                        String col = "";
                        // This is the only committed transaction in this case, so the colour set
                        // on each polyline inside it is kept.
                        using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione vera e propria
                        {
                            foreach (List<Point3d> pol in allargamento)
                            {
                                if (pol.Count > 0)
                                {
                                    // Each non-empty vertex list becomes one polyline through
                                    // disegnaPolilinea3d. A null result gets no colour and leaves
                                    // col unchanged.
                                    Polyline3d polLine = disegnaPolilinea3d(pol);
                                    if (polLine != null)
                                    {
                                        // This case uses the fixed colour index 140, as does the
                                        // mirrored "Corsia" case for datiVisR. The other two cases
                                        // take their index from colAndataCorsia or colRitorno.
                                        Autodesk.AutoCAD.Colors.Color col1 = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                                        polLine.Color = col1; // mappa la col fornita in un colore di autocad
                                        col = col1.ColorNameForDisplay;
                                    }
                                }
                            }
                            myT.Commit();
                        }
                        if (col != "")
                        {
                            // Printed once per case, not once per polyline. Convert.ToChar(10)
                            // appends a line feed.
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità DX creata: colore " + col + Convert.ToChar(10));
                        }
                    }
                }

                // Second case, only for "Corsia": it uses the same observer and target offsets as
                // the first case's "Corsia" branch but searches behind the observer. A "Corsia"
                // run on datiVis therefore yields widening both ahead and behind.
                if ((datiVis != null) && (tipoDiagramma == "Corsia"))
                {
                    List<List<Point3d>> lineAllargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        // Parsed again, but any bad corsia string has already thrown in the first
                        // case, which always runs when datiVis is not null.
                        int numCorsiaIdx = System.Convert.ToInt32(corsia);
                        //creo un tracciato temporaneo di fianco a quello principale
                        double offset = 0;
                        double offsetTarget = 0;
                        offset = ((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                        // Example: corsia "1" and largCorsia 3.5 give offset 1.75 and a target of
                        // 1.75 - 5.25 = -3.5.
                        offsetTarget = offset - (largCorsia * 1.5);
                        
                        ObjectId al = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offset, m_Alignment.StyleId);
                        Alignment curAlOff = myT.GetObject(al, OpenMode.ForRead) as Alignment;
                        Polyline polAl = myT.GetObject(curAlOff.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo main

                        // As in the first case, polAlt at offsetTarget is the curve that each
                        // sight circle is cut against.
                        ObjectId alOFF = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetTarget, m_Alignment.StyleId);
                        Alignment curAlOFF = myT.GetObject(alOFF, OpenMode.ForRead) as Alignment;
                        Polyline polAlt = myT.GetObject(curAlOFF.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo target

                        List<Point3d> linePoint = new List<Point3d>();

                        List<Line> lineeVis = new List<Line>();
                        Point3dCollection collectionPoint = new Point3dCollection();
                        Point3d point = new Point3d();
                        // The same one-past-the-end loop as in the first case, so a run still open
                        // at the last record is closed by the default record.
                        for (int ind = 0; ind <= datiVis.Count; ind++)
                        {
                            var data = ind < datiVis.Count ? datiVis[ind] : new subDatiVis();
                            // The same widening test as in the first case: only records whose
                            // required distance exceeds the available one get a circle.
                            if (data.MinimumSightDistance > data.SightDistance) //se la Ds è inferiore alla Dr si crea la visibilità e si verifica il nuovo allargamento
                            {
                                double tmpx = 0;
                                double tmpy = 0;
                                m_Alignment.PointLocation(data.StartStation, offset, ref tmpx, ref tmpy);

                                Point3d ptcenter = new Point3d(tmpx, tmpy, 0);
                                Circle circle = new Circle();
                                circle.Center = ptcenter;
                                circle.Radius = data.MinimumSightDistance;

                                ms.AppendEntity(circle);
                                myT.AddNewlyCreatedDBObject(circle, true);

                                bool uscita = true;
                                collectionPoint = new Point3dCollection();
                                // A new collection for each record. Only real crossings between
                                // the circle and polAlt are reported.
                                polAlt.IntersectWith(circle, Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                foreach (Point3d p in collectionPoint)
                                {
                                    try
                                    {
                                        double stAtP = 0, offAtP = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stAtP, ref offAtP);
                                        // Strictly less: only crossings behind the observer, at a
                                        // lower station, qualify, and the first one in collection
                                        // order is used.
                                        if (stAtP < data.StartStation) //se il punto è prima
                                        {
                                            point = p;
                                            uscita = false; //è valido
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        uscita = true;
                                    }
                                }
                                if (uscita == false) //se esiste il punto di incontro...
                                {
                                    // The direction is reversed: StartPoint is the target crossing
                                    // and EndPoint the observer. The envelope of this case
                                    // therefore starts on the target side and ends at the last
                                    // observer position.
                                    Line linAcc = new Line(point, ptcenter);//crea la linea fra il centro e il punto d'incontro della dr
                                    ms.AppendEntity(linAcc);
                                    myT.AddNewlyCreatedDBObject(linAcc, true);
                                    lineeVis.Add(linAcc);
                                }
                                else if (lineeVis.Count > 0)
                                {
                                    // The closing logic is identical to the first case's, but
                                    // because of the reversed lines it begins at the first
                                    // crossing instead of the first observer.
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                            else
                            {//c'è visibilità: if con il cerchio non creato...
                                // A satisfied record or the end-of-list record closes the open run
                                // here, as in the first case.
                                if (lineeVis.Count > 0)
                                {
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                        }
                        // Discards this case's scratch circles and lines; only lineAllargamento's
                        // points remain.
                        myT.Abort();
                    } //FINE PRIMO INTERNO

                    //SEMPLIFICO LE LINEE CREANDO UNA POLILINEA 3D per ciascuna di esse gestendo tutte le intersezioni
                    List<List<Point3d>> allargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    // A fresh buffer for this case's simplified vertex lists.
                    List<Point3d> vertPolAL = new List<Point3d>();
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        // Loop cutting works exactly as in the first case.
                        foreach (List<Point3d> item in lineAllargamento)
                        {
                            List<Line> lings = new List<Line>();
                            int i = 0;
                            for (i = 0; i < item.Count - 1; i++) //forma le linee di base
                            {
                                Line lTmp = new Line(item[i], item[i + 1]);
                                ms.AppendEntity(lTmp);
                                myT.AddNewlyCreatedDBObject(lTmp, true);
                                lings.Add(lTmp);
                            }
                            Point3dCollection collectionPoint = new Point3dCollection();
                            // Unlike the first case, this case has no duplicate removal or station
                            // sort afterwards, so vertices shared by consecutive segments reach
                            // disegnaPolilinea3d twice in a row.
                            for (i = 0; i < lings.Count - 3; i++)
                            {
                                bool esci = false;
                                int y = 0;
                                for (y = lings.Count - 1; y > i + 2; y--) //dall'ultimo tratto fino a X, lo aggiungo al punto se c'è almeno interesezione...
                                {
                                    collectionPoint = new Point3dCollection();
                                    lings[i].IntersectWith(lings[y], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                    if (collectionPoint.Count > 0)
                                    {
                                        esci = true;
                                        break;
                                    }
                                }
                                if (esci == true)
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(collectionPoint[0]);
                                    vertPolAL.Add(lings[y].EndPoint);
                                    // The loop's increment moves on to the segment after y,
                                    // skipping the loop that was cut away.
                                    i = y;
                                }
                                else
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(lings[i].EndPoint);
                                }
                            }
                            // The tail copies the remaining segments as start/end pairs, as in the
                            // first case.
                            for (int idx = i; idx < lings.Count; idx++)
                            {
                                vertPolAL.Add(lings[idx].StartPoint);
                                vertPolAL.Add(lings[idx].EndPoint);
                            }
                            allargamento.Add(vertPolAL); //aggiunge il vertice della polilinea
                            vertPolAL = new List<Point3d>();
                        }
                        // Discards the helper segments of this case.
                        myT.Abort(); //abortisce la lista di transazioni per la semplificazione delle linee
                    } //FINE PRIMO INTERNO

                    // Drawing happens only if at least one run was found.
                    if (allargamento.Count > 0)
                    {
                        String col = "";
                        using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione vera e propria
                        {
                            foreach (List<Point3d> pol in allargamento)
                            {
                                if (pol.Count > 0)
                                {
                                    Polyline3d polLine = disegnaPolilinea3d(pol);
                                    if (polLine != null)
                                    {
                                        // The colour comes from the class member colAndataCorsia,
                                        // cast to short because FromColorIndex takes a short
                                        // colour index.
                                        Autodesk.AutoCAD.Colors.Color col1 = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, (short)colAndataCorsia);
                                        polLine.Color = col1; // mappa la col fornita in un colore di autocad
                                        col = col1.ColorNameForDisplay;
                                    }
                                }
                            }
                            myT.Commit();
                        }
                        if (col != "")
                        {
                            // "cambio corsia" in the message tells this case's output apart from
                            // the first case's.
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità DX cambio corsia creata: colore " + col + Convert.ToChar(10));
                        }
                    }
                }

                // Third case: datiVisR mirrored to negative offsets, on the other side of
                // m_Alignment, run for every tipoDiagramma.
                if (datiVisR != null)
                {
                    List<List<Point3d>> lineAllargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        // Same parsing as in the other cases; a non-numeric corsia throws here
                        // when datiVis was null and the earlier cases were skipped.
                        int numCorsiaIdx = System.Convert.ToInt32(corsia);
                        //creo un tracciato temporaneo di fianco a quello principale
                        double offset = 0;
                        double offsetTarget = 0;
                        if (tipoDiagramma == "Arresto")
                        {
                            // Negated observer offset for "Arresto": with corsia "2" and
                            // largCorsia 3.5 both values are -5.25.
                            offset = -((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //sposta a destra dell' asse
                            offsetTarget = -((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); ; //sposta a destra dell' asse
                        }
                        else if (tipoDiagramma == "Sorpasso")
                        {
                            offset = -((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //sposta a destra dell' asse
                            // The "Sorpasso" target moves one lane towards the axis from the
                            // negative side: -5.25 + 3.5 = -1.75.
                            offsetTarget = offset + largCorsia;
                        }
                        else if (tipoDiagramma == "Corsia")
                        {
                            offset = -((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //sposta a destra dell' asse
                            // The "Corsia" target mirrors the first case's: 0 for lane 2, and +3.5
                            // for lane 1 with largCorsia 3.5, which crosses to the positive side.
                            offsetTarget = offset + (largCorsia * 1.5);
                        }
                        ObjectId al = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offset, m_Alignment.StyleId);
                        Alignment curAlOff = myT.GetObject(al, OpenMode.ForRead) as Alignment;
                        Polyline polAl = myT.GetObject(curAlOff.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo main

                        ObjectId alOFF = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetTarget, m_Alignment.StyleId);
                        Alignment curAlOFF = myT.GetObject(alOFF, OpenMode.ForRead) as Alignment;
                        // polAlt here follows the mirrored target offset.
                        Polyline polAlt = myT.GetObject(curAlOFF.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo target

                        List<Point3d> linePoint = new List<Point3d>();

                        List<Line> lineeVis = new List<Line>();
                        Point3dCollection collectionPoint = new Point3dCollection();
                        Point3d point = new Point3d();
                        // The same sentinel step past the end of datiVisR closes any run still
                        // open.
                        for (int ind = 0; ind <= datiVisR.Count; ind++)
                        {
                            var data = ind < datiVisR.Count ? datiVisR[ind] : new subDatiVis();
                            if (data.MinimumSightDistance > data.SightDistance) //se la Ds è inferiore alla Dr si crea la visibilità e si verifica il nuovo allargamento
                            {
                                double tmpx = 0;
                                double tmpy = 0;
                                // The observer centre uses the negative offset, so circles sit on
                                // this side of m_Alignment.
                                m_Alignment.PointLocation(data.StartStation, offset, ref tmpx, ref tmpy);

                                Point3d ptcenter = new Point3d(tmpx, tmpy, 0);
                                Circle circle = new Circle();
                                circle.Center = ptcenter;
                                circle.Radius = data.MinimumSightDistance;

                                ms.AppendEntity(circle);
                                myT.AddNewlyCreatedDBObject(circle, true);

                                bool uscita = true;
                                collectionPoint = new Point3dCollection();
                                polAlt.IntersectWith(circle, Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                foreach (Point3d p in collectionPoint)
                                {
                                    try
                                    {
                                        double stAtP = 0, offAtP = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stAtP, ref offAtP);
                                        // On this side the crossing must lie behind the observer,
                                        // at a lower station, the opposite of the first case. The
                                        // line below still runs from observer to crossing.
                                        if (stAtP < data.StartStation) //se il punto è prima
                                        {
                                            point = p; //se distanza minore (cioè prima) salva il punto...
                                            uscita = false; //trovato un punto che è sulla condizione
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        uscita = true;
                                    }
                                }
                                if (uscita == false) //se esiste il punto di incontro...
                                {
                                    // The observer-to-crossing direction means the envelope starts
                                    // at the first observer point, as in the first case.
                                    Line linAcc = new Line(ptcenter, point);//crea la linea fra il centro e il punto d'incontro della dr
                                    ms.AppendEntity(linAcc);
                                    myT.AddNewlyCreatedDBObject(linAcc, true);
                                    lineeVis.Add(linAcc);
                                }
                                else if (lineeVis.Count > 0)
                                {
                                    // Run closing is unchanged: the first start, the crossings
                                    // between successive lines, then the last end.
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                            else
                            {//c'è visibilità: if con il cerchio non creato...
                                // A satisfied record or the end-of-list record writes out the open
                                // run.
                                if (lineeVis.Count > 0)
                                {
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                        }
                        // Discards the scratch entities of this case.
                        myT.Abort();
                    } //FINE PRIMO INTERNO

                    //SEMPLIFICO LE LINEE CREANDO UNA POLILINEA 3D per ciascuna di esse gestendo tutte le intersezioni
                    List<List<Point3d>> allargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    List<Point3d> vertPolAL = new List<Point3d>();
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        foreach (List<Point3d> item in lineAllargamento)
                        {
                            List<Line> lings = new List<Line>();
                            int i = 0;
                            for (i = 0; i < item.Count - 1; i++) //forma le linee di base
                            {
                                Line lTmp = new Line(item[i], item[i + 1]);
                                ms.AppendEntity(lTmp);
                                myT.AddNewlyCreatedDBObject(lTmp, true);
                                lings.Add(lTmp);
                            }
                            Point3dCollection collectionPoint = new Point3dCollection();
                            // The same loop cutting as in the other cases; with fewer than four
                            // segments, every segment is simply copied by the tail.
                            for (i = 0; i < lings.Count - 3; i++)
                            {
                                bool esci = false;
                                int y = 0;
                                for (y = lings.Count - 1; y > i + 2; y--) //dall'ultimo tratto fino a X, lo aggiungo al punto se c'è almeno interesezione...
                                {
                                    collectionPoint = new Point3dCollection();
                                    lings[i].IntersectWith(lings[y], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                    if (collectionPoint.Count > 0)
                                    {
                                        esci = true;
                                        break;
                                    }
                                }
                                if (esci == true)
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(collectionPoint[0]);
                                    vertPolAL.Add(lings[y].EndPoint);
                                    // Resumes after segment y once a loop has been cut away.
                                    i = y;
                                }
                                else
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(lings[i].EndPoint);
                                }
                            }
                            for (int idx = i; idx < lings.Count; idx++)
                            {
                                vertPolAL.Add(lings[idx].StartPoint);
                                vertPolAL.Add(lings[idx].EndPoint);
                            }
                            allargamento.Add(vertPolAL); //aggiunge il vertice della polilinea
                            vertPolAL = new List<Point3d>();
                        }
                        // Discards the rebuilt segments; only the point lists go on to drawing.
                        myT.Abort(); //abortisce la lista di transazioni per la semplificazione delle linee
                    } //FINE SECONDO INTERNO

                    // As in the second case, no duplicate removal or station sort runs before
                    // drawing.
                    if (allargamento.Count > 0)
                    {
                        String col = "";
                        using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione vera e propria
                        {
                            foreach (List<Point3d> pol in allargamento)
                            {
                                if (pol.Count > 0)
                                {
                                    Polyline3d polLine = disegnaPolilinea3d(pol);
                                    if (polLine != null)
                                    {
                                        // The colour comes from the class member colRitorno, cast
                                        // to short for FromColorIndex.
                                        Autodesk.AutoCAD.Colors.Color col1 = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, (short)colRitorno);
                                        polLine.Color = col1; // mappa la col fornita in un colore di autocad
                                        col = col1.ColorNameForDisplay;
                                    }
                                }
                            }
                            myT.Commit();
                        }
                        if (col != "")
                        {
                            // "SX" marks the datiVisR side in the message.
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità SX creata: colore " + col + Convert.ToChar(10));
                        }
                    }
                }

                // Fourth case: datiVisR again for "Corsia", this time searching ahead of the
                // observer, the opposite of the third case. Together the two cover both directions
                // on this side.
                if ((datiVisR != null) && (tipoDiagramma == "Corsia"))
                {
                    List<List<Point3d>> lineAllargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        int numCorsiaIdx = System.Convert.ToInt32(corsia);
                        //creo un tracciato temporaneo di fianco a quello principale
                        double offset = 0;
                        double offsetTarget = 0;
                        // The same negative observer offset and target as the third case's
                        // "Corsia" branch.
                        offset = -((numCorsiaIdx - 1) * largCorsia + (largCorsia / 2)); //arretro di mezza corsia
                        offsetTarget = offset + (largCorsia * 1.5);

                        ObjectId al = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo main", m_Alignment.Id, offset, m_Alignment.StyleId);
                        Alignment curAlOff = myT.GetObject(al, OpenMode.ForRead) as Alignment;
                        Polyline polAl = myT.GetObject(curAlOff.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo main

                        ObjectId alOFF = Autodesk.Civil.DatabaseServices.Alignment.CreateOffsetAlignment("Tracciato temporaneo target", m_Alignment.Id, offsetTarget, m_Alignment.StyleId);
                        Alignment curAlOFF = myT.GetObject(alOFF, OpenMode.ForRead) as Alignment;
                        Polyline polAlt = myT.GetObject(curAlOFF.GetPolyline(), OpenMode.ForRead) as Polyline; //il tatacciato temporaneo target

                        List<Point3d> linePoint = new List<Point3d>();

                        List<Line> lineeVis = new List<Line>();
                        Point3dCollection collectionPoint = new Point3dCollection();
                        Point3d point = new Point3d();
                        // Same loop shape as the other cases, with a default record after the last
                        // one.
                        for (int ind = 0; ind <= datiVisR.Count; ind++)
                        {
                            var data = ind < datiVisR.Count ? datiVisR[ind] : new subDatiVis();
                            if (data.MinimumSightDistance > data.SightDistance) //se la Ds è inferiore alla Dr si crea la visibilità e si verifica il nuovo allargamento
                            {
                                double tmpx = 0;
                                double tmpy = 0;
                                // The observer centre lies at the negative offset on m_Alignment.
                                m_Alignment.PointLocation(data.StartStation, offset, ref tmpx, ref tmpy);

                                Point3d ptcenter = new Point3d(tmpx, tmpy, 0);
                                Circle circle = new Circle();
                                circle.Center = ptcenter;
                                circle.Radius = data.MinimumSightDistance;

                                ms.AppendEntity(circle);
                                myT.AddNewlyCreatedDBObject(circle, true);

                                bool uscita = true;
                                collectionPoint = new Point3dCollection();
                                // A fresh collection holds only this record's crossings with
                                // polAlt.
                                polAlt.IntersectWith(circle, Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                foreach (Point3d p in collectionPoint)
                                {
                                    try
                                    {
                                        double stAtP = 0, offAtP = 0;
                                        m_Alignment.StationOffset(p.X, p.Y, ref stAtP, ref offAtP);
                                        // Strictly greater: crossings at the start station or
                                        // behind it are ignored.
                                        if (stAtP > data.StartStation)
                                        {
                                            point = p; //se distanza maggiore (cioè dopo) salva il punto...
                                            uscita = false; //trovato un punto che è sulla condizione
                                            break;
                                        }
                                    }
                                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                                    {
                                        uscita = true;
                                    }
                                }
                                if (uscita == false) //se esiste il punto di incontro...
                                {
                                    // From crossing to observer, as in the second case, so the
                                    // envelope begins on the target side.
                                    Line linAcc = new Line(point, ptcenter);//crea la linea fra il centro e il punto d'incontro della dr
                                    ms.AppendEntity(linAcc);
                                    myT.AddNewlyCreatedDBObject(linAcc, true);
                                    lineeVis.Add(linAcc);
                                }
                                else if (lineeVis.Count > 0)
                                {
                                    // The same run closing as in the other cases, following the
                                    // line direction set above.
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                            else
                            {//c'è visibilità: if con il cerchio non creato...
                                // Satisfied records and the end-of-list record close the open run
                                // here.
                                if (lineeVis.Count > 0)
                                {
                                    linePoint = new List<Point3d>();
                                    linePoint.Add(lineeVis[0].StartPoint);
                                    Line lTmp = lineeVis[0];
                                    for (int i = 0; i < lineeVis.Count - 1; i++)
                                    {
                                        collectionPoint = new Point3dCollection();
                                        lTmp.IntersectWith(lineeVis[i + 1], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                        if (collectionPoint.Count > 0)
                                        {
                                            linePoint.Add(collectionPoint[0]);
                                            lTmp = lineeVis[i + 1];
                                        }
                                    }
                                    linePoint.Add(lineeVis[lineeVis.Count - 1].EndPoint);
                                    lineAllargamento.Add(linePoint);
                                    lineeVis = new List<Line>();
                                }
                            }
                        }
                        // Discards this case's scratch circles and lines.
                        myT.Abort();
                    } //FINE PRIMO INTERNO

                    //SEMPLIFICO LE LINEE CREANDO UNA POLILINEA 3D per ciascuna di esse gestendo tutte le intersezioni
                    List<List<Point3d>> allargamento = new List<List<Point3d>>(); //lista dei vertici delle linee di allargamento a sinistra
                    List<Point3d> vertPolAL = new List<Point3d>();
                    using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione temporanea per determinare la lista delle entità
                    {
                        BlockTable bt = (BlockTable)myT.GetObject(m_Database.BlockTableId, OpenMode.ForRead);
                        BlockTableRecord ms = (BlockTableRecord)myT.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForWrite);
                        foreach (List<Point3d> item in lineAllargamento)
                        {
                            List<Line> lings = new List<Line>();
                            int i = 0;
                            for (i = 0; i < item.Count - 1; i++) //forma le linee di base
                            {
                                Line lTmp = new Line(item[i], item[i + 1]);
                                ms.AppendEntity(lTmp);
                                myT.AddNewlyCreatedDBObject(lTmp, true);
                                lings.Add(lTmp);
                            }
                            Point3dCollection collectionPoint = new Point3dCollection();
                            // The same loop-cutting pass. Its output again keeps doubled shared
                            // vertices, since no cleanup follows in this case.
                            for (i = 0; i < lings.Count - 3; i++)
                            {
                                bool esci = false;
                                int y = 0;
                                for (y = lings.Count - 1; y > i + 2; y--) //dall'ultimo tratto fino a X, lo aggiungo al punto se c'è almeno interesezione...
                                {
                                    collectionPoint = new Point3dCollection();
                                    lings[i].IntersectWith(lings[y], Intersect.OnBothOperands, collectionPoint, IntPtr.Zero, IntPtr.Zero);
                                    if (collectionPoint.Count > 0)
                                    {
                                        esci = true;
                                        break;
                                    }
                                }
                                if (esci == true)
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(collectionPoint[0]);
                                    vertPolAL.Add(lings[y].EndPoint);
                                    // Continues after segment y.
                                    i = y;
                                }
                                else
                                {
                                    vertPolAL.Add(lings[i].StartPoint);
                                    vertPolAL.Add(lings[i].EndPoint);
                                }
                            }
                            for (int idx = i; idx < lings.Count; idx++)
                            {
                                vertPolAL.Add(lings[idx].StartPoint);
                                vertPolAL.Add(lings[idx].EndPoint);
                            }
                            allargamento.Add(vertPolAL); //aggiunge il vertice della polilinea
                            vertPolAL = new List<Point3d>();
                        }
                        // Discards the helper segments.
                        myT.Abort(); //abortisce la lista di transazioni per la semplificazione delle linee
                    } //FINE PRIMO INTERNO

                    if (allargamento.Count > 0)
                    {
                        String col = "";
                        using (Transaction myT = m_TransactionManager.StartTransaction()) //inizio la transazione vera e propria
                        {
                            foreach (List<Point3d> pol in allargamento)
                            {
                                if (pol.Count > 0)
                                {
                                    Polyline3d polLine = disegnaPolilinea3d(pol);
                                    if (polLine != null)
                                    {
                                        // This case uses the fixed colour index 140, not
                                        // colRitorno.
                                        Autodesk.AutoCAD.Colors.Color col1 = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 140);
                                        polLine.Color = col1; // mappa la col fornita in un colore di autocad
                                        col = col1.ColorNameForDisplay;
                                    }
                                }
                            }
                            myT.Commit();
                        }
                        if (col != "")
                        {
                            // Printed only if at least one polyline was drawn in this case.
                            m_Editor.WriteMessage("Polilinea allargamento Visibilità SX cambio corsia creata: colore " + col + Convert.ToChar(10));
                        }
                    }
                }

            }
            catch (System.SystemException ex)
            {
                // Reached from any case when a SystemException escapes, for example a
                // FormatException from corsia. The remaining cases are skipped, and polylines
                // committed by earlier cases stay in the drawing.
                m_Editor.WriteMessage("Errore creazione allargamento Visibilità (" + ex.Message + ")" + Convert.ToChar(10));
            }
        }

    }
}
