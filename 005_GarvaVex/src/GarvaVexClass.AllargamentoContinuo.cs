/*
 * Draws the plan-view edges of a continuous road widening around two arcs joined by the sub-entity
 * alignSubC, on both sides of the alignment. creaAllargamento2 first loops over the lane lines on
 * the side the first arc turns toward, then over the mirrored lines on the opposite side. For each
 * line it samples offset points along the entry tangents, the first arc, the middle piece, the
 * second arc and the exit tangents. It draws them as 3D polylines and arcs and joins them into one
 * entity. settaLayerCorr switches the current layer before each edge and needs an already open top
 * transaction.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using AcAp = Autodesk.AutoCAD.ApplicationServices.Application;
using AcCo = Autodesk.AutoCAD.Colors;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /*
        ' ********************************************************
        ' Disegna allargamento stradale continuo in piano e in profilo
        ' ********************************************************
        */
        public bool creaAllargamento2(Autodesk.Civil.DatabaseServices.AlignmentSubEntity alignSubE1, Autodesk.Civil.DatabaseServices.AlignmentSubEntity alignSubE2, Autodesk.Civil.DatabaseServices.AlignmentSubEntityArc curva, Autodesk.Civil.DatabaseServices.AlignmentSubEntity alignSubC, Autodesk.Civil.DatabaseServices.AlignmentSubEntityArc curva2, Autodesk.Civil.DatabaseServices.AlignmentSubEntity alignSubU1, Autodesk.Civil.DatabaseServices.AlignmentSubEntity alignSubU2)
        {
            // Set true whenever any edge is drawn; stays false if nothing is drawn before an
            // exception or an early return.
            bool res = false;
            // Checked only after both loops, so a single message box covers every lane line whose
            // transition polyline was not drawn.
            bool messaggioLunghezza = false; // messaggio di aumentare le transizioni uscita collegamento
            // Shared point buffer; each section (entry, exit, middle piece) replaces it with a
            // fresh list before filling it.
            List<Point3d> l = new List<Point3d>();

            // Any SystemException in either loop, such as indexing an empty point list, ends all
            // remaining drawing and is reported on the command line.
            try
            {
                // Length of each short transition segment at the tangent/arc joints, taken from
                // DIM_TRATTOINIZIO unless the first arc is short.
                double dimTransizioneInizio = DIM_TRATTOINIZIO;

                // verifica che lunghezza curva sia minore lunghezza transizione
                if (curva.Length < 15)
                {
                    // A first arc shorter than 15 gets half its length instead, e.g. a 10-long arc
                    // gives 5, so the transition running into the arc covers at most half of it.
                    dimTransizioneInizio = ((Autodesk.Civil.DatabaseServices.AlignmentSubEntity)curva).Length / 2;
                }

                // DIST_CARR:  ampliamento prolunga rientro corsia (a destra verso il centro carreggiata)

                // destra
                double cOffsetDx = 1;
                // sx
                if (!curva.Clockwise)
                {
                    // Counterclockwise first arc: offsets go to the left (-1). Every later offset
                    // and layer choice follows this sign, and the second loop uses -cOffsetDx for
                    // the opposite side.
                    cOffsetDx = -1;
                }

                // se curva allargamento prolungo lunghezza affinchè il calcolo della rotazione avvenga sull'intera larghezza x0.5
                // per allargamento 2 corsia
                double dimTransizioneMeno = alignSubE1.Length + dimTransizioneInizio * 2;
                // Entry and exit lengths padded by two transitions, e.g. a 40-long E1 with a
                // transition of 10 gives 60. Each is passed, together with the unpadded length, to
                // every calcolaPuntiAllargamento call of its side.
                double dimTransizioneMeno2 = alignSubU1.Length + dimTransizioneInizio * 2;

                // per allargamento 1 corsia
                double dimTransizioneMeno1 = alignSubE1.Length;
                // Unpadded tangent lengths. They are the length of the middle entry and exit
                // segments and part of the running distances given to the segments around them.
                double dimTransizioneMeno21 = alignSubU1.Length;
                // NUM_CORSIE fa da ciclo più un ciclo per collegamento verso strada esistente
                for (int i = 0; i <= NUM_CORSIE; i += 1)
                {
                    // Widening factor for this lane line. It is 45 over a radius, adjusted below
                    // for lane count, carriageway gap and terrain reduction, and later multiplied
                    // by a lane-dependent count when points are computed.
                    double coeffRotaz;

                    // considera ipotetica maggiorazione di allargamento in corrispondenza di curve molto strette
                    coeffRotaz = 45 / curva.Radius;

                    if (curva.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0 & i == 0)
                    {
                        coeffRotaz = 45 / (curva.Radius + LARG_CORSIA);
                    }

                    // With several lanes or split carriageways the radius is moved by half the
                    // total width: outward for i == 0, inward for the other lines. Example: radius
                    // 150, two 4-wide lanes and no gap give 45/154 ≈ 0.292 for i == 0 and 45/146 ≈
                    // 0.308 otherwise.
                    if (NUM_CORSIE > 1 || DIST_CARR > 0)
                    {
                        if (i == 0)
                        {
                            coeffRotaz = 45 / (curva.Radius + ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                        }
                        else
                        {
                            coeffRotaz = 45 / (curva.Radius - ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                        }
                    }
                    // riduzione allargamento in terreno
                    if (RIDUZ_ALL > 0)
                    {
                        // RIDUZ_ALL is a percentage cut: 20 keeps 80% of the factor, so 0.292
                        // becomes about 0.234.
                        coeffRotaz = (coeffRotaz / 100) * (100 - RIDUZ_ALL);
                    }

                    // controllo dimensione raggio curva non inferiore a...
                    if (coeffRotaz < DIACURVA_MIN)
                    {
                        // A factor below DIACURVA_MIN returns false at once, skipping the length
                        // message even if earlier lane lines were already drawn.
                        return false;
                    }

                    // per sottrazione offset aumento svolgimento var...
                    double varQuadruplico = 0;

                    // se una corsia a sinistra  va quadruplicato (4x 0.25) i coeffRotaz
                    if (DIST_CARR == 0)
                    {
                        varQuadruplico = NUM_CORSIE;
                    }

                    // carreggiate distinte
                    if (DIST_CARR > 0 && i == 0)
                    {
                        // Layer for the gap edge follows the turning side; the second loop picks
                        // the mirrored name for the other side.
                        if (cOffsetDx == 1)
                        {
                            // allargamento esterno interno
                            settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                        }
                        else
                        {
                            // allargamento esterno interno
                            settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                        }

                        List<Point3d> linteriore2 = calcolaPuntiEsterni(alignSubE2.EndStation - dimTransizioneInizio, alignSubU2.StartStation + dimTransizioneInizio, cOffsetDx, DIST_CARR / 2);
                        disegnaPolilinea3d(linteriore2);

                        res = true;
                    }
                    else
                    {
                        // allargamento interno
                        if (i == 0)
                        {
                            settaLayerCorr(INT_EDGE_LAYER_NAME);
                        }
                        else if (i < NUM_CORSIE)
                        {
                            if (cOffsetDx == 1)
                            {
                                // allargamento corsie
                                settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                            }
                            else
                            {
                                // allargamento corsie
                                settaLayerCorr(LEFT_LANE_LAYER_NAME);
                            }
                        }
                        else
                        {

                            if (cOffsetDx == 1)
                            {
                                // allargamento esterno interno
                                settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                            }
                            else
                            {
                                // allargamento esterno interno
                                settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                            }
                        }

                        // calcolo vertici, collegamento transizioni
                        List<Point3d> lPunt = new List<Point3d>();
                        // Joint points: p2 ends the entry segments on the first arc, p3 is the
                        // offset end of the first arc, and p4 starts the exit segments on the
                        // second arc.
                        Point3d p2 = new Point3d();
                        Point3d p3 = new Point3d();
                        Point3d p4 = new Point3d();

                        // polilinee d'uscita
                        Polyline3d polilineaTransit1 = new Polyline3d();
                        // Both start as new objects that are not in the database, whose handle
                        // prints as "0". The join step below treats that value as meaning the
                        // transition was not drawn.
                        Polyline3d polilineaTransit2 = new Polyline3d();

                        // --------------------------
                        // ---- ALLARGAMENTO ENTRATA
                        // --------------------------

                        scriveLog("ENTRATA", true);
                        // Entry is three consecutive segments: one transition before E2's end, the
                        // whole of E1, and one transition into the first arc. The third argument
                        // is the distance already covered (0, then the transition, then the
                        // transition plus E1's length), and direction 1 marks entry.
                        l = new List<Point3d>();

                        // puntiMeno rappresenta in alcune transizioni la propagazione del raggio della curva (sottraendo la dimTransizioneInizio)
                        // prima transiz rettilinea
                        lPunt = calcolaPuntiAllargamento(alignSubE2.EndStation - dimTransizioneInizio, dimTransizioneInizio, 0, 1, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                        l.AddRange(lPunt);

                        // trattoE1
                        lPunt = calcolaPuntiAllargamento(alignSubE1.StartStation, dimTransizioneMeno1, dimTransizioneInizio, 1, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                        l.AddRange(lPunt);

                        // transiz curva
                        lPunt = calcolaPuntiAllargamento(curva.StartStation, dimTransizioneInizio, dimTransizioneMeno1 + dimTransizioneInizio, 1, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                        l.AddRange(lPunt);

                        // The entry polyline is drawn only when E1 is at least 15 long; otherwise
                        // its points are dropped and the length message is raised later.
                        if (alignSubE1.Length >= 15)
                        {
                            polilineaTransit1 = disegnaPolilinea3d(l);
                        }

                        // Last sampled point of the segment running into the first arc. The arc
                        // starts here rather than at the arc's start station, so it meets the
                        // transition. An empty list throws here and is caught by the outer
                        // handler.
                        p2 = lPunt[lPunt.Count - 1];
                        p3 = calcolaOffset(curva.EndStation, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i);

                        // tratto curva
                        Point3d pm = calcolaOffset(curva.StartStation + curva.Length / 2, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i);
                        // Three-point arc through the transition end, the offset midpoint and the
                        // offset end of the first arc, all with the same widening.
                        Arc arco1 = disegnaArco(p2, pm, p3);

                        // riduzioni
                        double coeffRotaz2;
                        // Same factor rules for the second arc's radius, but without the
                        // DIACURVA_MIN check, so only the first arc's radius can abort.
                        coeffRotaz2 = 45 / curva2.Radius;
                        if (curva2.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0 && i == 0)
                        {
                            coeffRotaz2 = 45 / (curva2.Radius + LARG_CORSIA);
                        }
                        if (NUM_CORSIE > 1 || DIST_CARR > 0)
                        {
                            if (i == 0)
                            {
                                coeffRotaz2 = 45 / (curva2.Radius + ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                            }
                            else
                            {
                                coeffRotaz2 = 45 / (curva2.Radius - ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                            }
                        }
                        if (RIDUZ_ALL > 0)
                        {
                            coeffRotaz2 = (coeffRotaz2 / 100) * (100 - RIDUZ_ALL);
                        }

                        // --------------------------
                        // ---- ALLARGAMENTO USCITA
                        // --------------------------

                        // tutte le s destra diventano a sinistra e viceversa rispetto entrata

                        scriveLog("USCITA", true);
                        // Exit mirrors entry with direction -1: one transition before the second
                        // arc's end, the whole of U1, then one transition of U2. The third
                        // argument counts the distance left to the exit's end including the
                        // segment, from U1's length plus two transitions down to one transition.
                        l = new List<Point3d>();

                        // prima transiz sx
                        lPunt = calcolaPuntiAllargamento(curva2.EndStation - dimTransizioneInizio, dimTransizioneInizio, dimTransizioneMeno21 + dimTransizioneInizio * 2, -1, cOffsetDx, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                        l.AddRange(lPunt);
                        // First exit point; the second arc is drawn to end here so that it meets
                        // the exit transition.
                        p4 = lPunt[0];

                        // trattoUscita1
                        lPunt = calcolaPuntiAllargamento(alignSubU1.StartStation, dimTransizioneMeno21, dimTransizioneMeno21 + dimTransizioneInizio, -1, cOffsetDx, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                        l.AddRange(lPunt);

                        // transiz finale
                        lPunt = calcolaPuntiAllargamento(alignSubU2.StartStation, dimTransizioneInizio, dimTransizioneInizio, -1, cOffsetDx, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                        l.AddRange(lPunt);

                        // Same 15 threshold as the entry, applied to U1.
                        if (alignSubU1.Length >= 15)
                        {
                            polilineaTransit2 = disegnaPolilinea3d(l);
                        }

                        // The second arc runs from its own start (p5) through its midpoint to p4,
                        // using the second factor throughout.
                        Point3d p5 = calcolaOffset(curva2.StartStation, cOffsetDx, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i);
                        Point3d pm2 = calcolaOffset(curva2.StartStation + curva2.Length / 2, cOffsetDx, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i);
                        Arc arco2 = disegnaArco(p5, pm2, p4);

                        scriveLog("CLOTOIDE", true);
                        // Middle piece from p3 at the first arc's end, through alignSubC, to p5 at
                        // the second arc's start. Along it the widening changes linearly from the
                        // first factor to the second.
                        l = new List<Point3d>();
                        l.Add(p3); // inizio curva

                        // clotoidale
                        lPunt = calcolaPuntiAllargamentoLineare(alignSubC.StartStation, alignSubC.Length, cOffsetDx, coeffRotaz * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i, coeffRotaz2 * (i + varQuadruplico), DIST_CARR / 2 + LARG_CORSIA * i);
                        l.AddRange(lPunt);

                        l.Add(p5); // imbocco

                        // Join order is entry transition, first arc, middle piece, second arc,
                        // exit transition. A missing transition is left out, and without the entry
                        // one the chain is built on arco1 through uniscePolilinee2.
                        Polyline3d polilineaPianoVera = disegnaPolilinea3d(l);

                        // ---- uniscimi ad arco dipartimento
                        if (polilineaTransit1.Handle.ToString() != "0")
                        {
                            if (polilineaTransit2.Handle.ToString() != "0")
                            {
                                uniscePolilinee(polilineaTransit1, new Entity[] { arco1, polilineaPianoVera, arco2, polilineaTransit2 });
                            }
                            else
                            {
                                uniscePolilinee(polilineaTransit1, new Entity[] { arco1, polilineaPianoVera, arco2 });
                            }
                        }
                        else if (polilineaTransit2.Handle.ToString() != "0")
                        {
                            uniscePolilinee2(arco1, new Entity[] { polilineaPianoVera, arco2, polilineaTransit2 });
                        }
                        else
                        {
                            uniscePolilinee2(arco1, new Entity[] { polilineaPianoVera, arco2 });
                        }

                        // disegno transzioni a parte se non unite in precedenza
                        if (polilineaTransit1.Handle.ToString() == "0" || polilineaTransit2.Handle.ToString() == "0")
                        {
                            // Any missing transition raises the length message, shown once after
                            // both loops.
                            messaggioLunghezza = true;
                        }

                        res = true;
                    }
                }

                // ciclo per allargamento esterno
                for (int i = 0; i <= NUM_CORSIE; i += 1)
                {
                    // Each iteration has its own handler for AutoCAD runtime errors, which prints
                    // a message and continues with the next line. Other SystemExceptions still
                    // reach the outer handler.
                    try
                    {
                        List<Point3d> linteriore2 = new List<Point3d>();

                        // Lines below NUM_CORSIE get a mirrored widened line; line NUM_CORSIE gets
                        // the plain outer edge in the else branch.
                        if (i < NUM_CORSIE)
                        {

                            // controllo dimensione raggio curva non inferiore a...
                            double coeffRotaz = 45 / (curva.Radius + ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));

                            // On this side the factor uses the radius moved outward by half the
                            // total width for every i, with no single-lane tight-radius case.
                            if (RIDUZ_ALL > 0)
                            {
                                coeffRotaz = (coeffRotaz / 100) * (100 - RIDUZ_ALL);
                            }

                            // Same early return as in the first loop.
                            if (coeffRotaz < DIACURVA_MIN)
                            {
                                return false;
                            }

                            if (i > 0 || DIST_CARR > 0)
                            {

                                // allargamento interno
                                if (i == 0)
                                {
                                    // Layers mirror the first loop: left names when the first arc
                                    // turns right, right names otherwise.
                                    if (cOffsetDx == 1)
                                    {
                                        // allargamento esterno interno
                                        settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                                    }
                                    else
                                    {
                                        // allargamento esterno interno
                                        settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                                    }
                                }
                                else
                                {
                                    if (cOffsetDx == 1)
                                    {
                                        // allargamento corsie
                                        settaLayerCorr(LEFT_LANE_LAYER_NAME);
                                    }
                                    else
                                    {
                                        // allargamento corsie
                                        settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                    }
                                }

                                // calcolo vertici, collegamento transizioni
                                List<Point3d> lPunt = new List<Point3d>();
                                Point3d p2 = new Point3d();
                                Point3d p3 = new Point3d();
                                Point3d p4 = new Point3d();

                                // polilinee d'uscita
                                Polyline3d polilineaTransit1 = new Polyline3d();
                                Polyline3d polilineaTransit2 = new Polyline3d();

                                // --------------------------
                                // ---- ALLARGAMENTO ENTRATA
                                // --------------------------

                                l = new List<Point3d>();

                                // prima transiz rettilinea
                                lPunt = calcolaPuntiAllargamento(alignSubE2.EndStation - dimTransizioneInizio, dimTransizioneInizio, 0, 1, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                                l.AddRange(lPunt);

                                // trattoE1
                                lPunt = calcolaPuntiAllargamento(alignSubE1.StartStation, dimTransizioneMeno1, dimTransizioneInizio, 1, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                                l.AddRange(lPunt);

                                // transiz curva
                                lPunt = calcolaPuntiAllargamento(curva.StartStation, dimTransizioneInizio, dimTransizioneMeno1 + dimTransizioneInizio, 1, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno1, dimTransizioneMeno);
                                l.AddRange(lPunt);
                                if (alignSubE1.Length >= 15)
                                {
                                    polilineaTransit1 = disegnaPolilinea3d(l);
                                }

                                p2 = lPunt[lPunt.Count - 1];
                                p3 = calcolaOffset(curva.EndStation, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);

                                // tratto curva
                                Point3d pm = calcolaOffset(curva.StartStation + curva.Length / 2, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                Arc arco1 = disegnaArco(p2, pm, p3);

                                // riduzioni
                                double coeffRotaz2;
                                coeffRotaz2 = 45 / curva2.Radius;
                                if (curva2.Radius < 40 && NUM_CORSIE == 1 && DIST_CARR == 0 && i == 0)
                                {
                                    coeffRotaz2 = 45 / (curva2.Radius + LARG_CORSIA);
                                }
                                // For the second arc both branches use the radius moved outward by
                                // half the total width.
                                if (NUM_CORSIE > 1 || DIST_CARR > 0)
                                {
                                    if (i == 0)
                                    {
                                        coeffRotaz2 = 45 / (curva2.Radius + ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                                    }
                                    else
                                    {
                                        coeffRotaz2 = 45 / (curva2.Radius + ((LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2));
                                    }
                                }
                                if (RIDUZ_ALL > 0)
                                {
                                    coeffRotaz2 = (coeffRotaz2 / 100) * (100 - RIDUZ_ALL);
                                }

                                // --------------------------
                                // ---- ALLARGAMENTO USCITA
                                // --------------------------

                                // tutte le s destra diventano a sinistra e viceversa rispetto entrata

                                l = new List<Point3d>();

                                // prima transiz sx
                                lPunt = calcolaPuntiAllargamento(curva2.EndStation - dimTransizioneInizio, dimTransizioneInizio, dimTransizioneMeno21 + dimTransizioneInizio * 2, -1, -cOffsetDx, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                                l.AddRange(lPunt);
                                // Exit start point, where the second arc ends, as in the first
                                // loop.
                                p4 = lPunt[0];

                                // trattoUscita1
                                lPunt = calcolaPuntiAllargamento(alignSubU1.StartStation, dimTransizioneMeno21, dimTransizioneMeno21 + dimTransizioneInizio, -1, -cOffsetDx, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                                l.AddRange(lPunt);

                                // transiz finale
                                lPunt = calcolaPuntiAllargamento(alignSubU2.StartStation, dimTransizioneInizio, dimTransizioneInizio, -1, -cOffsetDx, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, dimTransizioneMeno21, dimTransizioneMeno2);
                                l.AddRange(lPunt);
                                if (alignSubU1.Length >= 15)
                                {
                                    polilineaTransit2 = disegnaPolilinea3d(l);
                                }

                                Point3d p5 = calcolaOffset(curva2.StartStation, -cOffsetDx, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                Point3d pm2 = calcolaOffset(curva2.StartStation + curva2.Length / 2, -cOffsetDx, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                Arc arco2 = disegnaArco(p5, pm2, p4);

                                l = new List<Point3d>();
                                l.Add(p3); // inizio

                                // clotoidale
                                lPunt = calcolaPuntiAllargamentoLineare(alignSubC.StartStation, alignSubC.Length, -cOffsetDx, -coeffRotaz * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, -coeffRotaz2 * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                // In the linear blend the offset becomes (base - widening) times
                                // the opposite side sign, so the widening pulls this line back
                                // toward the alignment. For example, base 4 and widening 0.3 place
                                // it 3.7 away.
                                l.AddRange(lPunt);

                                l.Add(p5); // fine

                                Polyline3d polilineaPianoVera = disegnaPolilinea3d(l);

                                // ---- uniscimi ad arco dipartimento
                                if (polilineaTransit1.Handle.ToString() != "0")
                                {
                                    if (polilineaTransit2.Handle.ToString() != "0")
                                    {
                                        uniscePolilinee(polilineaTransit1, new Entity[] { arco1, polilineaPianoVera, arco2, polilineaTransit2 });
                                    }
                                    else
                                    {
                                        uniscePolilinee(polilineaTransit1, new Entity[] { arco1, polilineaPianoVera, arco2 });
                                    }
                                }
                                else if (polilineaTransit2.Handle.ToString() != "0")
                                {
                                    uniscePolilinee2(arco1, new Entity[] { polilineaPianoVera, arco2, polilineaTransit2 });
                                }
                                else
                                {
                                    uniscePolilinee2(arco1, new Entity[] { polilineaPianoVera, arco2 });
                                }

                                // disegno transzioni a parte se non unite in precedenza
                                if (polilineaTransit1.Handle.ToString() == "0" || polilineaTransit2.Handle.ToString() == "0")
                                {
                                    messaggioLunghezza = true;
                                }
                                res = true;
                            }
                        }
                        else
                        {
                            // calcolo offset zona interna
                            if (cOffsetDx == 1)
                            {
                                settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                            }
                            else
                            {
                                settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                            }

                            // Outer edge on the opposite side: a plain offset at LARG_CORSIA *
                            // NUM_CORSIE + DIST_CARR / 2, with no widening, over the same station
                            // range as the gap edge.
                            linteriore2 = calcolaPuntiEsterni(alignSubE2.EndStation - dimTransizioneInizio, alignSubU2.StartStation + dimTransizioneInizio, -cOffsetDx, LARG_CORSIA * i + DIST_CARR / 2);
                            disegnaPolilinea3d(linteriore2);

                            res = true;
                        }
                    }
                    catch (Autodesk.AutoCAD.Runtime.Exception ex)
                    {
                        // Reports the error and moves on to the next lane line; char 10 is a line
                        // feed ending the message.
                        m_Editor.WriteMessage("Errore creazione polilinea esterna (" + ex.Message + ")" + System.Convert.ToChar(10));
                    }
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore disegno allargamento (" + ex.Message + ")" + System.Convert.ToChar(10));
            }

            // Shown after drawing, including after a caught exception, but not after an early
            // return false.
            if (messaggioLunghezza)
            {
                MessageBox.Show("Lunghezza transizione non sufficiente per disegno completo allargamento");
            }

            // True if at least one edge was drawn, even when a later line failed.
            return res;

        }

        /// <summary>
        /// Samples offset points every 0.1 station over [inizio, inizio + lunghezza], moving the
        /// widening linearly from allargamento to allargamento2. offset is the side sign and
        /// largCorsia the base distance added to the widening. It returns whatever points were
        /// collected if the alignment ends early or an exception occurs.
        /// </summary>
        public List<Point3d> calcolaPuntiAllargamentoLineare(double inizio, double lunghezza, double offset, double allargamento, double largCorsia, double allargamento2, double largCorsia2)
        {

            List<Point3d> lPunt = new List<Point3d>();
            // Sampling step along the alignment, in station units.
            double sy = 0.1;

            try
            {
                double e = 0;
                double n = 0;

                // Number of steps, e.g. 500 for a length of 50. A zero length divides to infinity
                // or NaN, but the loop then yields only the first point, before any increment is
                // added.
                double pIndenne = lunghezza / sy;
                // Change per step: going from 0.6 to 0.8 over 500 steps gives -0.0004, so the
                // widening reaches 0.8 at the last point.
                double incremS = (allargamento - allargamento2) / pIndenne;
                double incremS2 = 0;
                // The 0.001 tolerance keeps the final station despite rounding in the repeated 0.1
                // additions, giving about pIndenne + 1 points.
                for (double i = inizio; i <= inizio + lunghezza + 0.001; i += sy)
                {
                    // A station past the alignment's end stops sampling with a message, and the
                    // shorter list is returned.
                    if (i > m_Alignment.EndingStation)
                    {
                        m_Editor.WriteMessage("Lunghezza tracciato non sufficiente per calcolo allargamento" + System.Convert.ToChar(10));
                        break;
                    }
                    // PointLocation gives easting and northing at station i, offset sideways by
                    // (current widening + base) times the side sign; Z is fixed at 0.
                    m_Alignment.PointLocation(i, (allargamento - incremS2 + largCorsia) * offset, ref e, ref n);
                    Point3d lPt = new Point3d(e, n, 0);
                    lPunt.Add(lPt);
                    incremS2 += incremS;
                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore calcolo punti allargamento (" + ex.Message + ")" + System.Convert.ToChar(10));
            }

            return lPunt;

        }

        /// <summary>
        /// Makes nomeLayer the current layer, creating it with ACI colour 3 when the drawing lacks
        /// it; an existing layer keeps its properties. creaAllargamento2 calls it before drawing
        /// each edge.
        /// </summary>
        public static void settaLayerCorr(string nomeLayer)
        {
            // This relies on a top transaction already being open. It is not disposed here, so
            // callers keep using it afterwards.
            Transaction myT = m_TransactionManager.TopTransaction;
            {
                Autodesk.AutoCAD.DatabaseServices.LayerTable lyrTbl;
                lyrTbl = myT.GetObject(m_Database.LayerTableId, OpenMode.ForRead) as LayerTable;

                if (!lyrTbl.Has(nomeLayer))
                {
                    using (LayerTableRecord acLyrTblRec = new LayerTableRecord())
                    {
                        // Assign the layer the ACI color 3 and a name
                        acLyrTblRec.Color = AcCo.Color.FromColorIndex(AcCo.ColorMethod.ByAci, 3);
                        acLyrTblRec.Name = nomeLayer;

                        // Upgrade the Layer table for write
                        lyrTbl.UpgradeOpen();

                        // Append the new layer to the Layer table and the transaction
                        lyrTbl.Add(acLyrTblRec);
                        myT.AddNewlyCreatedDBObject(acLyrTblRec, true);
                    }
                }
                // Runs for new and existing layers alike; the layer table indexer returns the
                // record's ObjectId.
                m_Database.Clayer = lyrTbl[nomeLayer];

            }
        }
    }
}
