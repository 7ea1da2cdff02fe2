/*
 * Computes and draws lane-widening edge lines around a circular arc of a Civil 3D alignment, one
 * 3D polyline set per lane boundary, on the outer side of the curve and then mirrored on the
 * opposite side. Each boundary pass works in a fixed order. It first calls settaLayerCorr to pick
 * a layer. It then builds entry and exit point runs from the calcolaPunti* helpers and draws them
 * with disegnaPolilinea3d. A three-point arc built with disegnaArco bridges the end of the entry
 * run and the start of the exit run, and uniscePolilinee or uniscePolilinee2 joins the pieces.
 * creaAllargamento3 confines the widening to short transitions at the arc ends. creaAllargamento
 * also spreads it over the neighbouring entry and exit sub-entities. Both methods return whether
 * anything was drawn, and both report missing pieces in one message box at the end.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Windows;
using System.Runtime.CompilerServices;
using System.ComponentModel.DataAnnotations;

// This namespace provides access to the classic Civil 3D .NET API.  It is the
// primary namespace for performing many common operations within Civil 3D.  For
// detailed information, consult the Civil 3D .NET API Reference.
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

// This namespace provides access to a large portion of the ObjectARX API.
// The AutoCAD .NET API Reference provides important information about the
// latter.
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.LayerManager;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// Allargamento esclusivo lato estradosso
        /// </summary>
        /// <param name="alignSubE2">AlignmentSubEntity</param>
        /// <param name="curva">AlignmentSubEntityArc</param>
        /// <param name="alignSubU2">AlignmentSubEntity</param>
        /// <returns>bool</returns>
        public bool creaAllargamento3(AlignmentSubEntity alignSubE2, AlignmentSubEntityArc curva, AlignmentSubEntity alignSubU2)
        {
            // plineExist becomes the return value and turns true as soon as any line is drawn.
            // warningError gathers every boundary whose entry or exit polyline is missing, so the
            // user sees a single warning after all passes instead of one per lane.
            bool plineExist = false, warningError = false;
            List<Point3d> pt3dColl = new List<Point3d>();
            // A SystemException thrown anywhere inside this try stops the remaining passes and is
            // written to the command line. Lines already drawn stay in the drawing, and the method
            // still returns plineExist.
            try
            {
                // tratto dell'infletto orizzontale
                double tratto_infl = DIM_TRATTOINIZIO;
                // On a short arc the transition length is cut to half the arc. The entry run then
                // starts at the arc start and the exit run ends at the arc end, and the two meet
                // at the midpoint. For example, an arc of length 10 gives 5 for each.
                if (curva.Length < 15)
                {
                    tratto_infl = curva.Length / 2.0;
                }

                // +1 for a clockwise arc and -1 otherwise. The first loop passes this sign to the
                // point helpers and uses it to choose the right or left layers. The second loop
                // passes -sens_rot to work on the opposite side.
                double sens_rot = 1; // orario altrimenti antiorario
                if (!curva.Clockwise)
                    sens_rot = -1;

                // Both run-out lengths are twice the transition, for example 15 when tratto_infl
                // is 7.5. They are passed as the last argument to every point helper for the entry
                // and exit sides.
                double allarg_entrata_x = tratto_infl * 2;
                double allarg_uscita_x = tratto_infl * 2;

                // determiniamo la larghezza da dare per ogni corsia
                for (int i = 0; i <= NUM_CORSIE; i++)
                {
                    // Each pass handles one lane boundary, i running from 0 to NUM_CORSIE
                    // inclusive, so NUM_CORSIE+1 lines are drawn on this side. The basic widening
                    // is 45 over the radius: R = 100 gives 0.45.
                    double larghezza_corsia = 45.0 / curva.Radius; // base

                    // This case applies only to a single lane with no separation, a radius under
                    // 40 and boundary 0, and it cannot overlap the next branch. With R = 30 and
                    // LARG_CORSIA = 3.5, the value is 45/33.5 ≈ 1.343 instead of 1.5.
                    if (curva.Radius < 40.0 && NUM_CORSIE == 1 && DIST_CARR == 0 && i == 0)
                        larghezza_corsia = 45.0 / (curva.Radius + LARG_CORSIA); // base
                    //La previsione degli allargamento è per tutto il tratto circolare
                    if (NUM_CORSIE > 1 || DIST_CARR > 0)
                    {
                        // With several lanes or a separation, the radius is shifted by half the
                        // total width: outward for boundary 0 and inward for the others. With 2
                        // lanes of 3.5 and no separation at R = 100, boundary 0 gives 45/103.5 ≈
                        // 0.435 and the others give 45/96.5 ≈ 0.466.
                        if (i == 0)
                            larghezza_corsia = 45.0 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                        else
                            larghezza_corsia = 45.0 / (curva.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                    }
                    if (RIDUZ_ALL > 0)
                    {
                        // Applies a percentage reduction. For example, 0.45 with RIDUZ_ALL = 20
                        // becomes 0.0045 × 80 = 0.36.
                        larghezza_corsia = (larghezza_corsia / 100) * (100 - RIDUZ_ALL);
                    }
                    // Returning from inside the try skips the warning box, and it discards
                    // plineExist. Lines drawn by earlier passes remain in the drawing while the
                    // caller receives false.
                    if (larghezza_corsia < DIACURVA_MIN)
                    {
                        return false;
                    }

                    // With no separation, the multiplier applied to the widening is i +
                    // NUM_CORSIE. With 2 lanes the boundaries get 2, 3 and 4 times the widening.
                    // With a separation they get i times, and boundary 0 takes the plain branch
                    // below.
                    double indice_corsie = 0;
                    if (DIST_CARR == 0) // deve prendere in considerazione la corsia di intervento
                        indice_corsie = NUM_CORSIE;

                    // With a separation, boundary 0 is not widened. A plain offset line at
                    // DIST_CARR/2 is drawn from the transition start before the arc to the
                    // transition end after it, and it is not joined to anything.
                    if (DIST_CARR > 0 && i == 0)
                    {
                        if (sens_rot == 1)
                            settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                        else
                            settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);

                        //taglio esterno gaps
                        List<Point3d> pt3dColl_ext = calcolaPuntiEsterni(alignSubE2.EndStation - tratto_infl, alignSubU2.StartStation + tratto_infl, sens_rot, LARG_CORSIA * i + DIST_CARR / 2);
                        // The returned polyline is not kept, because nothing is joined to this
                        // boundary.
                        disegnaPolilinea3d(pt3dColl_ext);
                        plineExist = true;
                    }
                    else
                    {
                        // The layer is set here, before any drawing call of this pass. Boundary 0
                        // uses the interior edge layer, inner boundaries use the right or left
                        // lane layer chosen by the turn direction, and the last boundary uses the
                        // exterior edge layer.
                        if (i == 0)
                            settaLayerCorr(INT_EDGE_LAYER_NAME);
                        else
                        {
                            if (i < NUM_CORSIE)
                            {
                                if (sens_rot == 1)
                                    settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                else
                                    settaLayerCorr(LEFT_LANE_LAYER_NAME); // corsie nei gaps
                            }
                            else
                            {
                                if (sens_rot == 1)
                                    settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                                else
                                    settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME); // ultima corsia, stabilizzazione
                            }
                        }
                        // Holds each run returned by a helper before it is appended to pt3dColl,
                        // so its first or last point can be read for the arc.
                        List<Point3d> pt3dColl_2 = new List<Point3d>();

                        // newPt1 and newPt2 are the arc's start and end points, taken from the
                        // runs that touch the arc.
                        Point3d newPt1, newPt2;
                        // The placeholders start with no handle. The checks further down treat a
                        // handle printed as "0" as a polyline that is not in the drawing.
                        Polyline3d myPoly1 = new Polyline3d(), myPoly2 = new Polyline3d();

                        // Writes the step name through scriveLog before the entry side is
                        // computed.
                        scriveLog("ENTRATA", true);

                        //Tratto in ENTRATA

                        pt3dColl = new List<Point3d>();
                        // cominciamo a posare pure la parte allargata
                        pt3dColl_2 = calcolaPuntiAllargamento2(alignSubE2.EndStation - tratto_infl, tratto_infl, 0, 1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, allarg_entrata_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        // The second entry run starts at the arc start, and its third argument
                        // equals the length of the first run. Direction +1 marks the entry side.
                        pt3dColl_2 = calcolaPuntiAllargamento3(curva.StartStation, tratto_infl, tratto_infl, 1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, allarg_entrata_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        //prima polyline dell'allargamento
                        newPt1 = pt3dColl_2[pt3dColl_2.Count - 1];
                        // In this method the entry polyline is held in myPoly2 and the exit
                        // polyline in myPoly1. The joining code below depends on this assignment.
                        myPoly2 = disegnaPolilinea3d(pt3dColl);

                        // Writes the step name through scriveLog before the exit side is computed.
                        scriveLog("USCITA", true);

                        #region USCITA
                        //Tratto di USCITA
                        pt3dColl = new List<Point3d>();
                        // The exit side mirrors the entry side. It takes the arc's last
                        // tratto_infl and then the start of alignSubU2, with direction -1 and the
                        // third argument counting down from 2·tratto_infl.
                        pt3dColl_2 = calcolaPuntiAllargamento3(curva.EndStation - tratto_infl, tratto_infl, tratto_infl * 2, -1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, allarg_uscita_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        //punto iniziale;
                        newPt2 = pt3dColl_2[0];

                        pt3dColl_2 = calcolaPuntiAllargamento2(alignSubU2.StartStation, tratto_infl, tratto_infl, -1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, allarg_uscita_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        //seconda polyline dell'allargamento
                        myPoly1 = disegnaPolilinea3d(pt3dColl);
                        #endregion

                        //riempimento del raccordo ad arco
                        var centroCurva = calcolaOffset(curva.StartStation + curva.Length / 2, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i);
                        // The arc is drawn through three points: entry end, mid-curve offset and
                        // exit start.
                        var archetto = disegnaArco(newPt1, centroCurva, newPt2);

                        // When both polylines exist, the arc and the exit polyline are merged into
                        // the entry polyline. When only one exists, the arc is merged with it,
                        // using uniscePolilinee2 with the arc as base in the exit-only case. When
                        // neither exists, the arc stays on its own.
                        if (myPoly2.Handle.ToString() != "0" && myPoly1.Handle.ToString() != "0")
                        {
                            uniscePolilinee(myPoly2, new Entity[] { archetto, myPoly1 });

                        }
                        else if (myPoly2.Handle.ToString() != "0")
                        {
                            uniscePolilinee(myPoly2, new Entity[] { archetto });
                        }
                        else if (myPoly1.Handle.ToString() != "0")
                        {
                            uniscePolilinee2(archetto, new Entity[] { myPoly1 });
                        }



                        // A missing entry or exit polyline only sets the warning flag. The pass
                        // still counts as drawn.
                        if (myPoly2.Handle.ToString() == "0" || myPoly1.Handle.ToString() == "0")
                        {
                            warningError = true;
                        }
                        plineExist = true;

                    }
                }
                //taglio esterno gaps
                for (int i = 0; i <= NUM_CORSIE; i++)
                {
                    // Only AutoCAD runtime exceptions are caught per pass, so one failing line
                    // does not stop the other boundaries. Any other SystemException reaches the
                    // outer catch and ends the method.
                    try
                    {
                        //taglio dei gaps
                        List<Point3d> pt3dColl_ext = new List<Point3d>();

                        // Boundaries below NUM_CORSIE get the mirrored widening on the opposite
                        // side. The last boundary gets only a plain exterior offset line in the
                        // else branch.
                        if (i < NUM_CORSIE) // è il taglio dal lato interno e dei gaps
                        {
                            // Unlike the first loop, every boundary here uses the radius increased
                            // by half the total width. With 2 lanes of 3.5 at R = 100 that gives
                            // 45/103.5 ≈ 0.435 for every i.
                            double larghezza_corsia = 45.0 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                            if (RIDUZ_ALL > 0)
                            {
                                larghezza_corsia = (larghezza_corsia / 100) * (100 - RIDUZ_ALL);
                            }
                            // Same minimum check as the first loop. A false return here also
                            // discards lines already drawn by both loops from the result.
                            if (larghezza_corsia < DIACURVA_MIN)
                            {
                                return false;
                            }

                            // Without a separation, boundary 0 draws nothing here, because the
                            // first loop already drew it widened on the main side.
                            if (i > 0 || DIST_CARR > 0)
                            {
                                // The layers are swapped relative to the first loop: a clockwise
                                // arc now gets the left layers, matching the -sens_rot side used
                                // below.
                                if (i == 0)
                                {
                                    if (sens_rot == 1)
                                        settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                                    else
                                        settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                                }
                                else
                                {
                                    if (sens_rot == 1)
                                        settaLayerCorr(LEFT_LANE_LAYER_NAME);
                                    else
                                        settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                }

                                // Holds each helper run before it is appended, as in the first
                                // loop.
                                List<Point3d> pt3dColl_2 = new List<Point3d>();

                                Point3d newPt1, newPt2;
                                // Placeholders with no handle, tested by the handle checks below.
                                Polyline3d myPoly1 = new Polyline3d(), myPoly2 = new Polyline3d();


                                #region ENTRATA
                                //Tratto in ENTRATA

                                pt3dColl = new List<Point3d>();

                                // The widening is negated and scaled by the boundaries remaining
                                // toward the last lane. With 2 lanes, boundary 0 gets -2w and
                                // boundary 1 gets -w. The lateral offset formula is unchanged, but
                                // the side is -sens_rot.
                                pt3dColl_2 = calcolaPuntiAllargamento2(alignSubE2.EndStation - tratto_infl, tratto_infl, 0, 1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, allarg_entrata_x);
                                pt3dColl.AddRange(pt3dColl_2);

                                // The second entry run starts at the arc start, with the same
                                // negated widening and side.
                                pt3dColl_2 = calcolaPuntiAllargamento3(curva.StartStation, tratto_infl, tratto_infl, 1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, allarg_entrata_x);
                                pt3dColl.AddRange(pt3dColl_2);
                                //prima polyline dell'allargamento
                                newPt1 = pt3dColl_2[pt3dColl_2.Count - 1];
                                // As in the first loop, the entry polyline goes to myPoly2.
                                myPoly2 = disegnaPolilinea3d(pt3dColl);
                                #endregion

                                #region USCITA
                                //Tratto di USCITA
                                pt3dColl = new List<Point3d>();
                                // The exit side uses the arc end and then the start of alignSubU2,
                                // with the same negated widening and side.
                                pt3dColl_2 = calcolaPuntiAllargamento3(curva.EndStation - tratto_infl, tratto_infl, tratto_infl * 2, -1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, allarg_uscita_x);
                                pt3dColl.AddRange(pt3dColl_2);
                                //punto iniziale;
                                newPt2 = pt3dColl_2[0];

                                // Second exit run, starting at alignSubU2, with the third argument
                                // equal to tratto_infl.
                                pt3dColl_2 = calcolaPuntiAllargamento2(alignSubU2.StartStation, tratto_infl, tratto_infl, -1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, allarg_uscita_x);
                                pt3dColl.AddRange(pt3dColl_2);
                                //seconda polyline dell'allargamento
                                myPoly1 = disegnaPolilinea3d(pt3dColl);
                                #endregion

                                //riempimento del raccordo ad arco
                                var centroCurva = calcolaOffset(curva.StartStation + curva.Length / 2, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                var archetto = disegnaArco(newPt1, centroCurva, newPt2);

                                // Same joining rules as the first loop: the entry is the base when
                                // present, and the arc is the base when only the exit exists.
                                if (myPoly2.Handle.ToString() != "0" && myPoly1.Handle.ToString() != "0")
                                {
                                    uniscePolilinee(myPoly2, new Entity[] { archetto, myPoly1 });
                                }
                                else if (myPoly2.Handle.ToString() != "0")
                                {
                                    uniscePolilinee(myPoly2, new Entity[] { archetto });
                                }
                                else if (myPoly1.Handle.ToString() != "0")
                                {
                                    uniscePolilinee2(archetto, new Entity[] { myPoly1 });
                                }

                                // Any missing half raises the single end-of-run warning.
                                if (myPoly2.Handle.ToString() == "0" || myPoly1.Handle.ToString() == "0")
                                    warningError = true;



                                plineExist = true;
                            }
                        }
                        else // non è una corsia ma ultimo taglio per stabilizzazione
                        {
                            // The exterior layer is the opposite of the first loop's last
                            // boundary, matching the -sens_rot side.
                            if (sens_rot == 1)
                                settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                            else
                                settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);

                            // The offset is LARG_CORSIA·NUM_CORSIE + DIST_CARR/2 on the opposite
                            // side. It is a straight offset over the same station range as the
                            // separation line, with no widening.
                            pt3dColl_ext = calcolaPuntiEsterni(alignSubE2.EndStation - tratto_infl, alignSubU2.StartStation + tratto_infl, -sens_rot, LARG_CORSIA * i + DIST_CARR / 2);
                            disegnaPolilinea3d(pt3dColl_ext);
                            plineExist = true;
                        }

                    }
                    catch (Autodesk.AutoCAD.Runtime.Exception er)
                    {
                        // Reports the failed boundary with a line feed (char 10) and moves to the
                        // next pass.
                        m_Editor.WriteMessage("Errore creazione polilinea esterna (" + er.Message + ")" + Convert.ToChar(10));
                    }
                }
            }
            catch (System.SystemException ex)
            {
                // Reached for any SystemException not handled per pass. Whatever was drawn before
                // the failure stays, and plineExist reflects it.
                m_Editor.WriteMessage("Errore disegno allargamento (" + ex.Message + ")" + Convert.ToChar(10));
            }

            // Shown once, after all passes, if any boundary was drawn without its entry or exit
            // polyline.
            if (warningError)
                MessageBox.Show("Lunghezza transizione non sufficiente per disegno completo allargamento");

            // True when at least one line was drawn. This is also true when warnings were raised
            // or an exception cut the run short.
            return plineExist;
        }

        /// <summary>
        /// Allargamento simmetrico
        /// </summary>
        /// <param name="alignSubE1">AlignmentSubEntity</param>
        /// <param name="alignSubE2">AlignmentSubEntity</param>
        /// <param name="curva">AlignmentSubEntityArc</param>
        /// <param name="alignSubU1">AlignmentSubEntity</param>
        /// <param name="alignSubU2">AlignmentSubEntity</param>
        /// <returns>bool</returns>
        public bool creaAllargamento(AlignmentSubEntity alignSubE1, AlignmentSubEntity alignSubE2, AlignmentSubEntityArc curva, AlignmentSubEntity alignSubU1, AlignmentSubEntity alignSubU2)
        {
            // Same flags as creaAllargamento3: the return value, and the deferred warning about
            // missing pieces.
            bool plineExist = false, warningError = false;

            List<Point3d> pt3dColl = new List<Point3d>();
            // The outer catch reports any SystemException and keeps whatever was drawn.
            try
            {
                // tratto dell'infletto orizzontale
                double tratto_infl = DIM_TRATTOINIZIO;
                // Short arcs halve the transition so the entry and exit transitions meet at the
                // arc midpoint.
                if (curva.Length < 15)
                {
                    tratto_infl = curva.Length / 2.0;
                }

                // Side sign: the first loop uses it directly and the second loop uses its
                // negation.
                double sens_rot = 1; // orario altrimenti antiorario
                if (!curva.Clockwise)
                    sens_rot = -1;

                // Here the run-out also spans the neighbouring sub-entity. With alignSubE1 of
                // length 60 and tratto_infl of 7.5, the entry run-out is 75.
                double allarg_entrata_x = alignSubE1.Length + tratto_infl * 2;
                double allarg_uscita_x = alignSubU1.Length + tratto_infl * 2;
                // The lengths of alignSubE1 and alignSubU1 are passed to every point call, and
                // they also set the span of the middle runs.
                double lung_entr = alignSubE1.Length;
                double lung_usc = alignSubU1.Length;
                // determiniamo la larghezza da dare per ogni corsia
                for (int i = 0; i <= NUM_CORSIE; i++)
                {
                    // The widening rules match creaAllargamento3: 45/R, adjusted for tight single
                    // lanes or by half the total width, then reduced by RIDUZ_ALL.
                    double larghezza_corsia = 45.0 / curva.Radius; // base

                    if (curva.Radius < 40.0 && NUM_CORSIE == 1 && DIST_CARR == 0 && i == 0)
                        larghezza_corsia = 45.0 / (curva.Radius + LARG_CORSIA); // base
                    //La previsione degli allargamento è per tutto il tratto circolare

                    if (NUM_CORSIE > 1 || DIST_CARR > 0)
                    {
                        if (i == 0)
                            larghezza_corsia = 45.0 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                        else
                            larghezza_corsia = 45.0 / (curva.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                    }
                    if (RIDUZ_ALL > 0)
                    {
                        larghezza_corsia = (larghezza_corsia / 100) * (100 - RIDUZ_ALL);
                    }
                    if (larghezza_corsia < DIACURVA_MIN)
                    {
                        // Ends the method with false before the warning box. Lines from earlier
                        // passes remain drawn.
                        return false;
                    }

                    // Without a separation, the widening multiplier becomes i + NUM_CORSIE.
                    double indice_corsie = 0;
                    if (DIST_CARR == 0) // deve prendere in considerazione la corsia di intervento
                        indice_corsie = NUM_CORSIE;

                    // With a separation, boundary 0 is a plain unwidened offset line at
                    // DIST_CARR/2.
                    if (DIST_CARR > 0 && i == 0)
                    {
                        if (sens_rot == 1)
                            settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                        else
                            settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);

                        //taglio esterno gaps
                        List<Point3d> pt3dColl_ext = calcolaPuntiEsterni(alignSubE2.EndStation - tratto_infl, alignSubU2.StartStation + tratto_infl, sens_rot, LARG_CORSIA * i + DIST_CARR / 2);
                        disegnaPolilinea3d(pt3dColl_ext);
                        plineExist = true;
                    }
                    else
                    {
                        // The layer choice follows the same pattern as creaAllargamento3 and must
                        // come before this pass's drawing calls.
                        if (i == 0)
                            settaLayerCorr(INT_EDGE_LAYER_NAME);
                        else
                        {
                            if (i < NUM_CORSIE)
                            {
                                if (sens_rot == 1)
                                    settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                else
                                    settaLayerCorr(LEFT_LANE_LAYER_NAME); // corsie nei gaps
                            }
                            else
                            {
                                if (sens_rot == 1)
                                    settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                                else
                                    settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME); // ultima corsia, stabilizzazione
                            }
                        }
                        List<Point3d> pt3dColl_2 = new List<Point3d>();

                        Point3d newPt1, newPt2;
                        // The placeholders keep a "0" handle when their polyline is skipped by the
                        // length checks below, which marks that piece as missing.
                        Polyline3d myPoly1 = new Polyline3d(), myPoly2 = new Polyline3d();

                        scriveLog("ENTRATA", true);

                        //Tratto in ENTRATA

                        pt3dColl = new List<Point3d>();

                        // cominciamo a posare pure la parte allargata
                        pt3dColl_2 = calcolaPuntiAllargamento(alignSubE2.EndStation - tratto_infl, tratto_infl, 0, 1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        // The middle run covers alignSubE1 from its start over its whole length.
                        pt3dColl_2 = calcolaPuntiAllargamento(alignSubE1.StartStation, lung_entr, tratto_infl, 1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        // The last entry run reaches into the arc, and its final point is taken
                        // next as the arc's start.
                        pt3dColl_2 = calcolaPuntiAllargamento(curva.StartStation, tratto_infl, lung_entr + tratto_infl, 1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        //prima polyline dell'allargamento
                        newPt1 = pt3dColl_2[pt3dColl_2.Count - 1];
                        // An entry stretch shorter than 15 is not drawn. myPoly1 then stays the
                        // placeholder, the arc is joined only to the exit side, and the warning is
                        // raised.
                        if (alignSubE1.Length >= 15.0)
                        {
                            myPoly1 = disegnaPolilinea3d(pt3dColl);
                        }
                        scriveLog("USCITA", true);


                        #region USCITA
                        //Tratto in USCITA

                        //tratto dopo l'allargamento entrata
                        pt3dColl = new List<Point3d>();
                        // The exit runs count the third argument down: lung_usc + 2·tratto_infl,
                        // then lung_usc + tratto_infl, then tratto_infl. With 60 and 7.5 that
                        // gives 75, 67.5 and 7.5.
                        pt3dColl_2 = calcolaPuntiAllargamento(curva.EndStation - tratto_infl, tratto_infl, lung_usc + tratto_infl * 2, -1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                        pt3dColl.AddRange(pt3dColl_2);
                        //ultimo punto primo tratto
                        newPt2 = pt3dColl_2[0];

                        //tratto in uscita dopo l'allargamento in uscita
                        pt3dColl_2 = calcolaPuntiAllargamento(alignSubU1.StartStation, lung_usc, lung_usc + tratto_infl, -1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                        pt3dColl.AddRange(pt3dColl_2);

                        pt3dColl_2 = calcolaPuntiAllargamento(alignSubU2.StartStation, tratto_infl, tratto_infl, -1, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                        pt3dColl.AddRange(pt3dColl_2);
                        //seconda polyline dell'allargamento
                        if (alignSubU1.Length >= 15.0)
                        {
                            myPoly2 = disegnaPolilinea3d(pt3dColl);
                        }

                        #endregion

                        //riempimento del raccordo ad arco
                        var centroCurva = calcolaOffset(curva.StartStation + curva.Length / 2, sens_rot, larghezza_corsia * (i + indice_corsie), DIST_CARR / 2 + LARG_CORSIA * i);
                        var archetto = disegnaArco(newPt1, centroCurva, newPt2);

                        // In this loop myPoly1 is the entry and myPoly2 the exit, so the entry is
                        // the base whenever it exists.
                        if (myPoly1.Handle.ToString() != "0" && myPoly2.Handle.ToString() != "0")
                        {
                            uniscePolilinee(myPoly1, new Entity[] { archetto, myPoly2 });

                        }
                        else if (myPoly1.Handle.ToString() != "0")
                        {
                            uniscePolilinee(myPoly1, new Entity[] { archetto });
                        }
                        else if (myPoly2.Handle.ToString() != "0")
                        {
                            uniscePolilinee2(archetto, new Entity[] { myPoly2 });
                        }


                        // Any piece skipped by the length checks raises the warning.
                        if (myPoly1.Handle.ToString() == "0" || myPoly2.Handle.ToString() == "0")
                        {
                            warningError = true;
                        }
                        plineExist = true;

                    }
                }
                //taglio esterno gaps
                for (int i = 0; i <= NUM_CORSIE; i++)
                {
                    // Per-pass catch for AutoCAD runtime exceptions only; other exceptions reach
                    // the outer catch.
                    try
                    {
                        //taglio dei gaps
                        List<Point3d> pt3dColl_ext = new List<Point3d>();

                        // Mirrored side: boundaries below NUM_CORSIE get negated widening, and the
                        // last boundary gets only a straight offset.
                        if (i < NUM_CORSIE) // è il taglio dal lato interno e dei gaps
                        {
                            // Every boundary uses the radius plus half the total width, with the
                            // same reduction and minimum check as the first loop.
                            double larghezza_corsia = 45.0 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2); // base
                            if (RIDUZ_ALL > 0)
                            {
                                larghezza_corsia = (larghezza_corsia / 100) * (100 - RIDUZ_ALL);
                            }
                            if (larghezza_corsia < DIACURVA_MIN)
                            {
                                return false;
                            }

                            // Without a separation, boundary 0 is skipped here, because the first
                            // loop already drew it.
                            if (i > 0 || DIST_CARR > 0)
                            {
                                if (i == 0)
                                {
                                    if (sens_rot == 1)
                                        settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                                    else
                                        settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                                }
                                else
                                {
                                    if (sens_rot == 1)
                                        settaLayerCorr(LEFT_LANE_LAYER_NAME);
                                    else
                                        settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                }

                                List<Point3d> pt3dColl_2 = new List<Point3d>();

                                Point3d newPt1, newPt2;
                                Polyline3d myPoly1 = new Polyline3d(), myPoly2 = new Polyline3d();


                                #region ENTRATA
                                //Tratto in ENTRATA

                                pt3dColl = new List<Point3d>();

                                // The entry runs have the same structure and third arguments as in
                                // the first loop, with the widening negated, scaled by NUM_CORSIE
                                // - i and placed on the -sens_rot side.
                                pt3dColl_2 = calcolaPuntiAllargamento(alignSubE2.EndStation - tratto_infl, tratto_infl, 0, 1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                                pt3dColl.AddRange(pt3dColl_2);

                                pt3dColl_2 = calcolaPuntiAllargamento(alignSubE1.StartStation, lung_entr, tratto_infl, 1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                                pt3dColl.AddRange(pt3dColl_2);

                                pt3dColl_2 = calcolaPuntiAllargamento(curva.StartStation, tratto_infl, lung_entr + tratto_infl, 1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_entr, allarg_entrata_x);
                                pt3dColl.AddRange(pt3dColl_2);
                                //prima polyline dell'allargamento
                                newPt1 = pt3dColl_2[pt3dColl_2.Count - 1];

                                // Unlike this method's first loop, the entry polyline goes to
                                // myPoly2 here, and it is drawn only when alignSubE1 is at least
                                // 15 long.
                                if (alignSubE1.Length >= 15.0)
                                {
                                    myPoly2 = disegnaPolilinea3d(pt3dColl);
                                }
                                #endregion

                                #region USCITA
                                //Tratto di USCITA
                                pt3dColl = new List<Point3d>();
                                // The exit runs mirror the first loop with the negated widening;
                                // their first point is the arc's end.
                                pt3dColl_2 = calcolaPuntiAllargamento(curva.EndStation - tratto_infl, tratto_infl, lung_usc + tratto_infl * 2, -1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                                pt3dColl.AddRange(pt3dColl_2);
                                //punto iniziale;
                                newPt2 = pt3dColl_2[0];

                                pt3dColl_2 = calcolaPuntiAllargamento(alignSubU1.StartStation, lung_usc, lung_usc + tratto_infl, -1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                                pt3dColl.AddRange(pt3dColl_2);

                                pt3dColl_2 = calcolaPuntiAllargamento(alignSubU2.StartStation, tratto_infl, tratto_infl, -1, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i, lung_usc, allarg_uscita_x);
                                pt3dColl.AddRange(pt3dColl_2);

                                //seconda polyline dell'allargamento
                                if (alignSubU1.Length >= 15.0)
                                {
                                    myPoly1 = disegnaPolilinea3d(pt3dColl);
                                }
                                #endregion

                                //riempimento del raccordo ad arco
                                var centroCurva = calcolaOffset(curva.StartStation + curva.Length / 2, -sens_rot, (-1) * larghezza_corsia * (NUM_CORSIE - i), DIST_CARR / 2 + LARG_CORSIA * i);
                                var archetto = disegnaArco(newPt1, centroCurva, newPt2);
                                // The joining rules use myPoly2 as the entry base to match the
                                // assignment in this loop.
                                if (myPoly2.Handle.ToString() != "0" && myPoly1.Handle.ToString() != "0")
                                {
                                    uniscePolilinee(myPoly2, new Entity[] { archetto, myPoly1 });

                                }
                                else if (myPoly2.Handle.ToString() != "0")
                                {
                                    uniscePolilinee(myPoly2, new Entity[] { archetto });
                                }
                                else if (myPoly1.Handle.ToString() != "0")
                                {
                                    uniscePolilinee2(archetto, new Entity[] { myPoly1 });
                                }

                                // A missing entry or exit piece flags the final warning.
                                if (myPoly1.Handle.ToString() == "0" || myPoly2.Handle.ToString() == "0")
                                {
                                    warningError = true;
                                }


                                plineExist = true;
                            }
                        }
                        else // non è una corsia ma ultimo taglio per stabilizzazione
                        {
                            // The exterior layer is opposite to the first loop's last boundary.
                            if (sens_rot == 1)
                                settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                            else
                                settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);

                            // A straight exterior offset of LARG_CORSIA·NUM_CORSIE + DIST_CARR/2
                            // on the -sens_rot side, spanning the transition-start to
                            // transition-end stations.
                            pt3dColl_ext = calcolaPuntiEsterni(alignSubE2.EndStation - tratto_infl, alignSubU2.StartStation + tratto_infl, -sens_rot, LARG_CORSIA * i + DIST_CARR / 2);
                            disegnaPolilinea3d(pt3dColl_ext);
                            plineExist = true;
                        }
                    }
                    catch (Autodesk.AutoCAD.Runtime.Exception er)
                    {
                        // Logs the failure with a line feed and continues with the next boundary.
                        m_Editor.WriteMessage("Errore creazione polilinea esterna (" + er.Message + ")" + Convert.ToChar(10));
                    }
                }
            }
            catch (System.SystemException ex)
            {
                // Reports any other SystemException; passes not yet run are skipped.
                m_Editor.WriteMessage("Errore disegno allargamento (" + ex.Message + ")" + Convert.ToChar(10));
            }

            // Shown once if any boundary lacks an entry or exit polyline, including pieces skipped
            // because a stretch was under 15.
            if (warningError)
                MessageBox.Show("Lunghezza transizione non sufficiente per disegno completo allargamento");

            // True when anything was drawn, even if some boundaries are incomplete.
            return plineExist;
        }
    }
}
