/*
 * Computes, for each station of a sight-distance list, a required minimum sight distance from a
 * speed diagram stored as a Civil 3D Profile, where each entity's elevation is read as a speed.
 * leggeReportVis turns a comma-separated report into that list, and selDiagramma returns a Profile
 * picked by the user, the type the calculation methods take. calcolaVisibilita and
 * calcolaVisibilitaRitorno set the minimum as interpolated speed times a coefficient. The two
 * Arresto methods instead add a reaction distance to coefArresto, which integrates braking over
 * speed using a grade from a second profile and a friction-versus-speed table that leggeFL
 * interpolates. The Ritorno variants scan profile entities from the last one and negate the grade,
 * and the others scan from the first.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;

using System.IO;
using System.Xml;
using System.Globalization;


using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Aec;
using Autodesk.AutoCAD.Colors;

using Microsoft;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class: IExtensionApplication
    {
        /// <summary>
        /// Fills MinimumSightDistance for every entry with a stopping distance for the reverse
        /// direction. The speed profile and the elevation profile are each searched from their last
        /// entity backwards, and every grade is negated. If a log path is given, one value per
        /// entry is appended after a RITORNO header line.
        /// </summary>
        public void calcolaVisibilitaArrestoRitorno(ref List<subDatiVis> datiVis, Profile datiVel, Profile datiAlt, String classeStrada, String nfArresto)
        {
            // The writer exists only when nfArresto is non-empty, so every later write and the
            // final Close repeat that same test. The file is opened in append mode, so repeated
            // runs accumulate in it.
            StreamWriter sw_2 = null;
            if (nfArresto != "")
            {
                sw_2 = new StreamWriter(nfArresto, true);
                sw_2.WriteLine("RITORNO");
            }

            for (Int32 r = 0; r < datiVis.Count; r++)
            {
                Double vel = 0;
                Double startstation = datiVel.Entities[(datiVel.Entities.Count - 1)].StartStation;
                // Entity ranges are tested inclusively at both ends, so a station on a shared
                // boundary matches the later entity, which is met first in this backward scan. If
                // no entity covers the station, vel stays 0.
                for (Int32 v = (datiVel.Entities.Count - 1); v >= 0; v--)
                {
                    if (datiVis[r].StartStation >= datiVel.Entities[v].StartStation && datiVis[r].StartStation <= datiVel.Entities[v].EndStation)
                    {
                        Double deltaXRetta = datiVel.Entities[v].EndStation - datiVel.Entities[v].StartStation;
                        Double deltaXPunto = datiVis[r].StartStation - datiVel.Entities[v].StartStation;
                        // Linear interpolation of speed along the entity. For example, an entity
                        // from station 0 to 200 with speeds 80 and 100, at station 50, gives 80 +
                        // (20 / 200) × 50 = 85.
                        vel = datiVel.Entities[v].StartElevation + ((datiVel.Entities[v].EndElevation - datiVel.Entities[v].StartElevation) / deltaXRetta) * deltaXPunto;
                        break;
                    }
                    else
                    {
                        startstation = datiVel.Entities[v].StartStation;
                    }
                }
                Double pend = 0;
                // The grade in percent comes from the elevation entity that covers the station,
                // searched backwards like the speed. If no entity matches, pend stays 0 (flat).
                for (Int32 v = (datiAlt.Entities.Count - 1); v >= 0; v--)
                {
                    if (datiVis[r].StartStation >= datiAlt.Entities[v].StartStation && datiVis[r].StartStation <= datiAlt.Entities[v].EndStation)
                    {
                        // The last entity is the first one reached going backwards, so for curves
                        // only its GradeIn is used instead of an average.
                        if(v == (datiAlt.Entities.Count - 1))
                        {
                            switch (datiAlt.Entities[v].EntityType)
                            {
                                case ProfileEntityType.Tangent:
                                    Autodesk.Civil.DatabaseServices.ProfileTangent datoAltTg2 = (Autodesk.Civil.DatabaseServices.ProfileTangent)datiAlt.Entities[v];
                                    // Grade is a fraction, so multiplying by 100 gives percent,
                                    // and the minus sign reverses uphill and downhill for this
                                    // direction.
                                    pend = -(datoAltTg2.Grade * 100);
                                    break;
                                case ProfileEntityType.Circular:
                                    Autodesk.Civil.DatabaseServices.ProfileCircular datoAltCir2 = (Autodesk.Civil.DatabaseServices.ProfileCircular)datiAlt.Entities[v];
                                    pend = -(datoAltCir2.GradeIn * 100);
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric datoAltPa12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric)datiAlt.Entities[v];
                                    pend = -(datoAltPa12.GradeIn * 100);
                                    break;
                                case ProfileEntityType.ParabolaSymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric datoAltPs12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric)datiAlt.Entities[v];
                                    pend = -(datoAltPs12.GradeIn * 100);
                                    break;
                            }
                        }
                        else
                        {
                            switch (datiAlt.Entities[v].EntityType)
                            {
                                case ProfileEntityType.Tangent:
                                    Autodesk.Civil.DatabaseServices.ProfileTangent datoAltTg2 = (Autodesk.Civil.DatabaseServices.ProfileTangent)datiAlt.Entities[v];
                                    pend = -(datoAltTg2.Grade * 100);
                                    break;
                                case ProfileEntityType.Circular:
                                    Autodesk.Civil.DatabaseServices.ProfileCircular datoAltCir2 = (Autodesk.Civil.DatabaseServices.ProfileCircular)datiAlt.Entities[v];
                                    // On inner curves the grade is the mean of entry and exit
                                    // grades. For example, GradeIn 0.02 and GradeOut −0.04 give
                                    // −0.01, so pend becomes +1 here.
                                    pend = -((datoAltCir2.GradeIn + datoAltCir2.GradeOut) / 2) * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric datoAltPa12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric)datiAlt.Entities[v];
                                    pend = -((datoAltPa12.GradeIn + datoAltPa12.GradeOut) / 2) * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric datoAltPs12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric)datiAlt.Entities[v];
                                    pend = -((datoAltPs12.GradeIn + datoAltPs12.GradeOut) / 2) * 100;
                                    break;
                            }
                        }
                        break;
                    }
                }

                Double arresto1 = coefArresto(vel, pend, classeStrada);

                // The reaction distance is speed in m/s times a speed-dependent time in seconds.
                // At 100 km/h that is 27.78 × (2.8 − 1.0) ≈ 50.0 m, which is added to the braking
                // distance.
                Double arresto = (vel / 3.6) * (2.8 - 0.01 * vel) + arresto1;
                if (nfArresto != "") sw_2.WriteLine(arresto.ToString());


                // Writes the updated entry back at the same index r, so the list keeps its count
                // and order while the loop runs.
                subDatiVis newDatiVis = datiVis[r];
                newDatiVis.MinimumSightDistance = arresto;
                datiVis.RemoveAt(r);
                datiVis.Insert(r, newDatiVis);
            }

            if (nfArresto != "") sw_2.Close();
        }

        /// <summary>
        /// Forward counterpart of calcolaVisibilitaArrestoRitorno. Entities are scanned from the
        /// first one, grades keep their sign, and the log section is headed ANDATA.
        /// </summary>
        public void calcolaVisibilitaArresto(ref List<subDatiVis> datiVis, Profile datiVel, Profile datiAlt, String classeStrada, String nfArresto)
        {
            StreamWriter sw_2 = null;
            if (nfArresto != "")
            {
                sw_2 = new StreamWriter(nfArresto, true);
                sw_2.WriteLine("ANDATA");
            }

            for (Int32 r = 0; r < datiVis.Count; r++)
            {
                Double vel = 0;
                Double startstation = 0;
                // With inclusive ranges and a forward scan, a station on a shared boundary matches
                // the earlier entity.
                for (Int32 v = 0; v < datiVel.Entities.Count; v++)
                {
                    if (datiVis[r].StartStation >= datiVel.Entities[v].StartStation && datiVis[r].StartStation <= datiVel.Entities[v].EndStation)
                    {
                        Double deltaXRetta = datiVel.Entities[v].EndStation - datiVel.Entities[v].StartStation;
                        Double deltaXPunto = datiVis[r].StartStation - datiVel.Entities[v].StartStation;
                        vel = datiVel.Entities[v].StartElevation + ((datiVel.Entities[v].EndElevation - datiVel.Entities[v].StartElevation) / deltaXRetta) * deltaXPunto;
                        break;
                    }
                    else
                    {
                        startstation = datiVel.Entities[v].StartStation;
                    }
                }

                Double pend = 0;
                for (Int32 v = 0; v < datiAlt.Entities.Count; v++)
                {
                    if (datiVis[r].StartStation >= datiAlt.Entities[v].StartStation && datiVis[r].StartStation <= datiAlt.Entities[v].EndStation)
                    {
                        // The first entity is the first one reached going forward, so for curves
                        // only its GradeOut is used instead of an average.
                        if (v == 0)
                        {
                            switch (datiAlt.Entities[v].EntityType)
                            {
                                case ProfileEntityType.Tangent:
                                    Autodesk.Civil.DatabaseServices.ProfileTangent datoAltTg2 = (Autodesk.Civil.DatabaseServices.ProfileTangent)datiAlt.Entities[v];
                                    pend = datoAltTg2.Grade * 100;
                                    break;
                                case ProfileEntityType.Circular:
                                    Autodesk.Civil.DatabaseServices.ProfileCircular datoAltCir2 = (Autodesk.Civil.DatabaseServices.ProfileCircular)datiAlt.Entities[v];
                                    pend = datoAltCir2.GradeOut * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric datoAltPa12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric)datiAlt.Entities[v];
                                    pend = datoAltPa12.GradeOut * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric datoAltPs12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric)datiAlt.Entities[v];
                                    pend = datoAltPs12.GradeOut * 100;
                                    break;
                            }
                        }
                        else
                        {
                            switch (datiAlt.Entities[v].EntityType)
                            {
                                case ProfileEntityType.Tangent:
                                    Autodesk.Civil.DatabaseServices.ProfileTangent datoAltTg2 = (Autodesk.Civil.DatabaseServices.ProfileTangent)datiAlt.Entities[v];
                                    pend = datoAltTg2.Grade * 100;
                                    break;
                                case ProfileEntityType.Circular:
                                    Autodesk.Civil.DatabaseServices.ProfileCircular datoAltCir2 = (Autodesk.Civil.DatabaseServices.ProfileCircular)datiAlt.Entities[v];
                                    // The mean of entry and exit grades in percent. For example,
                                    // 0.02 and −0.04 give −1.
                                    pend = ((datoAltCir2.GradeIn + datoAltCir2.GradeOut) / 2) * 100;
                                    break;
                                case ProfileEntityType.ParabolaAsymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric datoAltPa12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaAsymmetric)datiAlt.Entities[v];
                                    pend = ((datoAltPa12.GradeIn + datoAltPa12.GradeOut) / 2) * 100;
                                    break;
                                case ProfileEntityType.ParabolaSymmetric:
                                    Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric datoAltPs12 = (Autodesk.Civil.DatabaseServices.ProfileParabolaSymmetric)datiAlt.Entities[v];
                                    pend = ((datoAltPs12.GradeIn + datoAltPs12.GradeOut) / 2) * 100;
                                    break;
                            }
                        }
                        break;
                    }
                }

                Double arresto1 = coefArresto(vel, pend, classeStrada);

                // Same reaction-plus-braking sum as the reverse method, using this direction's
                // speed and grade.
                Double arresto = (vel / 3.6) * (2.8 - 0.01 * vel) + arresto1;
                if (nfArresto != "") sw_2.WriteLine(arresto.ToString());

                subDatiVis newDatiVis = datiVis[r];
                newDatiVis.MinimumSightDistance = arresto;
                datiVis.RemoveAt(r);
                datiVis.Insert(r, newDatiVis);
            }

            if (nfArresto != "") sw_2.Close();
        }

        /// <summary>
        /// Returns a braking distance from speed vel (km/h) to near zero on grade pend (%). It
        /// loads the friction table for classeStrada from the road-class XML file, then integrates
        /// numerically over speed, adding air resistance through Bb.
        /// </summary>
        public double coefArresto(Double vel, Double pend, String classeStrada)
        {
            Double coefA = 0;

            Double fl = 2.8 - 0.01 * vel;
            Double velMS = vel / 3.6 * fl;                      // velocità iniziale
            double raggiod = 1.15;
            double aa2 = 0.35;                      // area frontale veicolo (m2p)
            double cc = 2.1;                        // fattore attrito veicolo
            double g = 1250;                        // peso del veicolo
            // The air-resistance factor works out to 0.5 / 12.96 × 1.15 × 0.35 × 2.1 / 1250 ≈
            // 2.61e-5, the same constant that appears in coefArresto_2019.
            double Bb = (0.5 / Math.Pow(3.6, 2)) * raggiod * aa2 * cc / g;

            List<flv> listFl = new List<flv>();

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
                {
                    // A null XmlResolver stops the reader from resolving external resources such
                    // as DTDs.
                    reader.XmlResolver = null;
                    Boolean classe = false;
                    // Reads classe elements in document order until one whose descrizione
                    // attribute matches. Setting classe to true after the first match ends the
                    // outer loop.
                    while (reader.ReadToFollowing("classe") && classe == false)
                    {
                        if (classe == false)
                        {
                            if (reader.GetAttribute("descrizione") == classeStrada)
                            {
                                Boolean arrClasse = false;
                                while (reader.Read() && arrClasse == false)
                                {
                                    if (arrClasse == false)
                                    {
                                        if (reader.NodeType == XmlNodeType.Element)
                                        {
                                            Boolean readToFollowing = false;
                                            switch (reader.Name)
                                            {
                                                // Inside an flv element, each valore child adds one
                                                // table row. Reading stops at any other element, and
                                                // a nested classe element also ends the scan of the
                                                // matched class.
                                                case "flv":
                                                    while (reader.Read() && readToFollowing == false)
                                                    {
                                                        if (reader.NodeType == XmlNodeType.Element)
                                                        {
                                                            if (reader.Name == "valore")
                                                            {
                                                                flv tmpFl = new flv();
                                                                tmpFl.num = reader.GetAttribute("nome");
                                                                // ReadToFollowing moves to the next fl and then the
                                                                // next v element in document order, so within each
                                                                // valore the fl value must come before v.
                                                                reader.ReadToFollowing("fl");
                                                                tmpFl.fl = reader.ReadElementContentAsDouble();
                                                                reader.ReadToFollowing("v");
                                                                tmpFl.v = reader.ReadElementContentAsDouble();

                                                                listFl.Add(tmpFl);
                                                            }
                                                            else if (reader.Name == "classe")
                                                            {
                                                                readToFollowing = true;
                                                                arrClasse = true;
                                                            }
                                                            else
                                                            {
                                                                readToFollowing = true;
                                                            }
                                                        }
                                                    }
                                                    break;
                                                case "classe":
                                                    arrClasse = true;
                                                    break;
                                            }
                                        }
                                    }
                                }
                                classe = true;
                            }
                        }
                    }
                }
            }
            catch (SystemException exe)
            {
                // A read or parse failure only prints a message. listFl keeps whatever rows were
                // already added and may be empty, in which case leggeFL returns 0 for every speed.
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + Convert.ToChar(10));
            }

            

            // Trapezoidal integration over 199 equal speed steps of vel / 200, from vel down to
            // vel / 200. At 100 km/h the steps are 0.5 km/h, and the strip between 0 and 0.5 km/h
            // is not added.
            for (Int32 i = 200; i > 1; i--)
            {
                Double deltaV = vel / 200 * i;
                Double deltaV2 = vel / 200 * (i - 1);

                Double fl1 = leggeFL(deltaV, listFl);
                // The integrand is v / (3.6² × (9.81 × (friction + grade) + Bb × v²)). Dividing by
                // 3.6² converts the km/h product v·dv into m²/s², and a positive pend enlarges the
                // denominator and shortens braking.
                Double frenata1 = 1 / Math.Pow(3.6, 2) * deltaV / (9.81 * (fl1 + pend / 100) + Bb * Math.Pow(deltaV, 2));

                Double fl2 = leggeFL(deltaV2, listFl);
                Double frenata2 = 1 / Math.Pow(3.6, 2) * deltaV2 / (9.81 * (fl2 + pend / 100) + Bb * Math.Pow(deltaV2, 2));

                // The trapezoid area is the mean of the integrand at both ends times the step
                // width deltaV − deltaV2.
                Double deltaX = (frenata1 + frenata2) / 2 * (deltaV - deltaV2);
                coefA += deltaX;
            }

            return coefA;
        }
        /// <summary>
        /// Returns the friction for speed vel from the table, assuming rows ordered by descending
        /// v. An exact match returns its fl, and a speed above the first row returns the first
        /// row's fl. A speed below every row's v leaves the result at 0, as does an empty list.
        /// </summary>
        public Double leggeFL(Double vel, List<flv> fl)
        {
            Double res = 0;

            for (Int32 i = 0; i < fl.Count; i++)
            {
                if (fl[i].v == vel)
                {
                    res = fl[i].fl;
                    break;
                }
                else if (fl[i].v < vel)
                {
                    if (i == 0) res = fl[0].fl;
                    else res = fl[i].fl - (vel - fl[i].v) * ((fl[i].fl - fl[i - 1].fl) / (fl[i - 1].v - fl[i].v));
                    break;
                }
            }

            return res;
        }
        /// <summary>
        /// An alternative braking sum that uses fixed friction polynomials instead of the XML
        /// table. It adds one term per whole km/h from the truncated speed down to 1, so 99.7
        /// becomes 99 terms, and any vel below 1 returns 0.
        /// </summary>
        public double coefArresto_2019(Double vel, Double pend, String classeStrada)
        {
            Double coefA = 0;

            for (Int32 i = (Int32)vel; i > 0; i--)
            {
                if (classeStrada == "A")
                {
                    // Road class A uses its own cubic friction polynomial, and any other class
                    // uses the second polynomial below. The ((poly × 100 + pend) / 100) form
                    // equals poly + pend / 100.
                    coefA += i / (9.81 * (((4 * Math.Pow(10, -8) * Math.Pow(i, 3) + 5 * Math.Pow(10, -6) * Math.Pow(i, 2) - 0.004 * i + 0.7187) * 100 + pend) / 100) + 2.61 * Math.Pow(10, -5) * Math.Pow(i, 2));
                }
                else
                {
                    coefA += i / (9.81 * (((2 * Math.Pow(10, -7) * Math.Pow(i, 3) - 4 * Math.Pow(10, -5) * Math.Pow(i, 2) - 0.0003 * i + 0.4851) * 100 + pend) / 100) + 2.61 * Math.Pow(10, -5) * Math.Pow(i, 2));
                }
            }

            return coefA;
        }

        /// <summary>
        /// Sets MinimumSightDistance to the speed interpolated at each station times coef, scanning
        /// entities from the first. Entries whose station no entity covers are left unchanged.
        /// </summary>
        public void calcolaVisibilita(ref List<subDatiVis> datiVis, Profile datiVel, Double coef)
        {
            for (Int32 r = 0; r < datiVis.Count; r++)
            {
                Double startstation = 0;
                for (Int32 v = 0; v < datiVel.Entities.Count; v++)
                {
                    if (datiVis[r].StartStation >= datiVel.Entities[v].StartStation && datiVis[r].StartStation <= datiVel.Entities[v].EndStation)
                    {
                        subDatiVis newDatiVis = datiVis[r];

                        Double deltaXRetta = datiVel.Entities[v].EndStation - datiVel.Entities[v].StartStation;
                        Double deltaXPunto = datiVis[r].StartStation - datiVel.Entities[v].StartStation;
                        Double y = datiVel.Entities[v].StartElevation + ((datiVel.Entities[v].EndElevation - datiVel.Entities[v].StartElevation) / deltaXRetta) * deltaXPunto;
                        // For example, an interpolated speed of 85 with coef 1.5 gives a minimum
                        // sight distance of 127.5.
                        Double valore = y * coef;

                        newDatiVis.MinimumSightDistance = valore;
                        datiVis.RemoveAt(r);
                        datiVis.Insert(r, newDatiVis);
                        break;
                    }
                    else
                    {
                        startstation = datiVel.Entities[v].StartStation;
                    }
                }
            }
        }
        /// <summary>
        /// Same as calcolaVisibilita but scanning entities from the last. The only difference is
        /// that a station on a shared boundary takes the later entity's speed.
        /// </summary>
        public void calcolaVisibilitaRitorno(ref List<subDatiVis> datiVis, Profile datiVel, Double coef)
        {
            for (Int32 r = 0; r < datiVis.Count; r++)
            {
                Double startstation = datiVel.Entities[(datiVel.Entities.Count - 1)].StartStation;
                for (Int32 v = (datiVel.Entities.Count - 1); v >= 0; v--)
                {
                    if (datiVis[r].StartStation >= datiVel.Entities[v].StartStation && datiVis[r].StartStation <= datiVel.Entities[v].EndStation)
                    {
                        subDatiVis newDatiVis = datiVis[r];

                        Double deltaXRetta = datiVel.Entities[v].EndStation - datiVel.Entities[v].StartStation;
                        Double deltaXPunto = datiVis[r].StartStation - datiVel.Entities[v].StartStation;
                        Double y = datiVel.Entities[v].StartElevation + ((datiVel.Entities[v].EndElevation - datiVel.Entities[v].StartElevation) / deltaXRetta) * deltaXPunto;
                        Double valore = y * coef;

                        newDatiVis.MinimumSightDistance = valore;
                        datiVis.RemoveAt(r);
                        datiVis.Insert(r, newDatiVis);
                        break;
                    }
                    else
                    {
                        startstation = datiVel.Entities[v].StartStation;
                    }
                }
            }
        }
        /// <summary>
        /// Parses a comma-separated sight-distance report into entries with station and sight
        /// distance, and sets every minimum to 0. A missing file gives an empty list. On a parse or
        /// format error, a message is printed and the entries read so far are returned.
        /// </summary>
        public List<subDatiVis> leggeReportVis(String nomefile)
        {
            List<subDatiVis> datiVis = new List<subDatiVis>();

            try
            {
                if (File.Exists(nomefile))
                {
                    using (StreamReader sr = new StreamReader(nomefile, System.Text.Encoding.Default))
                    {
                        string line;
                        // Skips the header up to and including the first line starting with
                        // Station. If no such line exists the reader is at end of file, and the
                        // data loop reads nothing.
                        while (true)
                        {
                            line = sr.ReadLine();
                            if (line == null)
                            {
                                break;
                            }
                            if (line.StartsWith("Station"))
                            {
                                break;
                            }
                        }

                        // −1 marks that no No-row distance has been read yet.
                        Double tmpS = -1;
                        while ((line = sr.ReadLine()) != null)
                        {
                            subDatiVis temp = new subDatiVis();

                            String[] parsedLine = line.Split(',');
                            // The "m" unit and the "+" separator are removed, so "1+250.00m"
                            // becomes 1250.00. The parse uses a dot as the decimal
                            // separator.
                            temp.StartStation = Convert.ToDouble(parsedLine[0].Replace("m", "").Replace("+", ""), CultureInfo.InvariantCulture);

                            // For rows whose last field is No, the sight distance of the first
                            // such row is reused for every later No row, because tmpS is set once
                            // and never reset. For example, No rows showing 85.00m and then
                            // 120.00m both get 85.
                            if (parsedLine[parsedLine.Length - 1].Equals("No"))
                            {
                                if (tmpS == -1)
                                {
                                    tmpS = Convert.ToDouble(parsedLine[1].Replace("m", ""), CultureInfo.InvariantCulture);
                                }
                                temp.SightDistance = tmpS;
                            }
                            else
                            {
                                // Any other last field keeps the row's own distance, taken from
                                // the second column with the m unit removed.
                                temp.SightDistance = Convert.ToDouble(parsedLine[1].Replace("m", ""), CultureInfo.InvariantCulture);
                            }
                            temp.MinimumSightDistance = 0;

                            datiVis.Add(temp);
                        }
                        sr.Close();
                    }
                }
            }
            catch (SystemException exe)
            {
                m_Editor.WriteMessage("Errore lettura report: " + exe.Message + Convert.ToChar(10));
            }

            return datiVis;
        }

        /// <summary>
        /// Prompts with the given label until the user picks a Profile, then returns it opened
        /// through a transaction that is committed. If the prompt result has a null ObjectId, or an
        /// exception is caught, null is returned.
        /// </summary>
        public Profile selDiagramma(String tipo)
        {
            Profile diagramma = null;
            try
            {
                PromptEntityOptions peo1 = new PromptEntityOptions("\n" + tipo + ": ");
                peo1.SetRejectMessage("\nLa selezione deve essere un profilo:\n");
                // Passing false as exactMatch also accepts classes derived from Profile.
                peo1.AddAllowedClass(typeof(Profile), false);

                PromptEntityResult per2 = m_Editor.GetEntity(peo1);

                if (per2.ObjectId.IsNull == false)
                {
                    using (Transaction myT = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        ObjectId entObj = per2.ObjectId;
                        // The as cast gives null for anything that is not a Profile, although the
                        // prompt already filters by class.
                        diagramma = myT.GetObject(entObj, OpenMode.ForWrite) as Profile;
                        myT.Commit();
                    }
                }
            }
            catch (SystemException exe)
            {
                m_Editor.WriteMessage("Errore lettura profilo: " + exe.Message + Convert.ToChar(10));
            }

            return diagramma;
        }
    }
}
