/*
 * Draws offset road lines around one circular curve of an alignment, one 3D polyline per edge or
 * lane divider, on both sides of the alignment. Both creaAllargamento variants make two passes
 * over corsie = 0..NUM_CORSIE. The first pass works on the side given by sensoR. The second
 * mirrors it with -sensoR and a negated delta shift. For each line they set the current layer,
 * compute point lists for an entrance stretch and an exit stretch, draw both, bridge them with an
 * arc across the curve and hand the pieces to uniscePolilinee to join them; creaCorsiaInterna
 * separately offsets an existing 3D polyline by one lane width in plan.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Exception = Autodesk.AutoCAD.Runtime.Exception;
using Entity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace GarvaVex2024;

public partial class GarvaVex2024Class : IExtensionApplication
{
    /// <summary>
    /// Returns true once at least one line has been drawn. It returns false right away when some
    /// pass's delta drops below DIACURVA_MIN, and lines drawn up to then stay in the drawing. The
    /// entrance covers the last inc of alignSubE2 plus the first inc of the curve. The exit covers
    /// the last inc of the curve plus the first inc of alignSubU2, so each side spans 2·inc, held
    /// in MenoInc and TerzaPte.
    /// </summary>
    public bool creaAllargamento3(AlignmentSubEntity alignSubE2, AlignmentSubEntityArc curva,
        AlignmentSubEntity alignSubU2)
    {
        {
            bool trovato = false;
            // Set when a pass ends up with its entrance or exit polyline missing. It is checked
            // only after both loops, so the message box appears at most once per call.
            bool probLungh = false;
            List<Point3d> listaPunti = new List<Point3d>();
            try
            {
                {
                    // Length of each stretch taken next to the curve. A curve of length 10 gives
                    // inc = 5, so MenoInc = TerzaPte = 10.
                    double inc = DIM_TRATTOINIZIO;
                    if (curva.Length < 15d)
                        inc = curva.Length / 2D;
                    // sensoR is +1 for a clockwise curve and -1 otherwise. The exact comparisons
                    // with 1 below hold because it only ever holds these two literals.
                    double sensoR = 1D;

                    if (curva.Clockwise == false)
                        sensoR = -1.0D;

                    double TerzaPte = inc * 2D;
                    double MenoInc = inc * 2D;
                    // Runs NUM_CORSIE + 1 times. As the layer choice below shows, corsie 0 is the
                    // inner edge, 1..NUM_CORSIE-1 are lane dividers and NUM_CORSIE is the outer
                    // edge, so NUM_CORSIE = 2 draws three lines.
                    for (int corsie = 0; corsie <= NUM_CORSIE; corsie++)
                    {
                        // Default delta is 45 / Radius, so Radius 100 gives 0.45. The branches
                        // below replace it with a radius shifted by lane or road widths.
                        double delta = 45 / curva.Radius;
                        // Single lane with no gap: only the inner edge uses Radius + LARG_CORSIA,
                        // so Radius 30 with LARG_CORSIA 3.5 gives 45 / 33.5 ≈ 1.343 instead of
                        // 1.5. The & and | here evaluate both bool operands, giving the same
                        // result as && and ||.
                        if (curva.Radius < 40 & NUM_CORSIE == 1 & DIST_CARR == 0)
                        {
                            if (corsie == 0)
                                delta = 45 / (curva.Radius + LARG_CORSIA);
                        }

                        // With several lanes or a gap, the radius moves by half the total width.
                        // With NUM_CORSIE 2, LARG_CORSIA 3.5, DIST_CARR 0 and Radius 100, corsie 0
                        // gets 45 / 103.5 ≈ 0.435 and every other pass gets 45 / 96.5 ≈ 0.466.
                        if (NUM_CORSIE > 1 | DIST_CARR > 0)
                        {
                            if (corsie == 0)
                                delta = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2D);
                            else
                                delta = 45 / (curva.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2D);
                        }

                        // RIDUZ_ALL works as a percentage cut: RIDUZ_ALL 20 keeps 80 %, so 0.45
                        // becomes 0.36.
                        if (RIDUZ_ALL > 0)
                            delta = delta / 100 * (100 - RIDUZ_ALL);
                        // Returning here skips the probLungh message and leaves lines from earlier
                        // passes in place.
                        if (delta < DIACURVA_MIN)
                            return false;

                        // n is added to corsie to scale delta. With DIST_CARR 0 and NUM_CORSIE 2
                        // the passes shift by delta·2, delta·3 and delta·4; with a gap n stays 0
                        // and the shift is delta·corsie.
                        double n = 0;

                        // se la distanza fra i bordi è 0, n = numero corsie
                        if (DIST_CARR == 0)
                            n = NUM_CORSIE;
                        // With a gap, the inner edge gets no delta shift. calcolaPuntiEsterni
                        // receives only the fixed distance DIST_CARR / 2 and runs from inc before
                        // the end of alignSubE2 to inc after the start of alignSubU2, drawn as one
                        // polyline with no arc or join.
                        if (DIST_CARR > 0 && corsie == 0)
                        {
                            if (sensoR == 1)
                                settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                            else
                                settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                            List<Point3d> listaEsterni = calcolaPuntiEsterni(alignSubE2.EndStation - inc, alignSubU2.StartStation + inc,
                                sensoR, DIST_CARR / 2D);
                            Polyline3d polIntEsterno = disegnaPolilinea3d(listaEsterni);
                            trovato = true;
                        }
                        else
                        {
                            // The inner edge uses one layer whatever the side, while dividers and
                            // the outer edge take a RIGHT or LEFT layer from sensoR.
                            // settaLayerCorr runs before any geometry of this pass is drawn.
                            if (corsie == 0)
                                settaLayerCorr(INT_EDGE_LAYER_NAME);
                            else if (corsie < NUM_CORSIE)
                            {
                                if (sensoR == 1)
                                    settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                else
                                    settaLayerCorr(LEFT_LANE_LAYER_NAME);
                            }
                            else if (sensoR == 1)
                                settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                            else
                                settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                            List<Point3d> listaPunti2 = new List<Point3d>();
                            // pt1 and pt2 hold the two ends the arc must bridge. polMID and polFIN
                            // start as new Polyline3d objects that are not in any database, so
                            // their handle prints as "0". The checks at the end of the pass rely
                            // on that value to tell whether a polyline was drawn.
                            Point3d pt1 = new Point3d();
                            Point3d pt2 = new Point3d();
                            Polyline3d polMID = new Polyline3d();
                            Polyline3d polFIN = new Polyline3d();

                            scriveLog("ENTRATA", true);

                            // Reset per pass so the entrance polyline holds only this pass's
                            // points. The two entrance pieces each have length inc, start offsets
                            // 0 and inc within MenoInc, direction 1 and lateral distance DIST_CARR
                            // / 2 + LARG_CORSIA·corsie (0, 3.5 and 7 for the example above). pt1
                            // is the last point of the piece on the curve; an empty piece makes
                            // that index throw ArgumentOutOfRangeException, which the outer catch
                            // turns into the end of the whole call.
                            listaPunti = new List<Point3d>();

                            // parte in ENTRATA
                            listaPunti2 = calcolaPuntiAllargamento2(alignSubE2.EndStation - inc, inc, 0, 1, sensoR,
                                delta * (corsie + n),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, MenoInc);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);

                            // parte in CLOTOIDE ENTRATA
                            listaPunti2 = calcolaPuntiAllargamento3(curva.StartStation, inc, inc, 1,
                                sensoR,
                                delta * (corsie + n),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, MenoInc);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);

                            // qui devo calcolare i punti del primo arco
                            pt1
                                = listaPunti2[listaPunti2.Count - 1];

                            // crea polilinea principale del layer corrente
                            polMID = disegnaPolilinea3d(listaPunti);

                            // allargamento in USCITA
                            scriveLog("USCITA", true);
                            // The exit runs with direction -1 and start offsets TerzaPte = 2·inc
                            // and then inc, so the offsets count down from the curve toward
                            // alignSubU2. pt2 is the first point of the curve piece, the one the
                            // arc joins to pt1.
                            listaPunti = new List<Point3d>();
                            // USCITA CLOTOIDE
                            listaPunti2 = calcolaPuntiAllargamento3(curva.EndStation - inc, inc, TerzaPte, -1,
                                sensoR,
                                delta * (corsie + n),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, TerzaPte);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            // qui devo calcolare i punti del secondo arco
                            pt2
                                = listaPunti2[0];

                            // USCITA
                            listaPunti2 = calcolaPuntiAllargamento2(alignSubU2.StartStation, inc, inc, -1, sensoR,
                                delta * (corsie + n),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, TerzaPte);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            // crea polilinea principale del layer corrente
                            polFIN = disegnaPolilinea3d(listaPunti);

                            // disegna arco fra i punti pt1 e pt2
                            // usiamo il raggio di curvatura
                            var curveCenter = calcolaOffset(curva.StartStation + curva.Length / 2, sensoR,
                                delta * (corsie + n), DIST_CARR / 2D + LARG_CORSIA * corsie);

                            // The arc's middle argument is the point calcolaOffset gives at the
                            // curve's mid-station, with the same side, shift and lateral distance
                            // as the polylines. A curve starting at station 200 with length 80 is
                            // sampled at 240.
                            var arco =
                                disegnaArco(pt1,
                                    curveCenter,
                                    pt2);
                            // The join depends on which polylines exist. With both, the arc and
                            // then polFIN are joined onto polMID. With only polMID, it takes the
                            // arc. With only polFIN, it is joined onto the arc through
                            // uniscePolilinee2. With neither, the arc stays on its own.
                            if (polFIN.Handle.ToString() != "0" && polMID.Handle.ToString() != "0")
                                uniscePolilinee(polMID,
                                    new Entity[] { arco, polFIN });

                            else if (polMID.Handle.ToString() != "0")
                                uniscePolilinee(polMID, new Entity[] { arco });
                            else if (polFIN.Handle.ToString() != "0")
                                uniscePolilinee2(arco, new Entity[] { polFIN });
                            // Either missing half marks the stretch as too short for a complete
                            // drawing, reported once after the loops.
                            if (polFIN.Handle.ToString() == "0" | polMID.Handle.ToString() == "0")
                                probLungh = true;
                            trovato = true;
                        }
                    }


                    // The second loop draws the lines on the other side. sensoR and delta are
                    // negated, and the shift grows toward the inner lines as NUM_CORSIE - corsie,
                    // so NUM_CORSIE 2 gives −delta·2 for corsie 0 and −delta·1 for corsie 1.
                    // corsie == NUM_CORSIE draws an unshifted outer edge.
                    for (int corsie = 0; corsie <= NUM_CORSIE; corsie++)
                    {
                        // Each pass has its own try, so a failure logged for one line lets the
                        // next pass run. Only the Autodesk Runtime Exception named by the alias is
                        // caught here; other exceptions reach the outer catch.
                        try
                        {
                            List<Point3d> listaPunTEste = new List<Point3d>();
                            if (corsie < NUM_CORSIE)
                            {
                                // Unlike the first loop, every pass here uses the radius increased
                                // by half the total width, 45 / 103.5 ≈ 0.435 in the example
                                // above, whatever corsie is.
                                double delta = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
                                if (RIDUZ_ALL > 0)
                                {
                                    delta = delta / 100 * (100 - RIDUZ_ALL);
                                }

                                // Same early exit as in the first loop, so the lines already drawn
                                // on the sensoR side remain.
                                if (delta < DIACURVA_MIN)
                                {
                                    return false;
                                }

                                // With no gap, corsie 0 draws nothing here, since the first loop
                                // already drew that edge on INT_EDGE_LAYER_NAME. With a gap, this
                                // side's inner edge is drawn with the shift −delta·NUM_CORSIE at
                                // distance DIST_CARR / 2.
                                if (corsie > 0 || DIST_CARR > 0)
                                {
                                    if (corsie == 0)
                                    {
                                        // Side layers swap compared with the first loop: sensoR 1
                                        // now picks the LEFT layers.
                                        if (sensoR == 1)
                                            settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                                        else
                                            settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                                    }
                                    else
                                    {
                                        if (sensoR == 1)
                                            settaLayerCorr(LEFT_LANE_LAYER_NAME);
                                        else
                                            settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                                    }

                                    List<Point3d> listaPunti2 = new List<Point3d>();
                                    Point3d pt1 = new Point3d();
                                    Point3d pt2 = new Point3d();
                                    Polyline3d polMID = new Polyline3d();
                                    Polyline3d polFIN = new Polyline3d();
                                    // Same entrance pieces, exit pieces and arc as the first loop,
                                    // with -sensoR and -delta·(NUM_CORSIE - corsie) passed
                                    // everywhere, calcolaOffset included, so arc and polylines
                                    // land on the same side.
                                    listaPunti = new List<Point3d>();
                                    // parte in ENTRATA
                                    listaPunti2 = calcolaPuntiAllargamento2(alignSubE2.EndStation - inc, inc, 0, 1,
                                        -sensoR,
                                        -delta * (NUM_CORSIE - corsie),
                                        DIST_CARR / 2D + LARG_CORSIA * corsie, MenoInc);
                                    // aggiunge i punti alla lista
                                    listaPunti.AddRange(listaPunti2);

                                    // parte in CLOTOIDE ENTRATA
                                    listaPunti2 = calcolaPuntiAllargamento3(curva.StartStation, inc,
                                        inc, 1,
                                        -sensoR,
                                        -delta * (NUM_CORSIE - corsie),
                                        DIST_CARR / 2D + LARG_CORSIA * corsie, MenoInc);
                                    // aggiunge i punti alla lista
                                    listaPunti.AddRange(listaPunti2);
                                    // qui devo calcolare i punti del primo arco
                                    pt1
                                        = listaPunti2[listaPunti2.Count - 1];
                                    // crea polilinea principale del layer corrente
                                    polMID = disegnaPolilinea3d(listaPunti);


                                    // allargamento in USCITA
                                    listaPunti = new List<Point3d>();
                                    // USCITA CLOTOIDE
                                    listaPunti2 = calcolaPuntiAllargamento3(curva.EndStation - inc,
                                        inc,
                                        TerzaPte, -1,
                                        -sensoR,
                                        -delta * (NUM_CORSIE - corsie),
                                        DIST_CARR / 2D + LARG_CORSIA * corsie, TerzaPte);
                                    // aggiunge i punti alla lista
                                    listaPunti.AddRange(listaPunti2);
                                    // qui devo calcolare i punti del secondo arco
                                    pt2
                                        = listaPunti2[0];

                                    // USCITA
                                    listaPunti2 = calcolaPuntiAllargamento2(alignSubU2.StartStation,
                                        inc, inc, -1, -sensoR,
                                        -delta * (NUM_CORSIE - corsie),
                                        DIST_CARR / 2D + LARG_CORSIA * corsie, TerzaPte);
                                    // aggiunge i punti alla lista
                                    listaPunti.AddRange(listaPunti2);
                                    // crea polilinea principale del layer corrente
                                    polFIN = disegnaPolilinea3d(listaPunti);
                                    // disegna arco fra i punti pt1 e pt2

                                    // usiamo il raggio di curvatura
                                    var curveCenter2 = calcolaOffset(curva.StartStation + curva.Length / 2,
                                        -sensoR,
                                        -delta * (NUM_CORSIE - corsie), DIST_CARR / 2D + LARG_CORSIA * corsie);
                                    var arco2 =
                                        disegnaArco(pt1, curveCenter2, pt2);

                                    // Same join rules and probLungh flag as in the first loop.
                                    if (polFIN.Handle.ToString() != "0" && polMID.Handle.ToString() != "0")
                                        uniscePolilinee(polMID,
                                            new Entity[] { arco2, polFIN });
                                    else if (polMID.Handle.ToString() != "0")
                                        uniscePolilinee(polMID, new Entity[] { arco2 });
                                    else if (polFIN.Handle.ToString() != "0")
                                        uniscePolilinee2(arco2, new Entity[] { polFIN });


                                    if (polFIN.Handle.ToString() == "0" | polMID.Handle.ToString() == "0")
                                        probLungh = true;
                                    trovato = true;
                                }
                            }
                            else
                            {
                                if (sensoR == 1)
                                    settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                                else
                                    settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                                // The outer edge on this side takes no shift. calcolaPuntiEsterni
                                // gets -sensoR and LARG_CORSIA·NUM_CORSIE + DIST_CARR / 2, which
                                // is 2·3.5 + 0 = 7 in the example.
                                listaPunTEste = calcolaPuntiEsterni(
                                    alignSubE2.EndStation - inc,
                                    alignSubU2.StartStation + inc,
                                    -sensoR, LARG_CORSIA * corsie + DIST_CARR / 2);
                                var polCiglio = disegnaPolilinea3d(listaPunTEste);

                                trovato = true;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Convert.ToChar(10) is a line feed that ends the message line.
                            m_Editor.WriteMessage("Errore creazione polilinea esterna (" +
                                                  ex.Message + ")" + Convert.ToChar(10));
                        }
                    }
                }
            }
            catch (SystemException es)
            {
                // Catches SystemException, such as the ArgumentOutOfRangeException from an empty
                // point list. trovato keeps what was set before the throw, so the method can still
                // return true.
                m_Editor.WriteMessage("Errore disegno allargamento (" + es.Message + ")" + Convert.ToChar(10));
            }

            if (probLungh == true)
                System.Windows.Forms.MessageBox.Show(
                    "Lunghezza transizione non sufficiente per disegno completo allargamento");
            // True when at least one line was drawn, even if probLungh was raised.
            return trovato;
        }
    }

    /// <summary>
    /// Same two-loop scheme as creaAllargamento3, but each side has three pieces. The entrance
    /// takes the last inc of alignSubE2, all of alignSubE1 and the first inc of the curve. The exit
    /// mirrors it with the last inc of the curve, all of alignSubU1 and the first inc of
    /// alignSubU2. Every piece goes through calcolaPuntiAllargamento with its length, a running
    /// start offset, the middle piece length and the side's total length.
    /// </summary>
    public bool creaAllargamento(AlignmentSubEntity alignSubE1, AlignmentSubEntity alignSubE2,
        AlignmentSubEntityArc curva,
        AlignmentSubEntity alignSubU1, AlignmentSubEntity alignSubU2)
    {
        bool trovato = false;

        // avvisa l'utente che probabilmente c'è un problema di lunghezza sul rettifilo -o- sulla fine allargamento
        bool probLungh = false;
        List<Point3d> listaPunti = new List<Point3d>();
        try
        {
            // con l'aggiunta di alcuni metri dopo la clotoide si evita l'inflessione della corsia indotta dalla clotoide.
            // se la lunghezza della curva è inferiore a 15m il tratto diventa lunghezza di curva / 2

            var inc = DIM_TRATTOINIZIO;

            if (curva.Length < 15d)
                inc = curva.Length / 2;

            double sensoR = 1;

            if (curva.Clockwise == false)
                sensoR = -1;

            // laN and laU are the total lengths each side's pieces add up to. alignSubE1 of length
            // 60 with inc 5 gives laN = 70, made of pieces 5, 60 and 5; medieN and medieU are the
            // middle piece lengths.
            double laN = alignSubE1.Length + inc * 2;
            double laU = alignSubU1.Length + inc * 2;
            double medieN = alignSubE1.Length;
            double medieU = alignSubU1.Length;


            // First pass on the sensoR side, with the same delta rules, layers and early return as
            // creaAllargamento3.
            for (var corsie = 0; corsie <= NUM_CORSIE; corsie++)
            {
                var delta = 45 / curva.Radius;
                if (curva.Radius < 40 & NUM_CORSIE == 1 & DIST_CARR == 0)
                {
                    if (corsie == 0)
                        delta = 45 / (curva.Radius + LARG_CORSIA);
                }

                // The else pairs with the inner if (corsie == 0), so the whole if/else runs only
                // when NUM_CORSIE > 1 or DIST_CARR > 0.
                if (NUM_CORSIE > 1 | DIST_CARR > 0)
                    if (corsie == 0)
                        delta = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2d);
                    else
                        delta = 45 / (curva.Radius - (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2d);

                if (RIDUZ_ALL > 0)
                    delta = delta / 100d * (100 - RIDUZ_ALL);
                if (delta < DIACURVA_MIN)
                    return false;

                double n = 0;

                // se la distanza fra i bordi è 0, n = numero corsie
                if (DIST_CARR == 0)
                    n = NUM_CORSIE;
                if (DIST_CARR > 0 && corsie == 0)
                {
                    if (sensoR == 1)
                        settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                    else
                        settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                    var listaEsterni = calcolaPuntiEsterni(alignSubE2.EndStation - inc, alignSubU2.StartStation + inc,
                        sensoR, DIST_CARR / 2D);
                    var polIntEsterno = disegnaPolilinea3d(listaEsterni);
                    trovato = true;
                }
                else
                {
                    if (corsie == 0)
                        settaLayerCorr(INT_EDGE_LAYER_NAME);
                    else if (corsie < NUM_CORSIE)
                    {
                        if (sensoR == 1)
                            settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                        else
                            settaLayerCorr(LEFT_LANE_LAYER_NAME);
                    }
                    else if (sensoR == 1)
                        settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                    else
                        settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);

                    var listaPunti2 = new List<Point3d>();
                    var pt1 = new Point3d();
                    var pt2 = new Point3d();
                    var polMID = new Polyline3d();
                    var polFIN = new Polyline3d();

                    scriveLog("ENTRATA", true);

                    // Start offsets 0, inc and medieN + inc are the running sums of the piece
                    // lengths inc, medieN and inc, ending at laN. With inc 5 and medieN 60 the
                    // pieces cover 0–5, 5–65 and 65–70.
                    listaPunti = new List<Point3d>();

                    // parte in ENTRATA
                    listaPunti2 = calcolaPuntiAllargamento(alignSubE2.EndStation - inc, inc, 0, 1, sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieN, laN);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);

                    // parte in CLOTOIDE ENTRATA
                    listaPunti2 = calcolaPuntiAllargamento(alignSubE1.StartStation, medieN, inc, 1,
                        sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieN, laN);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);
                    // pt1 comes from this third piece, the one on the curve. polMID is drawn only
                    // when alignSubE1 is at least 15 long; at 12 it keeps its "0" handle, the arc
                    // goes only with polFIN and probLungh is raised.
                    listaPunti2 = calcolaPuntiAllargamento(curva.StartStation, inc, medieN + inc, 1,
                        sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieN, laN);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);
                    // qui devo calcolare i punti del primo arco
                    pt1
                        = listaPunti2[listaPunti2.Count - 1];
                    // crea polilinea principale del layer corrente
                    if (alignSubE1.Length >= 15)
                        polMID = disegnaPolilinea3d(listaPunti);

                    // allargamento in USCITA
                    scriveLog("USCITA", true);
                    // Exit pieces, in call order, are the last inc of the curve (offset medieU +
                    // 2·inc = laU), all of alignSubU1 (offset medieU + inc) and the first inc of
                    // alignSubU2 (offset inc). They count down with direction -1, and pt2 is the
                    // first point of the curve piece.
                    listaPunti = new List<Point3d>();
                    // USCITA CLOTOIDE
                    listaPunti2 = calcolaPuntiAllargamento(curva.EndStation - inc, inc, medieU + inc * 2, -1,
                        sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);
                    // qui devo calcolare i punti del secondo arco
                    pt2
                        = listaPunti2[0];
                    listaPunti2 = calcolaPuntiAllargamento(alignSubU1.StartStation, medieU, medieU + inc, -1,
                        sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);
                    // polFIN is drawn only when alignSubU1 is at least 15 long, mirroring the rule
                    // for polMID.
                    listaPunti2 = calcolaPuntiAllargamento(alignSubU2.StartStation, inc, inc, -1, sensoR,
                        delta * (corsie + n),
                        DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                    // aggiunge i punti alla lista
                    listaPunti.AddRange(listaPunti2);
                    // crea polilinea principale del layer corrente
                    if (alignSubU1.Length >= 15)
                        polFIN = disegnaPolilinea3d(listaPunti);
                    // disegna arco fra i punti pt1 e pt2

                    // usiamo il raggio di curvatura
                    var curveCenter = calcolaOffset(curva.StartStation + curva.Length / 2, sensoR,
                        delta * (corsie + n), DIST_CARR / 2D + LARG_CORSIA * corsie);

                    var arco =
                        disegnaArco(pt1,
                            curveCenter,
                            pt2);


                    if (polFIN.Handle.ToString() != "0" && polMID.Handle.ToString() != "0")
                        uniscePolilinee(polMID,
                            new Entity[] { arco, polFIN });

                    else if (polMID.Handle.ToString() != "0")
                        uniscePolilinee(polMID, new Entity[] { arco });
                    else if (polFIN.Handle.ToString() != "0")
                        uniscePolilinee2(arco, new Entity[] { polFIN });
                    // Because of the 15 length rule, probLungh here also flags a short alignSubE1
                    // or alignSubU1, not only an empty result from disegnaPolilinea3d.
                    if (polFIN.Handle.ToString() == "0" | polMID.Handle.ToString() == "0")
                        probLungh = true;
                    trovato = true;
                }
            }

            // Second pass on the -sensoR side. The for body is the single try/catch statement, so
            // each pass still catches its own failure even without braces.
            for (var corsie = 0; corsie <= NUM_CORSIE; corsie++)
                try
                {
                    var listaPunTEste = new List<Point3d>();
                    if (corsie < NUM_CORSIE)
                    {
                        var delta = 45 / (curva.Radius + (LARG_CORSIA * NUM_CORSIE + DIST_CARR) / 2);
                        if (RIDUZ_ALL > 0)
                        {
                            delta = delta / 100d * (100 - RIDUZ_ALL);
                        }

                        if (delta < DIACURVA_MIN)
                        {
                            return false;
                        }

                        if (corsie > 0 || DIST_CARR > 0)
                        {
                            if (corsie == 0)
                            {
                                if (sensoR == 1)
                                    settaLayerCorr(INT_LEFT_EDGE_LAYER_NAME);
                                else
                                    settaLayerCorr(INT_RIGHT_EDGE_LAYER_NAME);
                            }
                            else
                            {
                                if (sensoR == 1)
                                    settaLayerCorr(LEFT_LANE_LAYER_NAME);
                                else
                                    settaLayerCorr(RIGHT_LANE_LAYER_NAME);
                            }

                            var listaPunti2 = new List<Point3d>();
                            var pt1 = new Point3d();
                            var pt2 = new Point3d();
                            var polMID = new Polyline3d();
                            var polFIN = new Polyline3d();
                            // Mirrors the first pass's three-piece layout with -sensoR and
                            // -delta·(NUM_CORSIE - corsie), keeping the same 15 length rules for
                            // polMID and polFIN.
                            listaPunti = new List<Point3d>();
                            // parte in ENTRATA
                            listaPunti2 = calcolaPuntiAllargamento(alignSubE2.EndStation - inc, inc, 0, 1,
                                -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2d + LARG_CORSIA * corsie, medieN, laN);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);

                            // parte in CLOTOIDE ENTRATA
                            listaPunti2 = calcolaPuntiAllargamento(alignSubE1.StartStation, medieN, inc,
                                1, -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, medieN, laN);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            listaPunti2 = calcolaPuntiAllargamento(curva.StartStation, inc,
                                medieN + inc, 1,
                                -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, medieN, laN);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            // qui devo calcolare i punti del primo arco
                            pt1
                                = listaPunti2[listaPunti2.Count - 1];
                            // crea polilinea principale del layer corrente
                            if (alignSubE1.Length >= 15)
                                polMID = disegnaPolilinea3d(listaPunti);


                            // allargamento in USCITA
                            listaPunti = new List<Point3d>();
                            // USCITA CLOTOIDE
                            listaPunti2 = calcolaPuntiAllargamento(curva.EndStation - inc, inc,
                                medieU + inc * 2, -1,
                                -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            // qui devo calcolare i punti del secondo arco
                            pt2
                                = listaPunti2[0];
                            listaPunti2 = calcolaPuntiAllargamento(alignSubU1.StartStation, medieU, medieU + inc,
                                -1, -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            listaPunti2 = calcolaPuntiAllargamento(alignSubU2.StartStation, inc, inc,
                                -1, -sensoR,
                                -delta * (NUM_CORSIE - corsie),
                                DIST_CARR / 2D + LARG_CORSIA * corsie, medieU, laU);
                            // aggiunge i punti alla lista
                            listaPunti.AddRange(listaPunti2);
                            // crea polilinea principale del layer corrente
                            if (alignSubU1.Length >= 15)
                                polFIN = disegnaPolilinea3d(listaPunti);

                            // usiamo il raggio di curvatura
                            var curveCenter2 = calcolaOffset(curva.StartStation + curva.Length / 2,
                                -sensoR,
                                -delta * (NUM_CORSIE - corsie), DIST_CARR / 2D + LARG_CORSIA * corsie);
                            var arco =
                                disegnaArco(pt1, curveCenter2,
                                    pt2);

                            if (polFIN.Handle.ToString() != "0" && polMID.Handle.ToString() != "0")
                                uniscePolilinee(polMID,
                                    new Entity[] { arco, polFIN });
                            else if (polMID.Handle.ToString() != "0")
                                uniscePolilinee(polMID, new Entity[] { arco });
                            else if (polFIN.Handle.ToString() != "0")
                                uniscePolilinee2(arco, new Entity[] { polFIN });


                            if (polFIN.Handle.ToString() == "0" | polMID.Handle.ToString() == "0")
                                probLungh = true;
                            trovato = true;
                        }
                    }
                    else
                    {
                        if (sensoR == 1)
                            settaLayerCorr(EST_LEFT_EDGE_LAYER_NAME);
                        else
                            settaLayerCorr(EST_RIGHT_EDGE_LAYER_NAME);
                        // Unshifted outer edge at LARG_CORSIA·NUM_CORSIE + DIST_CARR / 2 on the
                        // -sensoR side, as in creaAllargamento3.
                        listaPunTEste = calcolaPuntiEsterni(
                            alignSubE2.EndStation - inc,
                            alignSubU2.StartStation + inc,
                            -sensoR, LARG_CORSIA * corsie + DIST_CARR / 2);
                        var polCiglio = disegnaPolilinea3d(listaPunTEste);

                        trovato = true;
                    }
                }
                catch (Exception exx)
                {
                    m_Editor.WriteMessage("Errore creazione polilinea esterna (" + exx.Message +
                                          ")" + Convert.ToChar(10));
                }
        }
        catch (SystemException es)
        {
            // Catches SystemException thrown outside the per-pass try, such as an index error from
            // an empty point list in the first loop.
            m_Editor.WriteMessage("Errore disegno allargamento (" + es.Message + ")" + Convert.ToChar(10));
        }

        if (probLungh == true)
            System.Windows.Forms.MessageBox.Show(
                "Lunghezza transizione non sufficiente per disegno completo allargamento");
        return trovato;
    }

    /// <summary>
    /// Projects pAllargamento onto the XY plane, rebuilds it as a polyline through disegnaPolilinea
    /// and appends its offset by LARG_CORSIA to model space. pAllargamento itself is not changed.
    /// </summary>
    public void creaCorsiaInterna(Polyline3d pAllargamento)
    {
        try
        {
            // apre il database del disegno corrente
            var active_db
                = m_Database;
            // apre la transazione corrente
            var tm
                = m_TransactionManager;
            // Uses the caller's top transaction and neither starts nor commits one. It must run
            // inside an open transaction, and the new entities are kept only when the caller
            // commits.
            var trans
                = tm.TopTransaction;
            // Apre il blocco ModelSpace
            var blockTable
                = trans.GetObject(active_db.BlockTableId, OpenMode.ForRead) as BlockTable;
            var msblk_id
                = blockTable[
                    BlockTableRecord.ModelSpace];
            // Opened for write because the offset curves are appended to it.
            BlockTableRecord modelSpace
                = trans.GetObject(msblk_id, OpenMode.ForWrite) as BlockTableRecord;
            var listaPunti = new List<Point2d>();
            // Add each of the vertices to the list
            foreach (
                ObjectId vertId in pAllargamento
                    )
            {
                // Enumerating a Polyline3d yields the ObjectIds of its vertices. Only X and Y are
                // kept, so differences in elevation do not reach the offset.
                var vert
                    = trans.GetObject(vertId, OpenMode.ForRead) as
                        PolylineVertex3d;
                listaPunti.Add(
                    new Point2d(vert.Position.X, vert.Position.Y));
            }

            // The offset side follows the sign of LARG_CORSIA and the direction of the rebuilt
            // polyline, which keeps the vertex order of pAllargamento.
            var pl
                = disegnaPolilinea(listaPunti);
            // traslo la polilinea principale con la larghezza di una corsia
            DBObjectCollection offsetCurves = pl.GetOffsetCurves(LARG_CORSIA);
            foreach (Entity e in offsetCurves)
            {
                // AppendEntity adds each new offset curve to model space. AddNewlyCreatedDBObject
                // hands it to the transaction, so it is committed or undone along with it.
                modelSpace.AppendEntity(e);
                trans.AddNewlyCreatedDBObject(e, true);
            }
        }
        catch (SystemException ex)
        {
            m_Editor.WriteMessage(
                "Errore calcolo corsia interna (" + ex.Message + ")" + Convert.ToChar(10));
        }
    }

    /// <summary>
    /// Joins entita onto pAllargamento, then erases them, since their geometry now lives in
    /// pAllargamento. If JoinEntities throws, nothing is erased and the error is only written to
    /// the editor.
    /// </summary>
    public void uniscePolilinee(Polyline3d pAllargamento, params Entity[] entita)
    {
        try
        {
            pAllargamento.JoinEntities(entita);
            foreach (
                Entity ente in entita
                    )
            {
                // Erasing after the join keeps the drawing from holding both the joined result and
                // the separate pieces.
                ente.Erase();
                // Poichè non sono più utili
            }
        }
        catch (SystemException ex)
        {
            m_Editor.WriteMessage(
                "Errore unione polilinee (" + ex.Message + ")" + Convert.ToChar(10));
        }
    }
}
