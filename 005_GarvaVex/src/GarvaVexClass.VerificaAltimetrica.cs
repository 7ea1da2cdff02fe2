/*
 * Checks the vertical profile `m_ProfiloAlt` of alignment `m_Alignment` element by element against
 * road-class limits, and shows the results in a palette as a tree plus a list of `datiEnt`
 * records. It first sizes and shows the palette set, then reads parameters from XML and tables. It
 * then adds a summary record for the whole alignment with `pos` "-1" and walks the profile
 * entities from `FirstEntity` through `EntityAfter` until `LastEntity`. For each entity it takes
 * the design speed from the speed profile `m_ProfiloVel`, derives stopping and passing distances,
 * and appends OK/KO rows according to the mode letter `tipoCalcolo` ("C", "S" or "R"). Finally it
 * hands `m_listaDati` to `myPalette`, loads the alignment record into the grid, and applies a dark
 * or light colour scheme chosen by `m_tema`. The shared fields `myPalette`,
 * `m_PaletteSet_ProfileCheck` and `m_listaDati` are rebuilt or reused on every call, so a later
 * run replaces the results of the previous one.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.Versioning;

#nullable disable

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// `roadClass` is the key passed to every XML read and to `coefArresto`. `tipoCalcolo`
        /// selects the checks. "C" checks the average alignment grade and tangent grades only. "S"
        /// and "R" also check curve radii, vertical acceleration and sight distance; "R" adds the
        /// table-based values and the second set of limits. Nothing is returned: results end up in
        /// `m_listaDati` and the palette controls. Exceptions are shown in message boxes instead of
        /// being thrown to the caller.
        /// </summary>
        public void verificaAltimetrica(string roadClass, string tipoCalcolo)
        {
            try
            {             
                // The control inside the palette set is 1007×838, and the palette set itself is 33
                // pixels wider and 8 pixels taller (1040×846). Both pairs are also used as minimum
                // sizes, so neither can be shrunk below them.
                int larghezza = 1007;
                int altezza = 838;

                int larghezzaPaletta = 1040;
                int altezzaPaletta = 846;


                // Size and mode are written to the shared control on every call, before the check
                // below, so a second run in another mode updates the tab that is already hosted.
                myPalette.Size = new Size(larghezza, altezza);
                myPalette.MinimumSize = new Size(larghezza, altezza);
                myPalette.tipoCalcolo = tipoCalcolo;

                //apre la palette se non già aperta
                if (m_PaletteSet_ProfileCheck.Count == 0)
                {
                    // Only on the first call does the set hold no tab. The control is then added
                    // as its single tab, docking is allowed on left, right and bottom but it
                    // starts floating (`Dock` None) and unrolled, and the set size is fixed. Later
                    // calls skip all of this, so a position or size the user has changed is kept.
                    m_PaletteSet_ProfileCheck.Add("Verifica Altimetrica", myPalette);
                    m_PaletteSet_ProfileCheck.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.Left | Autodesk.AutoCAD.Windows.DockSides.Right | Autodesk.AutoCAD.Windows.DockSides.Bottom;
                    m_PaletteSet_ProfileCheck.Visible = true;
                    m_PaletteSet_ProfileCheck.Dock = Autodesk.AutoCAD.Windows.DockSides.None;
                    m_PaletteSet_ProfileCheck.RolledUp = false;
                    m_PaletteSet_ProfileCheck.Size = new Size(larghezzaPaletta, altezzaPaletta);
                    m_PaletteSet_ProfileCheck.MinimumSize = new Size(larghezzaPaletta, altezzaPaletta);
                }
                else
                {
                    // The set already contains the control, so it is only made visible again, for
                    // instance after the user closed it.
                    m_PaletteSet_ProfileCheck.Visible = true;
                }

                // These two labels classify every curve. The label stored in `tipoRaccordo` is
                // compared again with `sRaccordoAccessoDosso` before the passing-sight check, so
                // the comparison depends on the two constants being different strings.
                string sRaccordoAccessoDosso = COEF_TIPODOSSO;
                string sRaccordoAccessoSacca = COEF_TIPOSACCA;
                // Both tables are read on every call, whatever the mode, but are only consulted
                // through `trovaRmin` and `trovaGmax` in mode "R".
                List<rmv> listaRMV = leggeParRMV();
                List<gmax> listagmax = leggeParGmax();

                // `poterSorpasso` enables passing-sight calculations only when it equals "SI"
                // exactly; any other string, including the empty default, disables them.
                string poterSorpasso = "";
                double gmax = 0;
                double accVerticaleMax = 0;

                // A new list replaces the old one and the tree is emptied, so the results of the
                // previous run disappear. The palette keeps pointing to the old list until it
                // receives the new one after the loop.
                m_listaDati = new List<datiEnt>();

                myPalette.treeView1.Nodes.Clear();

                // The XML value is scaled by 100 because tangent grades are compared below as
                // `Grade * 100`. For example, a stored 0.06 becomes 6, and a tangent at -0.055
                // gives |-5.5| ≤ 6, which passes. In mode "R" this value is replaced per tangent.
                gmax = readGradeMaxFromXML(roadClass);
                gmax *= 100;

                // Called as a statement; no value from it is kept in this method.
                readTipoClasseArrestoFromXML(roadClass);
                // Read once per run and reused for every curve.
                poterSorpasso = readSorpassoFromXML(roadClass);

                //dati principali tracciato
                datiEnt det;

                // One variable is reused for every tree node. `IconaNodoErrore` is applied to
                // whichever node it currently holds, so each case assigns it before any check.
                TreeNode nodo = null;

                // An exception anywhere in here stops the walk at the current entity. Records and
                // nodes added so far remain, and execution continues with loading the palette.
                try
                {
                    // The alignment summary record. `Dictionary.Add` throws on a duplicate key, so
                    // each label is added only once per record. Unlike the entity records,
                    // `editabili` is not assigned here.
                    det = new datiEnt();
                    det.progressive = new Dictionary<string, string>();
                    det.verifiche = new Dictionary<string, List<string>>();

                    // The alignment length is the difference of its end and start stations, shown
                    // rounded to 4 decimals. For example, 1250.5 − 0 gives "1250.5m".
                    double lunghTracciato = m_Alignment.EndingStation - m_Alignment.StartingStation;

                    // "-1" is the key used after the loop to find this record again with `Find`.
                    // The tree node uses the same key and tag, which links node and record.
                    det.pos = "-1";
                    det.tipo = "Tracciato";
                    det.progressive.Add("Iniziale", ScriviProgressiva(m_Alignment.StartingStation));
                    det.progressive.Add("Finale", ScriviProgressiva(m_Alignment.EndingStation));
                    det.progressive.Add("Lunghezza", Math.Round(lunghTracciato, 4).ToString() + "m");

                    nodo = myPalette.treeView1.Nodes.Add("-1", "Tracciato");
                    nodo.Tag = "-1";
                    // The summary node starts with the "DOC" icon. It changes to "KO" only if the
                    // average-grade check runs and fails.
                    IconaNodoErrore(nodo, "DOC");

                    //verifica pendenza media tracciato
                    double pendenzaMedia = (m_ProfiloAlt.ElevationAt(m_ProfiloAlt.EndingStation) - m_ProfiloAlt.ElevationAt(m_ProfiloAlt.StartingStation)) / m_ProfiloAlt.Length * 100;

                    // The average grade is (end elevation − start elevation) / profile length ×
                    // 100, in percent. For example, a rise of 3 m over 200 m gives 1.5%. This
                    // limit is checked only in mode "C", against a fixed 2%.
                    if (tipoCalcolo == "C")
                    {
                        #region verifiche pendenza media tracciato
                        // The comparison uses the absolute value and is inclusive: -2.00% and
                        // 2.00% both pass. The value is still shown with its sign.
                        if (Math.Abs(pendenzaMedia) <= 2)
                        {
                            // Every check row holds four strings: result ("OK"/"KO"), measured
                            // value, minimum limit and maximum limit. An empty string marks the
                            // side that has no limit; here only a maximum applies.
                            det.verifiche.Add("Pendenza media", new List<string> { "OK", Math.Round(pendenzaMedia, 2).ToString() + "%", "", Math.Round(2.00, 2).ToString() + "%" });
                        }
                        else
                        {
                            det.verifiche.Add("Pendenza media", new List<string> { "KO", Math.Round(pendenzaMedia, 2).ToString() + "%", "", Math.Round(2.00, 2).ToString() + "%" });
                            IconaNodoErrore(nodo, "KO");
                        }
                        #endregion
                    }

                    // The summary is added before any entity record, so it is the first element of
                    // the list. Its tree node is likewise the first node, which the code after the
                    // loop relies on when it scrolls to `Nodes[0]`.
                    m_listaDati.Add(det);

                    accVerticaleMax = readAcceleration(roadClass);
                    accVerticaleMax = 12.960 * accVerticaleMax;

                    // An id of 0 works as the end marker. The loop stops when `idc` is set to 0
                    // after the entity whose id equals `LastEntity`; a starting id of 0 skips the
                    // loop entirely.
                    uint idc = m_ProfiloAlt.Entities.FirstEntity;

                    // `ind` is a 1-based position. It serves as the tree node key and text prefix
                    // and as the record's `pos`, so entity records never collide with the
                    // summary's "-1".
                    int ind = 0;

                    // The insert-table button stays disabled while records are built and is
                    // re-enabled after the loop only if the list holds at least one record.
                    myPalette.btInserisciTab.Enabled = false;

                    while (idc != 0)
                    {
                        ind = ind + 1;

                        ProfileEntity myEntity = m_ProfiloAlt.Entities.EntityAtId(idc);

                        // The maximum speed over the entity's station range is read from the speed
                        // profile in steps of `COEF_PASSOVELOCITAMT` and multiplied by 1/3.6 to
                        // give m/s. For example, 90 becomes 25 m/s. `Kmh` scales it back by
                        // `coefVel`, and that product is what is displayed in km/h.
                        double velProg = calcVMaxBetweenStations(m_ProfiloVel, myEntity.StartStation, myEntity.EndStation, COEF_PASSOVELOCITAMT) * 0.2777777777777778;
                        double Kmh = velProg * coefVel;

                        // These locals are reset for every entity. Any calculation that a mode or
                        // curve type skips therefore leaves 0 or "" behind: in mode "C" the type
                        // label and radius stay empty or 0, and in the sag branches the second
                        // stopping-sight radius stays 0.
                        string tipoRaccordo = "";
                        double raggio = 0;

                        double darrTheo = 0;
                        double dSorpasso = 0;

                        double dArrVerifica = 0; double dArrVerifica2006 = 0; double Rmin2006Verifica = 0;

                        double accVerticale = 0;
                        double rMinPercorribilitaVa = 0;
                        double visualeLiberaArrAlt = 0;
                        double visualeLiberaArrAlt2006 = 0;
                        double visualeLiberaSorpAlt = 0;

                        // Each case builds its own record and tree node. Only symmetric parabolas
                        // and circular curves get the radius, acceleration and sight checks;
                        // asymmetric parabolas and other types always get a single KO row.
                        switch (myEntity.EntityType)
                        {
                            case Autodesk.Civil.DatabaseServices.ProfileEntityType.ParabolaSymmetric:
                                #region verifiche raccordi parabolici
                                ProfileParabolaSymmetric tipoCurvaPar = (ProfileParabolaSymmetric)myEntity;

                                // The grade argument is minus the absolute value of the sum of the
                                // two grades, halved and expressed in percent. For example,
                                // GradeIn 0.03 and GradeOut -0.01 give -(|0.02| / 2) × 100 = -1,
                                // and GradeIn -0.03 and GradeOut 0.01 also give -1. It is the
                                // absolute value of the sum, not the sum of absolute values.
                                darrTheo = coefArresto(velProg * coefVel, -(Math.Abs(tipoCurvaPar.GradeIn + tipoCurvaPar.GradeOut) / 2) * 100, roadClass);
                                // `Kmh / coefVel` equals `velProg` (m/s), so the distance is
                                // `velProg × (coefArr − coefArr2 × Kmh)` plus the term from
                                // `coefArresto`. The first term grows with speed, minus a share
                                // proportional to the square of speed.
                                dArrVerifica = Kmh / coefVel * (coefArr - coefArr2 * Kmh) + darrTheo;
                                // A second stopping distance from the speed alone. It is displayed
                                // in mode "R" and drives the second set of sight checks there.
                                dArrVerifica2006 = datiDarresto2006(Kmh);
                                // The passing distance is proportional to the displayed speed. For
                                // example, if `COEF_SORPASSO` were 5.5, 100 km/h would give 550 m.
                                dSorpasso = (COEF_SORPASSO * Kmh);
                                double lunghezzaRaccordoPar = (tipoCurvaPar).Length;

                                // In mode "C" none of the classification, radius or sight
                                // calculations run: `tipoRaccordo` stays "", `raggio` stays 0 and
                                // no checks are added later.
                                if (tipoCalcolo != "C")
                                {
                                    // A curve counts as a crest when the incoming grade is greater
                                    // than or equal to the outgoing one. For example, +2% in and
                                    // -1% out is a crest, while -2% in and +1% out is a sag. Equal
                                    // grades fall into the crest branch.
                                    if (tipoCurvaPar.GradeIn >= tipoCurvaPar.GradeOut)
                                    {
                                        
                                        tipoRaccordo = sRaccordoAccessoDosso;

                                        // Crests use a fixed minimum radius. In mode "R" a second
                                        // minimum is looked up by speed with the key "C" and
                                        // checked separately, labelled as the 2006 rule.
                                        rMinPercorribilitaVa = COEF_RMINDOSSI;
                                        if (tipoCalcolo == "R") Rmin2006Verifica = trovaRmin(Kmh, listaRMV, "C");

                                        //raggio
                                        raggio = tipoCurvaPar.Radius;

                                        //calcolo visuale libera in arresto esistente
                                        if (dArrVerifica <= lunghezzaRaccordoPar)
                                        {
                                            // The first formula applies when the sight distance
                                            // fits inside the curve length. R = D² / (2 × (h1 + h2
                                            // + 2√(h1·h2))), and the bracket equals (√h1 + √h2)².
                                            // For example, with D = 100 m and a bracket of 2, R =
                                            // 10000 / 4 = 2500 m.
                                            visualeLiberaArrAlt = dArrVerifica * dArrVerifica / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)));
                                        }
                                        else
                                        {
                                            // The second formula applies when the sight distance
                                            // is longer than the curve. R = 2/|ΔG| × (D −
                                            // bracket/|ΔG|), with ΔG as a fraction. For example,
                                            // with ΔG = 0.04, D = 150 and a bracket of 2, R = 50 ×
                                            // (150 − 50) = 5000 m. When D is shorter than
                                            // bracket/|ΔG| the result is negative, which the OK
                                            // rows show as "-".
                                            visualeLiberaArrAlt = 2 / (Math.Abs(tipoCurvaPar.GradeChange)) * (dArrVerifica - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)) / (Math.Abs(tipoCurvaPar.GradeChange))));
                                        }

                                        //calcolo visuale libera in arresto nuovo codice
                                        if (tipoCalcolo == "R")
                                        {
                                            // The same two-case calculation, repeated with the
                                            // second stopping distance. It runs only in mode "R",
                                            // so in other modes `visualeLiberaArrAlt2006` stays 0.
                                            if (dArrVerifica2006 <= lunghezzaRaccordoPar)
                                            {
                                                visualeLiberaArrAlt2006 = dArrVerifica2006 * dArrVerifica2006 / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)));
                                            }
                                            else
                                            {
                                                visualeLiberaArrAlt2006 = 2 / (Math.Abs(tipoCurvaPar.GradeChange)) * (dArrVerifica2006 - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)) / (Math.Abs(tipoCurvaPar.GradeChange))));
                                            }
                                        }
                                        //calcolo visuale libera di sorpasso
                                        if (poterSorpasso == "SI")
                                        {
                                            // Passing sight uses the same two formulas, with the
                                            // passing distance and the passing obstacle height in
                                            // place of the stopping ones. It is computed only on
                                            // crests and only when the road class allows passing.
                                            if (dSorpasso <= lunghezzaRaccordoPar)
                                            {
                                                visualeLiberaSorpAlt = dSorpasso * dSorpasso / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2SORPASSO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2SORPASSO)));
                                            }
                                            else
                                            {
                                                visualeLiberaSorpAlt = 2 / (Math.Abs(tipoCurvaPar.GradeChange)) * (dSorpasso - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2SORPASSO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2SORPASSO)) / (Math.Abs(tipoCurvaPar.GradeChange))));
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Sags use their own fixed minimum radius and the key "S"
                                        // for the mode "R" table lookup. No passing calculation is
                                        // made here, and the second stopping-sight radius is not
                                        // computed, so it stays 0.
                                        tipoRaccordo = sRaccordoAccessoSacca;
                                        
                                        rMinPercorribilitaVa = COEF_RMINSACCHE;
                                        if (tipoCalcolo == "R") Rmin2006Verifica = trovaRmin(Kmh, listaRMV, "S");

                                        //raggio
                                        raggio = tipoCurvaPar.Radius;
                                        if (dArrVerifica <= lunghezzaRaccordoPar)
                                        {
                                            // The sag formula for a sight distance within the
                                            // curve is R = D² / (2 × (headlight height + D × sin
                                            // θ)). `COEF_ANGOLOTETA` goes to `Math.Sin`, which
                                            // takes radians.
                                            visualeLiberaArrAlt = dArrVerifica * dArrVerifica / (2 * (COEF_ALTEZZAFARI + dArrVerifica * Math.Sin(COEF_ANGOLOTETA)));
                                        }
                                        else
                                        {
                                            // For a sight distance longer than the curve, R =
                                            // 2/|ΔG| × (D − (headlight height + D·sin θ)/|ΔG|),
                                            // the same two-case structure used for crests.
                                            visualeLiberaArrAlt = 2 / (Math.Abs(tipoCurvaPar.GradeChange)) * (dArrVerifica - 1 * ((COEF_ALTEZZAFARI + (dArrVerifica) * Math.Sin(COEF_ANGOLOTETA)) / (Math.Abs(tipoCurvaPar.GradeChange))));
                                        }

                                    }

                                    // The vertical acceleration is v²/R in m/s², because `velProg`
                                    // is in m/s. For example, 25 m/s on a 5000 m radius gives
                                    // 0.125 m/s². It is computed for crests and sags alike, but
                                    // not in mode "C".
                                    accVerticale = velProg * velProg / (tipoCurvaPar.Radius);


                                }


                                // The record and its node are created in every mode. In mode "C"
                                // they only carry the display values below, with no checks.
                                det = new datiEnt();

                                det.progressive = new Dictionary<string, string>();
                                det.verifiche = new Dictionary<string, List<string>>();
                                det.editabili = new Dictionary<string, string>();

                                // The node key and tag are the position. The icon starts as "OK"
                                // and each failing check below switches it to "KO", so one failure
                                // is enough to mark the node.
                                nodo = myPalette.treeView1.Nodes.Add(ind.ToString(), ind.ToString() + " - " + COEF_TIPORACCORDO);
                                nodo.Tag = ind.ToString();


                                IconaNodoErrore(nodo, "OK");

                                // The profile entity id is kept next to the display data, so each
                                // record can be matched back to its drawing entity.
                                det.id = idc;
                                det.pos = ind.ToString();
                                det.tipo = COEF_TIPORACCORDO;
                                det.progressive.Add("Iniziale", ScriviProgressiva(tipoCurvaPar.StartStation));
                                det.progressive.Add("Finale", ScriviProgressiva(tipoCurvaPar.EndStation));
                                det.progressive.Add("Tipo raccordo", tipoRaccordo);
                                det.progressive.Add("Raggio raccordo vert.", tipoCurvaPar.Radius.ToString("0.##") + "m");
                                det.progressive.Add("Pendenza in ingresso", (tipoCurvaPar.GradeIn * 100).ToString("0.##") + "%");
                                det.progressive.Add("Pendenza in uscita", (tipoCurvaPar.GradeOut * 100).ToString("0.##") + "%");
                                det.progressive.Add("Lunghezza", (tipoCurvaPar).Length.ToString("0.##") + "m");
                                det.progressive.Add("Velocità di progetto", (velProg * coefVel).ToString("0.##") + "km/h");

                                // Only one stopping distance is displayed: the second one in mode
                                // "R", the first in the other modes. Mode "R" still checks against
                                // both.
                                if (tipoCalcolo != "R")
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica.ToString("0.##") + "m");
                                }
                                else
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica2006.ToString("0.##") + "m");
                                }
                                det.progressive.Add("Distanza di sorpasso", dSorpasso.ToString("0.##") + "m");



                                // In mode "C" this block is skipped, so symmetric-parabola records
                                // carry no checks and no editable values.
                                if (tipoCalcolo != "C")
                                {
                                    // The editable radius is written with one decimal. It is the
                                    // same `Radius` shown above, because both curve branches
                                    // assign `raggio` from it.
                                    det.editabili.Add("Raggio", raggio.ToString("0.0"));



                                    // In mode "R" the label gets a suffix so that this
                                    // fixed-minimum check can be told apart from the table-based
                                    // "Rmin DM 2006" row added next.
                                    String testoVerifica = "Percorribilità raccordo";
                                    if (tipoCalcolo == "R")
                                    {
                                        testoVerifica += " DM 2001";
                                    }

                                    // The comparison is strict, so a radius equal to the minimum
                                    // fails. For example, with a minimum of 1000 m, a radius of
                                    // 1000 m is KO and 1000.01 m is OK. The minimum goes in the
                                    // third column.
                                    if (raggio > rMinPercorribilitaVa)
                                    {
                                        det.verifiche.Add(testoVerifica, new List<string> { "OK", Math.Round(raggio, 2).ToString() + "m", Math.Round(rMinPercorribilitaVa, 2).ToString() + "m", "" });
                                    }
                                    else
                                    {
                                        det.verifiche.Add(testoVerifica, new List<string> { "KO", Math.Round(raggio, 2).ToString() + "m", Math.Round(rMinPercorribilitaVa, 2).ToString() + "m", "" });
                                        IconaNodoErrore(nodo, "KO");
                                    }

                                    // The table minimum from `trovaRmin` is checked only in mode
                                    // "R", with the same strict comparison.
                                    if (tipoCalcolo == "R")
                                    {
                                        if (raggio > Rmin2006Verifica)
                                        {
                                            det.verifiche.Add("Rmin DM 2006", new List<string> { "OK", Math.Round(raggio, 2).ToString() + "m", Math.Round(Rmin2006Verifica, 2).ToString() + "m", "" });
                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2006", new List<string> { "KO", Math.Round(raggio, 2).ToString() + "m", Math.Round(Rmin2006Verifica, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                    }



                                    // The acceleration limit is inclusive and is the constant
                                    // `COEF_ACCELERAZIONEVERTMAX`, shown with 4 decimals in the
                                    // maximum column. The measured value is rounded to 2 decimals.
                                    if (accVerticale <= COEF_ACCELERAZIONEVERTMAX)
                                    {
                                        det.verifiche.Add("Accelerazione altimetrica", new List<string> { "OK", Math.Round(accVerticale, 2).ToString() + "m/s^2", "", Math.Round(COEF_ACCELERAZIONEVERTMAX, 4).ToString() + "m/s^2" });
                                    }
                                    else
                                    {
                                        det.verifiche.Add("Accelerazione altimetrica", new List<string> { "KO", Math.Round(accVerticale, 2).ToString() + "m/s^2", "", Math.Round(COEF_ACCELERAZIONEVERTMAX, 4).ToString() + "m/s^2" });
                                        IconaNodoErrore(nodo, "KO");
                                    }

                                    // The required radius for stopping sight is compared with the
                                    // actual radius: the curve passes when the actual radius is at
                                    // least the required one. In an OK row a negative requirement,
                                    // which means the sight distance is always met, is shown as
                                    // "-"; KO rows print the number.
                                    if (tipoCalcolo == "S")
                                    {
                                        if (visualeLiberaArrAlt <= tipoCurvaPar.Radius)
                                        {
                                            det.verifiche.Add("Rmin per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", (visualeLiberaArrAlt < 0 ? "-" : Math.Round(visualeLiberaArrAlt, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }
                                    }
                                    else if (tipoCalcolo == "R")
                                    {
                                        // Mode "R" produces two sight rows from the two stopping
                                        // distances. On sags the second value stays 0, so that row
                                        // is OK and shows "0m".
                                        if (visualeLiberaArrAlt <= tipoCurvaPar.Radius)
                                        {
                                            det.verifiche.Add("Rmin DM 2001 per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", (visualeLiberaArrAlt < 0 ? "-" : Math.Round(visualeLiberaArrAlt, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2001 per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                        // The second sight check compares the actual radius with
                                        // the radius derived from the second stopping distance.
                                        if (visualeLiberaArrAlt2006 <= tipoCurvaPar.Radius)
                                        {
                                            det.verifiche.Add("Rmin DM 2006 per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", (visualeLiberaArrAlt2006 < 0 ? "-" : Math.Round(visualeLiberaArrAlt2006, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2006 per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaPar.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt2006, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                    }




                                    // The passing-sight row is added only on crests and only when
                                    // passing is allowed; otherwise `visualeLiberaSorpAlt` keeps
                                    // its 0. The radius in this row is rounded to 4 decimals
                                    // instead of 2.
                                    if (poterSorpasso == "SI" && tipoRaccordo == sRaccordoAccessoDosso)
                                    {
                                        if (visualeLiberaSorpAlt <= tipoCurvaPar.Radius)
                                        {
                                            det.verifiche.Add("Visuale libera sorpasso", new List<string> { "OK", Math.Round(tipoCurvaPar.Radius, 4).ToString() + "m", Math.Round(visualeLiberaSorpAlt, 2).ToString() + "m", "" });
                                        }
                                        else
                                        {
                                            det.verifiche.Add("Visuale libera sorpasso", new List<string> { "KO", Math.Round(tipoCurvaPar.Radius, 4).ToString() + "m", Math.Round(visualeLiberaSorpAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }
                                    }



                                }
                                // The record is added only after all its checks, so the list never
                                // holds a half-filled parabola record.
                                m_listaDati.Add(det);

                                #endregion verifiche raccordi parabolici
                                break;

                            case Autodesk.Civil.DatabaseServices.ProfileEntityType.Tangent:
                                // Tangents use the speed computed before the switch only for the
                                // table lookup in mode "R". No distances are derived for them.
                                ProfileTangent tipoCurvaTangente = (ProfileTangent)myEntity;
                                det = new datiEnt();

                                det.progressive = new Dictionary<string, string>();
                                det.verifiche = new Dictionary<string, List<string>>();
                                det.editabili = new Dictionary<string, string>();

                                nodo = myPalette.treeView1.Nodes.Add(ind.ToString(), ind.ToString() + " - " + COEF_TIPOLIVELLETTA);
                                nodo.Tag = ind.ToString();
                                // Image index 1 is set directly instead of going through
                                // `IconaNodoErrore`. A failing grade check still calls
                                // `IconaNodoErrore` with "KO".
                                nodo.ImageIndex = 1;
                                nodo.SelectedImageIndex = 1;

                                det.id = idc;
                                det.pos = ind.ToString();
                                det.tipo = COEF_TIPOLIVELLETTA;
                                det.progressive.Add("Iniziale", ScriviProgressiva(tipoCurvaTangente.StartStation));
                                det.progressive.Add("Finale", ScriviProgressiva(tipoCurvaTangente.EndStation));
                                det.progressive.Add("Lunghezza", (tipoCurvaTangente).Length.ToString("0.##") + "m");
                                det.progressive.Add("Pendenza", (tipoCurvaTangente.Grade * 100).ToString("0.##") + "%");

                                // In mode "R" the shared `gmax` is overwritten with a value looked
                                // up from speed and signed grade. The new value persists after
                                // this tangent, but each tangent in that mode looks it up again
                                // first. Other modes use the XML value read at the start.
                                if (tipoCalcolo == "R")
                                {
                                    gmax = trovaGmax(Kmh, listagmax, tipoCurvaTangente.Grade);
                                }

                                // The grade is converted to percent and compared by absolute
                                // value, inclusive. For example, -0.055 gives 5.5 against a limit
                                // of 6, which is OK. The row shows the signed value rounded to 2
                                // decimals, with the limit as maximum.
                                if (Math.Abs(tipoCurvaTangente.Grade * 100) <= gmax)
                                {
                                    det.verifiche.Add("Pendenza massima", new List<string> { "OK", Math.Round(tipoCurvaTangente.Grade * 100, 2).ToString() + "%", "", Math.Round(gmax, 2).ToString() + "%" });
                                }
                                else
                                {
                                    det.verifiche.Add("Pendenza massima", new List<string> { "KO", Math.Round(tipoCurvaTangente.Grade * 100, 2).ToString() + "%", "", Math.Round(gmax, 2).ToString() + "%" });
                                    IconaNodoErrore(nodo, "KO");
                                }

                                m_listaDati.Add(det);

                                break;

                            case Autodesk.Civil.DatabaseServices.ProfileEntityType.ParabolaAsymmetric:
                                #region raccordo asimetrico
                                // Asymmetric parabolas go through the same speed and distance
                                // calculations and are classified as crest or sag, but they get no
                                // radius or sight checks. Their record always ends with one KO
                                // row.
                                ProfileParabolaAsymmetric tipoCurvaAssimetricaPar = (ProfileParabolaAsymmetric)myEntity;

                                darrTheo = coefArresto(velProg * coefVel, -(Math.Abs(tipoCurvaAssimetricaPar.GradeIn + tipoCurvaAssimetricaPar.GradeOut) / 2) * 100, roadClass);
                                dArrVerifica = Kmh / coefVel * (coefArr - coefArr2 * Kmh) + darrTheo;
                                dArrVerifica2006 = datiDarresto2006(Kmh);


                                dSorpasso = (COEF_SORPASSO * Kmh);



                                // The crest/sag rule is the same as for symmetric curves, but here
                                // it runs in every mode, mode "C" included, so the type label is
                                // always filled.
                                if (tipoCurvaAssimetricaPar.GradeIn >= tipoCurvaAssimetricaPar.GradeOut)
                                {
                                    tipoRaccordo = sRaccordoAccessoDosso;

                                    if (tipoCalcolo == "S")
                                    {
                                        rMinPercorribilitaVa = COEF_RMINDOSSI;
                                    }
                                    else if (tipoCalcolo == "R")
                                    {
                                        rMinPercorribilitaVa = trovaRmin(Kmh, listaRMV, "C");

                                    }


                                }
                                else
                                {
                                    tipoRaccordo = sRaccordoAccessoSacca;

                                    if (tipoCalcolo == "S")
                                    {
                                        rMinPercorribilitaVa = COEF_RMINSACCHE;
                                    }
                                    else if (tipoCalcolo == "R")
                                    {
                                        rMinPercorribilitaVa = trovaRmin(Kmh, listaRMV, "S");

                                    }

                                }
                                #endregion raccordo asimetrico
                                det = new datiEnt();

                                det.progressive = new Dictionary<string, string>();
                                det.verifiche = new Dictionary<string, List<string>>();
                                det.editabili = new Dictionary<string, string>();

                                // The node text and record type append " Asimmetrico" to the curve
                                // label. The icon is KO from the start, regardless of mode.
                                nodo = myPalette.treeView1.Nodes.Add(ind.ToString(), ind.ToString() + " - " + COEF_TIPORACCORDO + " Asimmetrico");
                                nodo.Tag = ind.ToString();
                                IconaNodoErrore(nodo, "KO");

                                det.id = idc;
                                det.pos = ind.ToString();
                                det.tipo = COEF_TIPORACCORDO + " Asimmetrico";
                                det.progressive.Add("Iniziale", ScriviProgressiva(tipoCurvaAssimetricaPar.StartStation));
                                det.progressive.Add("Finale", ScriviProgressiva(tipoCurvaAssimetricaPar.EndStation));
                                det.progressive.Add("Tipo raccordo", tipoRaccordo);
                                det.progressive.Add("Pendenza in ingresso", (tipoCurvaAssimetricaPar.GradeIn * 100).ToString("0.##") + "%");
                                det.progressive.Add("Pendenza in uscita", (tipoCurvaAssimetricaPar.GradeOut * 100).ToString("0.##") + "%");
                                det.progressive.Add("Lunghezza", tipoCurvaAssimetricaPar.Length.ToString("0.##") + "m");
                                det.progressive.Add("Velocità di progetto", (velProg * coefVel).ToString("0.##") + "km/h");

                                // As for symmetric curves, mode "R" displays the second stopping
                                // distance and the other modes display the first.
                                if (tipoCalcolo != "R")
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica.ToString("0.##") + "m");
                                }
                                else
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica2006.ToString("0.##") + "m");
                                }

                                det.progressive.Add("Distanza di sorpasso", dSorpasso.ToString("0.##") + "m");


                                // This single row is added in every mode. It names the unsupported
                                // curve type in the value column and leaves both limit columns
                                // empty.
                                det.verifiche.Add("Tipo di raccordo non previsto", new List<string> { "KO", "Parabola Asimmetrica", "", "" });
                                IconaNodoErrore(nodo, "KO");

                                m_listaDati.Add(det);

                                break;

                            case Autodesk.Civil.DatabaseServices.ProfileEntityType.Circular:
                                #region raccordo circolare
                                // Circular curves follow the symmetric-parabola logic step for
                                // step, using the arc's radius, grade change and length.
                                ProfileCircular tipoCurvaArco = (ProfileCircular)myEntity;


                                // Same grade argument and distance formulas as for symmetric
                                // parabolas. For example, GradeIn 0.02 and GradeOut -0.04 give
                                // -(|-0.02| / 2) × 100 = -1.
                                darrTheo = coefArresto(velProg * coefVel, -(Math.Abs(tipoCurvaArco.GradeIn + tipoCurvaArco.GradeOut) / 2) * 100, roadClass);
                                dArrVerifica = Kmh / coefVel * (coefArr - coefArr2 * Kmh) + darrTheo;
                                dArrVerifica2006 = datiDarresto2006(Kmh);
                                dSorpasso = (COEF_SORPASSO * Kmh);
                                double lunghezzaRaccordoArco = (tipoCurvaArco).Length;

                                // In mode "C" classification and sight calculations are skipped
                                // here too, leaving `tipoRaccordo` empty and `raggio` at 0.
                                if (tipoCalcolo != "C")
                                {
                                    if (tipoCurvaArco.GradeIn >= tipoCurvaArco.GradeOut)
                                    {
                                        tipoRaccordo = sRaccordoAccessoDosso;

                                        rMinPercorribilitaVa = COEF_RMINDOSSI;
                                        if (tipoCalcolo == "R") Rmin2006Verifica = trovaRmin(Kmh, listaRMV, "C");

                                        //raggio
                                        raggio = tipoCurvaArco.Radius;

                                        //calcolo visuale libera in arresto esistente
                                        if (dArrVerifica <= lunghezzaRaccordoArco)
                                        {
                                            visualeLiberaArrAlt = dArrVerifica * dArrVerifica / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)));
                                        }
                                        else
                                        {
                                            // The long-sight formula, as for parabolas, uses the
                                            // absolute grade change of the arc.
                                            visualeLiberaArrAlt = 2 / Math.Abs(tipoCurvaArco.GradeChange) * (dArrVerifica - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)) / Math.Abs(tipoCurvaArco.GradeChange)));
                                        }

                                        //calcolo visuale libera in arresto nuovo codice
                                        if (tipoCalcolo == "R")
                                        {
                                            if (dArrVerifica2006 <= lunghezzaRaccordoArco)
                                            {
                                                visualeLiberaArrAlt2006 = dArrVerifica2006 * dArrVerifica2006 / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)));
                                            }
                                            else
                                            {
                                                visualeLiberaArrAlt2006 = 2 / Math.Abs(tipoCurvaArco.GradeChange) * (dArrVerifica2006 - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2ARRESTO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2ARRESTO)) / Math.Abs(tipoCurvaArco.GradeChange)));
                                            }
                                        }
                                        //calcolo visuale libera di sorpasso
                                        if (poterSorpasso == "SI")
                                        {
                                            if (dSorpasso <= lunghezzaRaccordoArco)
                                            {
                                                visualeLiberaSorpAlt = dSorpasso * dSorpasso / (2 * (COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2SORPASSO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2SORPASSO)));
                                            }
                                            else
                                            {
                                                visualeLiberaSorpAlt = 2 / Math.Abs(tipoCurvaArco.GradeChange) * (dSorpasso - 1 * ((COEF_ALTEZZAOCCHIOH1 + COEF_ALTEZZAOSTACOLOH2SORPASSO + 2 * Math.Sqrt(COEF_ALTEZZAOCCHIOH1 * COEF_ALTEZZAOSTACOLOH2SORPASSO)) / Math.Abs(tipoCurvaArco.GradeChange)));
                                            }
                                        }
                                    }
                                    else
                                    {
                                        tipoRaccordo = sRaccordoAccessoSacca;
                                        
                                        rMinPercorribilitaVa = COEF_RMINSACCHE;
                                        // On sags the mode "R" table lookup uses the key "S", and
                                        // no second sight radius or passing radius is computed.
                                        if (tipoCalcolo == "R") Rmin2006Verifica = trovaRmin(Kmh, listaRMV, "S");

                                        //raggio
                                        raggio = tipoCurvaArco.Radius;
                                        if (dArrVerifica <= lunghezzaRaccordoArco)
                                        {
                                            visualeLiberaArrAlt = dArrVerifica * dArrVerifica / (2 * (COEF_ALTEZZAFARI + dArrVerifica * Math.Sin(COEF_ANGOLOTETA)));
                                        }
                                        else
                                        {
                                            visualeLiberaArrAlt = 2 / Math.Abs(tipoCurvaArco.GradeChange) * (dArrVerifica - 1 * ((COEF_ALTEZZAFARI + dArrVerifica * Math.Sin(COEF_ANGOLOTETA)) / Math.Abs(tipoCurvaArco.GradeChange)));
                                        }

                                    }

                                    // The acceleration is v²/R with the arc radius, in m/s². For
                                    // example, 20 m/s on 4000 m gives 0.1.
                                    accVerticale = velProg * velProg / (tipoCurvaArco.Radius);


                                }



                                det = new datiEnt();

                                det.progressive = new Dictionary<string, string>();
                                det.verifiche = new Dictionary<string, List<string>>();
                                det.editabili = new Dictionary<string, string>();

                                // Unlike symmetric parabolas, circular nodes get image index 1 set
                                // directly. Failing checks still switch them to "KO" through
                                // `IconaNodoErrore`.
                                nodo = myPalette.treeView1.Nodes.Add(ind.ToString(), ind.ToString() + " - " + COEF_TIPORACCORDO);
                                nodo.Tag = ind.ToString();
                                nodo.ImageIndex = 1;
                                nodo.SelectedImageIndex = 1;

                                det.id = idc;
                                det.pos = ind.ToString();
                                det.tipo = COEF_TIPORACCORDO;
                                det.progressive.Add("Iniziale", ScriviProgressiva(tipoCurvaArco.StartStation));
                                det.progressive.Add("Finale", ScriviProgressiva(tipoCurvaArco.EndStation));
                                det.progressive.Add("Tipo raccordo", tipoRaccordo);
                                det.progressive.Add("Raggio raccordo vert.", tipoCurvaArco.Radius.ToString("0.##") + "m");
                                det.progressive.Add("Pendenza in ingresso", (tipoCurvaArco.GradeIn * 100).ToString("0.##") + "%");
                                det.progressive.Add("Pendenza in uscita", (tipoCurvaArco.GradeOut * 100).ToString("0.##") + "%");
                                det.progressive.Add("Lunghezza", (tipoCurvaArco).Length.ToString("0.##") + "m");
                                det.progressive.Add("Velocità di progetto", (velProg * coefVel).ToString("0.##") + "km/h");

                                // Same choice of displayed stopping distance as in the other curve
                                // cases.
                                if (tipoCalcolo != "R")
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica.ToString("0.##") + "m");
                                }
                                else
                                {
                                    det.progressive.Add("Distanza di arresto", dArrVerifica2006.ToString("0.##") + "m");
                                }
                                det.progressive.Add("Distanza di sorpasso", dSorpasso.ToString("0.##") + "m");




                                // The same checks as for symmetric parabolas, in the same order
                                // and with the same labels: radius minimum, table minimum in mode
                                // "R", acceleration, stopping sight and passing sight.
                                if (tipoCalcolo != "C")
                                {
                                    det.editabili.Add("Raggio", raggio.ToString("0.0"));



                                    String testoVerifica = "Percorribilità raccordo";
                                    if (tipoCalcolo == "R")
                                    {
                                        testoVerifica += " DM 2001";
                                    }

                                    // Strict comparison again, so a radius equal to the minimum is
                                    // reported as KO.
                                    if (raggio > rMinPercorribilitaVa)
                                    {
                                        det.verifiche.Add(testoVerifica, new List<string> { "OK", Math.Round(raggio, 2).ToString() + "m", Math.Round(rMinPercorribilitaVa, 2).ToString() + "m", "" });
                                    }
                                    else
                                    {
                                        det.verifiche.Add(testoVerifica, new List<string> { "KO", Math.Round(raggio, 2).ToString() + "m", Math.Round(rMinPercorribilitaVa, 2).ToString() + "m", "" });
                                        IconaNodoErrore(nodo, "KO");
                                    }

                                    if (tipoCalcolo == "R")
                                    {
                                        if (raggio > Rmin2006Verifica)
                                        {
                                            det.verifiche.Add("Rmin DM 2006", new List<string> { "OK", Math.Round(raggio, 2).ToString() + "m", Math.Round(Rmin2006Verifica, 2).ToString() + "m", "" });
                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2006", new List<string> { "KO", Math.Round(raggio, 2).ToString() + "m", Math.Round(Rmin2006Verifica, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                    }



                                    // The acceleration limit is inclusive here as well.
                                    if (accVerticale <= COEF_ACCELERAZIONEVERTMAX)
                                    {
                                        det.verifiche.Add("Accelerazione altimetrica", new List<string> { "OK", Math.Round(accVerticale, 2).ToString() + "m/s^2", "", Math.Round(COEF_ACCELERAZIONEVERTMAX, 4).ToString() + "m/s^2" });
                                    }
                                    else
                                    {
                                        det.verifiche.Add("Accelerazione altimetrica", new List<string> { "KO", Math.Round(accVerticale, 2).ToString() + "m/s^2", "", Math.Round(COEF_ACCELERAZIONEVERTMAX, 4).ToString() + "m/s^2" });
                                        IconaNodoErrore(nodo, "KO");
                                    }

                                    if (tipoCalcolo == "S")
                                    {
                                        if (visualeLiberaArrAlt <= tipoCurvaArco.Radius)
                                        {
                                            det.verifiche.Add("Rmin per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", (visualeLiberaArrAlt < 0 ? "-" : Math.Round(visualeLiberaArrAlt, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }
                                    }
                                    else if (tipoCalcolo == "R")
                                    {
                                        // Mode "R" again produces the two sight rows. On sags the
                                        // second value is still 0 and therefore passes.
                                        if (visualeLiberaArrAlt <= tipoCurvaArco.Radius)
                                        {
                                            det.verifiche.Add("Rmin DM 2001 per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", (visualeLiberaArrAlt < 0 ? "-" : Math.Round(visualeLiberaArrAlt, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2001 per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                        if (visualeLiberaArrAlt2006 <= tipoCurvaArco.Radius)
                                        {
                                            det.verifiche.Add("Rmin DM 2006 per visuale libera arresto", new List<string> { "OK", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", (visualeLiberaArrAlt2006 < 0 ? "-" : Math.Round(visualeLiberaArrAlt2006, 2).ToString() + "m"), "" });

                                        }
                                        else
                                        {
                                            det.verifiche.Add("Rmin DM 2006 per visuale libera arresto", new List<string> { "KO", Math.Round(tipoCurvaArco.Radius, 2).ToString() + "m", Math.Round(visualeLiberaArrAlt2006, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }

                                    }




                                    // Passing sight is checked only on crests in road classes with
                                    // passing allowed.
                                    if (poterSorpasso == "SI" && tipoRaccordo == sRaccordoAccessoDosso)
                                    {
                                        if (visualeLiberaSorpAlt <= tipoCurvaArco.Radius)
                                        {
                                            det.verifiche.Add("Visuale libera sorpasso", new List<string> { "OK", Math.Round(tipoCurvaArco.Radius, 4).ToString() + "m", Math.Round(visualeLiberaSorpAlt, 2).ToString() + "m", "" });
                                        }
                                        else
                                        {
                                            det.verifiche.Add("Visuale libera sorpasso", new List<string> { "KO", Math.Round(tipoCurvaArco.Radius, 4).ToString() + "m", Math.Round(visualeLiberaSorpAlt, 2).ToString() + "m", "" });
                                            IconaNodoErrore(nodo, "KO");
                                        }
                                    }



                                }
                                // The circular record is added after its checks, like the parabola
                                // record.
                                m_listaDati.Add(det);
                                #endregion
                                break;

                            default:
                                // Any other entity type gets a record with stations, length and
                                // speed, and one KO row. `tipoRaccordo` is still the empty string
                                // set at the start of the iteration.
                                ProfileEntity tipoCurvaNonIdentificata = myEntity;

                                det = new datiEnt();

                                det.progressive = new Dictionary<string, string>();
                                det.verifiche = new Dictionary<string, List<string>>();
                                det.editabili = new Dictionary<string, string>();

                                // The single-string `Add` overload sets only the node text, so
                                // this node has no key, unlike the others. Its tag still carries
                                // the position.
                                nodo = myPalette.treeView1.Nodes.Add(ind.ToString() + " - Tipo non identificato");
                                nodo.Tag = ind.ToString();
                                nodo.ImageIndex = 1;
                                nodo.SelectedImageIndex = 1;

                                det.id = idc;
                                det.pos = ind.ToString();
                                det.tipo = "Tipo non identificato";
                                det.progressive.Add("Iniziale", ScriviProgressiva(tipoCurvaNonIdentificata.StartStation));
                                det.progressive.Add("Finale", ScriviProgressiva(tipoCurvaNonIdentificata.EndStation));
                                det.progressive.Add("Tipo raccordo", tipoRaccordo);
                                det.progressive.Add("Lunghezza", tipoCurvaNonIdentificata.Length.ToString("0.##") + "m");
                                det.progressive.Add("Velocità di progetto", (velProg * coefVel).ToString("0.##") + "km/h");


                                // This row is added in every mode and names no specific type.
                                det.verifiche.Add("Tipo di raccordo non previsto", new List<string> { "KO", "Tipo non specificato", "", "" });
                                IconaNodoErrore(nodo, "KO");

                                m_listaDati.Add(det);

                                break;
                        }

                        // The walk ends on the entity whose id matches `LastEntity`, by setting
                        // the 0 marker. Otherwise it follows `EntityAfter`, so entities are
                        // visited in profile order.
                        if (myEntity.EntityId == m_ProfiloAlt.Entities.LastEntity)
                        {
                            idc = 0;
                        }
                        else
                        {
                            idc = myEntity.EntityAfter;
                        }

                    }

                    // The first node is the alignment summary, so the tree is scrolled back to its
                    // top after nodes were added.
                    myPalette.treeView1.Nodes[0].EnsureVisible();

                }
                catch (System.SystemException ex)
                {
                    // Any `SystemException` inside the walk ends up here, for example a duplicate
                    // dictionary key or a failing cast. Only a message is shown; partial results
                    // are kept.
                    System.Windows.Forms.MessageBox.Show("Errore verifica altimetrica (" + ex.Message + ")");
                }

                // The palette receives a reference to the same list object, so it and
                // `m_listaDati` share one instance until the next run creates a new list.
                myPalette.listadati = m_listaDati;
              

                // The summary record is added before the loop, so any run that gets past it
                // re-enables the insert-table button, even if the walk failed later.
                if (m_listaDati.Count > 0)
                {
                    myPalette.btInserisciTab.Enabled = true;
                }

                try
                {
                    // `Find` returns null if no record has `pos` "-1", for instance when the first
                    // block failed early. Reading `tipo` then throws a `NullReferenceException`,
                    // which is caught below.
                    datiEnt datiTracciato = m_listaDati.Find(x => x.pos == "-1");
                    myPalette.lblTipoEnt.Text = datiTracciato.tipo;
                    // `caricamentoCompleto` is set to false right before the grid is filled with
                    // the summary's station data.
                    myPalette.caricamentoCompleto = false;
                    myPalette.compilaTabella(myPalette.dgProgressive, datiTracciato.progressive);
                    // The alignment name is shown next to the results.
                    myPalette.TextBoxNomeTracciato.Text =  m_Alignment.Name;
                }
                catch (System.SystemException ex)
                {
                    // Failures in loading the summary are reported separately from the walk, so
                    // the theme below is still applied.
                    System.Windows.Forms.MessageBox.Show("Errore dati tracciato (" + ex.Message + ")");
                }


                // A `m_tema` of 0 selects the dark colour set; any other value selects the light
                // one. In the dark set, the first column of the station and check grids is white
                // while the other cells are grey.
                if (m_tema == 0)
                {
                    myPalette.BackColor = Color.FromArgb(33, 40, 48);

                    myPalette.dgProgressive.EnableHeadersVisualStyles = false;
                    myPalette.dgProgressive.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(46, 52, 64);
                    myPalette.dgProgressive.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.dgProgressive.DefaultCellStyle.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.dgProgressive.DefaultCellStyle.ForeColor = Color.FromArgb(128, 128, 128);
                    myPalette.dgProgressive.Columns[0].DefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.dgEdit.EnableHeadersVisualStyles = false;
                    myPalette.dgEdit.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(46, 52, 64);
                    myPalette.dgEdit.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.dgEdit.DefaultCellStyle.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.dgEdit.DefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.dgVerifiche.EnableHeadersVisualStyles = false;
                    myPalette.dgVerifiche.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(46, 52, 64);
                    myPalette.dgVerifiche.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.dgVerifiche.DefaultCellStyle.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.dgVerifiche.DefaultCellStyle.ForeColor = Color.FromArgb(128, 128, 128);
                    myPalette.dgVerifiche.Columns[0].DefaultCellStyle.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.treeView1.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.treeView1.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.label1.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.lblTipoEnt.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.GroupBox1.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.GroupBox2.ForeColor = Color.FromArgb(255, 255, 255);
                    myPalette.GroupBox3.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.TextBoxNomeTracciato.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.TextBoxNomeTracciato.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.btInserisciTab.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.btInserisciTab.ForeColor = Color.FromArgb(255, 255, 255);

                    myPalette.btVerifica.BackColor = Color.FromArgb(59, 68, 83);
                    myPalette.btVerifica.ForeColor = Color.FromArgb(255, 255, 255);
                }
                else
                {
                    // The light set does not touch the cell styles of the station and check grids.
                    // Colours left by an earlier dark run in the same session therefore stay in
                    // place.
                    myPalette.BackColor = Color.FromArgb(245, 245, 245);

                    myPalette.dgProgressive.EnableHeadersVisualStyles = false;
                    myPalette.dgProgressive.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240);
                    myPalette.dgProgressive.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(0, 0, 0);


                    myPalette.dgEdit.EnableHeadersVisualStyles = false;
                    myPalette.dgEdit.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240);
                    myPalette.dgEdit.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(0, 0, 0);
                    myPalette.dgEdit.DefaultCellStyle.BackColor = Color.FromArgb(255, 255, 255);
                    myPalette.dgEdit.DefaultCellStyle.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.dgVerifiche.EnableHeadersVisualStyles = false;
                    myPalette.dgVerifiche.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(240, 240, 240);
                    myPalette.dgVerifiche.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.treeView1.BackColor = Color.FromArgb(255, 255, 255);
                    myPalette.treeView1.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.label1.ForeColor = Color.FromArgb(0, 0, 0);
                    myPalette.lblTipoEnt.ForeColor = Color.FromArgb(0, 0, 0);
                    myPalette.GroupBox1.ForeColor = Color.FromArgb(0, 0, 0);
                    myPalette.GroupBox2.ForeColor = Color.FromArgb(0, 0, 0);
                    myPalette.GroupBox3.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.TextBoxNomeTracciato.BackColor = Color.FromArgb(255, 255, 255);
                    myPalette.TextBoxNomeTracciato.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.btInserisciTab.BackColor = Color.FromArgb(245, 245, 245);
                    myPalette.btInserisciTab.ForeColor = Color.FromArgb(0, 0, 0);

                    myPalette.btVerifica.BackColor = Color.FromArgb(245, 245, 245);
                    myPalette.btVerifica.ForeColor = Color.FromArgb(0, 0, 0);

                    // Only the light branch sets the control visible here; the dark branch relies
                    // on the palette set being shown at the start.
                    myPalette.Visible = true;
                }
            }
            catch (System.SystemException ex)
            {
                // The outer catch covers everything outside the inner blocks, such as palette
                // setup, table and XML reads, and theme colouring. It only shows a message.
                System.Windows.Forms.MessageBox.Show("Errore lettura dati (" + ex.Message + ")");
            }
        }

     }


}
