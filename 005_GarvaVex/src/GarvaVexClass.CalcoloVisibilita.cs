/*
 * Computes sight and stopping distance values for road alignments in AutoCAD Civil 3D and reads
 * the data they need. One method maps speed to a fixed sight distance by steps. Two methods
 * compute a stopping distance: one integrates numerically using a friction table read from the
 * road-class XML file, and the other sums a closed formula over whole speeds. leggeReportVis turns
 * a sight-distance CSV report into a subDatiVis list. calcolaVisibilita and
 * calcolaVisibilitaRitorno fill that list's MinimumSightDistance from a Profile, such as the one
 * selDiagramma asks the user to pick. Messages go to m_Editor, and coefVel and accG are class
 * fields shared by the stopping-distance methods.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

namespace GarvaVex
{
    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// Returns a step value by speed: 30 or less gives 25, up to 40 gives 35, and so on, and
        /// every speed above 70 gives 115. Example: vel 55 falls in the step above 50 and up to 60,
        /// so it returns 70.
        /// </summary>
        public double distMinVisRampe(double vel)
        {
            double temp = 0;
            if (vel <= 30) temp = 25;
            else if (vel <= 40) temp = 35;
            else if (vel <= 50) temp = 50;
            else if (vel <= 60) temp = 70;
            else if (vel <= 70) temp = 90;
            else if (vel <= 80) temp = 115;
            else if (vel > 80) temp = 115;

            return temp;
        }

        /// <summary>
        /// Reads the fl/v table for classeStrada, then uses the trapezoid rule in 199 equal strips
        /// to integrate v / (accG·(fl(v) + pend/100) + coefB·v²), scaled by 1/coefVel², over speeds
        /// from vel/200 up to vel.
        /// </summary>
        public double coefArresto(double vel, double pend, string classeStrada)
        {
            double tot = 0;

            vel = Math.Round(vel, 1);
            double Cx = 1.15;
            double S = 0.35;
            double kg = 2.1;
            double pp = 1250;
            // coefB multiplies v² in the integrand's denominator. It is computed once from the
            // four constants above and coefVel.
            double coefB = 0.5 / Math.Pow(coefVel, 2) * Cx * S * kg / pp;

            List<flv> fl = new List<flv>();

            try
            {
                // Expects classe elements with a descrizione attribute, each holding an flv
                // element with valore children that carry a nome attribute and fl and v children.
                // If reading fails, fl keeps whatever entries were read before the error. With an
                // empty fl, leggeFL returns 0, so only the grade and v² terms remain.
                using (XmlTextReader xtrArchivio = new XmlTextReader(nomefile_classi_stradali))
                {
                    bool esci = false;
                    while (xtrArchivio.ReadToFollowing("classe") && !esci)
                    {
                        if (xtrArchivio.GetAttribute("descrizione") == classeStrada)
                        {
                            bool esci2 = false;
                            // In the matching class, an flv element starts collecting entries. A
                            // later classe element means the next class has begun, so the scan
                            // ends.
                            while (xtrArchivio.Read() && !esci2)
                            {
                                if (xtrArchivio.NodeType == XmlNodeType.Element)
                                {
                                    switch (xtrArchivio.Name)
                                    {
                                        case "flv":
                                            bool esci3 = false;
                                            // Each valore adds one entry, and any other element
                                            // ends the flv section. A classe element also ends the
                                            // outer scan.
                                            while (xtrArchivio.Read() && !esci3)
                                            {
                                                if (xtrArchivio.NodeType == XmlNodeType.Element)
                                                {
                                                    if (xtrArchivio.Name == "valore")
                                                    {
                                                        flv f = new flv();
                                                        f.num = xtrArchivio.GetAttribute("nome");
                                                        // leggeFL expects descending v, so the valore
                                                        // entries must appear in that order in the file.
                                                        xtrArchivio.ReadToFollowing("fl");
                                                        f.fl = xtrArchivio.ReadElementContentAsDouble();
                                                        xtrArchivio.ReadToFollowing("v");
                                                        f.v = xtrArchivio.ReadElementContentAsDouble();
                                                        fl.Add(f);
                                                    }
                                                    else if (xtrArchivio.Name == "classe")
                                                    {
                                                        esci3 = true;
                                                        esci2 = true;
                                                    }
                                                    else esci3 = true;
                                                }
                                            }
                                            break;
                                        case "classe":
                                            esci2 = true;
                                            break;
                                    }
                                }
                            }
                            // Only the first class whose descrizione matches is read.
                            esci = true;
                        }
                    }
                }
            }
            catch (SystemException)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + Convert.ToChar(10));
            }

            // Example with vel 100: the g = 200 strip runs from 100 to 99.5 and the g = 2 strip
            // runs from 1.0 to 0.5. Together the strips cover 0.5 to 100.
            for (int g = 200; g > 1; g--)
            {
                double velp = vel / 200 * g;
                double velpp = vel / 200 * (g - 1);

                double app_flp = leggeFL(velp, fl);
                // pend is a percentage: pend −4 with fl 0.35 gives 0.31 inside the accG term.
                double fsp = 1 / Math.Pow(coefVel, 2) * velp / ((accG * (app_flp + pend / 100) + coefB * Math.Pow(velp, 2)));
                double app_flpp = leggeFL(velpp, fl);
                double fspp = 1 / Math.Pow(coefVel, 2) * velpp / ((accG * (app_flpp + pend / 100) + coefB * Math.Pow(velpp, 2)));

                // Each strip adds the mean of the integrand at its two ends times the strip width.
                double integ = (fsp + fspp) / 2 * (velp - velpp);
                tot = tot + integ;
            }
            return tot;
        }

        /// <summary>
        /// Expects fl ordered by descending v. It returns the fl of the first exact match, or
        /// interpolates linearly between the first entry below vel and the one before it. It
        /// returns 0 when fl is empty or when vel is below every v. Example: with (v 100, fl 0.30)
        /// and (v 80, fl 0.40), vel 90 gives 0.40 − 10·(0.10/20) = 0.35. A vel above the first v
        /// gives the first fl.
        /// </summary>
        public double leggeFL(double vel, List<flv> fl)
        {
            double temp = 0;
            for (int i = 0; i < fl.Count; i++)
            {
                if (fl[i].v == vel)
                {
                    temp = fl[i].fl;
                    break;
                }
                else if (fl[i].v < vel)
                {
                    if (i == 0)
                    {
                        temp = fl[i].fl;
                        break;
                    }
                    temp = fl[i].fl - ((vel - fl[i].v) * ((fl[i].fl - fl[i - 1].fl) / (fl[i - 1].v - fl[i].v)));
                    break;
                }
            }
            return temp;
        }

        /// <summary>
        /// Adds the integrand at every whole speed from (int)vel down to 1, instead of reading a
        /// table. Class "A" uses one cubic polynomial for friction, and every other class uses
        /// another. Example: vel 50.7 gives 50 terms. A vel below 1 returns 0. No coefVel scaling
        /// is applied, and the v² coefficient is fixed.
        /// </summary>
        public double coefArresto_2019(double vel, double pend, string classeStrada)
        {
            double tot = 0;
            int i = 0;
            for (i = (int)vel; i > 0; i--)
            {
                if (classeStrada == "A")
                {
                    // Multiplying the polynomial by 100, adding pend and dividing by 100 gives
                    // polynomial + pend/100.
                    tot = tot + i / (accG * (((4 * Math.Pow(10, -8) * Math.Pow(i, 3) + 5 * Math.Pow(10, -6) * Math.Pow(i, 2) - 0.004 * i + 0.7187) * 100 + pend) / 100) + 2.61 * Math.Pow(10, -5) * Math.Pow(i, 2));
                }
                else
                {
                    tot = tot + i / (accG * (((2 * Math.Pow(10, -7) * Math.Pow(i, 3) - 4 * Math.Pow(10, -5) * Math.Pow(i, 2) - 0.0003 * i + 0.4851) * 100 + pend) / 100) + 2.61 * Math.Pow(10, -5) * Math.Pow(i, 2));
                }
            }
            return tot;
        }

        /// <summary>
        /// For each entry, takes the first profile entity whose station range contains StartStation
        /// and interpolates linearly between its start and end elevations. It stores that value
        /// times coef. Example: an entity from 100 to 200 with elevations 60 to 80 gives 70 at
        /// station 150. Entries outside every entity keep their value.
        /// </summary>
        public void calcolaVisibilita(ref List<subDatiVis> datiVis, Profile datiVel, double coef)
        {
            for (int j = 0; j < datiVis.Count; j++)
            {
                for (int i = 0; i < datiVel.Entities.Count; i++)
                {
                    if (datiVis[j].StartStation >= datiVel.Entities[i].StartStation && datiVis[j].StartStation <= datiVel.Entities[i].EndStation)
                    {
                        subDatiVis temp = datiVis[j];
                        double lung = datiVel.Entities[i].EndStation - datiVel.Entities[i].StartStation;
                        double progr = datiVis[j].StartStation - datiVel.Entities[i].StartStation;
                        double quota_temp = (datiVel.Entities[i].StartElevation + (datiVel.Entities[i].EndElevation - datiVel.Entities[i].StartElevation) / lung * progr) * coef;
                        temp.MinimumSightDistance = quota_temp;
                        // The changed copy goes back at index j, so the list's order and count
                        // stay the same.
                        datiVis.RemoveAt(j);
                        datiVis.Insert(j, temp);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Works like calcolaVisibilita but searches the entities from last to first. At a station
        /// shared by two entities, this method uses the later entity, while calcolaVisibilita uses
        /// the earlier one.
        /// </summary>
        public void calcolaVisibilitaRitorno(ref List<subDatiVis> datiVis, Profile datiVel, double coef)
        {
            for (int j = 0; j < datiVis.Count; j++)
            {
                for (int i = datiVel.Entities.Count - 1; i >= 0; i--)
                {
                    if (datiVis[j].StartStation >= datiVel.Entities[i].StartStation && datiVis[j].StartStation <= datiVel.Entities[i].EndStation)
                    {
                        subDatiVis temp = datiVis[j];
                        double lung = datiVel.Entities[i].EndStation - datiVel.Entities[i].StartStation;
                        double progr = datiVis[j].StartStation - datiVel.Entities[i].StartStation;
                        double quota_temp = datiVel.Entities[i].StartElevation + (datiVel.Entities[i].EndElevation - datiVel.Entities[i].StartElevation) / lung * progr;
                        temp.MinimumSightDistance = quota_temp * coef;
                        datiVis.RemoveAt(j);
                        datiVis.Insert(j, temp);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// A missing file gives an empty list.
        /// </summary>
        public List<subDatiVis> leggeReportVis(string nomefile)
        {
            List<subDatiVis> datiVis = new List<subDatiVis>();
            try
            {
                if (File.Exists(nomefile))
                {
                    StreamReader sr = new StreamReader(nomefile, Encoding.Default);
                    string line = sr.ReadLine();
                    // Skips every line up to the header starting with "Station". If there is no
                    // header, line is null, the next ReadLine also returns null, and the list
                    // stays empty.
                    while (line != null)
                    {
                        if (line.StartsWith("Station")) break;

                        line = sr.ReadLine();
                    }
                    double prima = -1;
                    while ((line = sr.ReadLine()) != null)
                    {
                        //Station,Sight Distance (m),Daytime,Available,Section,Horizontal Sight,Operating Speed (km/h),Problem
                        string[] splitted = line.Split(new char[] { ',' });
                        subDatiVis temp = new subDatiVis();
                        // Removing "m" and "+" turns a station like "1+250.00m" into 1250.00. The
                        // parse uses the invariant culture.
                        temp.StartStation = Convert.ToDouble(splitted[0].Replace("m", "").Replace("+", ""), CultureInfo.InvariantCulture);
                        // Rows whose last column is "No" all reuse the sight distance of the first
                        // such row. Example: "No" 120, "Yes" 90, "No" 150 give 120, 90, 120.
                        if (splitted[splitted.Length - 1].Equals("No"))
                        {
                            if (prima == -1) prima = Convert.ToDouble(splitted[1].Replace("m", ""), CultureInfo.InvariantCulture);
                            temp.SightDistance = prima;
                        }
                        else temp.SightDistance = Convert.ToDouble(splitted[1].Replace("m", ""), CultureInfo.InvariantCulture);
                        // Starts at 0. The calcolaVisibilita methods are what set this field.
                        temp.MinimumSightDistance = 0;

                        datiVis.Add(temp);
                    }
                    sr.Close();
                }
            }
            catch (SystemException ex)
            {
                // A parse error lands here, and the rows parsed before it are still returned.
                m_Editor.WriteMessage("Errore lettura report: " + ex.Message + Convert.ToChar(10));
            }

            return datiVis;
        }

        /// <summary>
        /// Prompts with tipo and returns the picked Profile opened for read. It returns null when
        /// nothing is picked or an error occurs.
        /// </summary>
        public Profile selDiagramma(string tipo)
        {
            Profile temp = null;
            try
            {
                PromptEntityOptions peo = new PromptEntityOptions("\n" + tipo + ": ");
                peo.SetRejectMessage("\nLa selezione deve essere un profilo:\n");
                // false also accepts classes derived from Profile.
                peo.AddAllowedClass(typeof(Profile), false);
                PromptEntityResult per = m_Editor.GetEntity(peo);
                if (!per.ObjectId.IsNull)
                {
                    using (Transaction trans = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction())
                    {
                        ObjectId entId = per.ObjectId;
                        temp = trans.GetObject(entId, OpenMode.ForRead) as Profile;
                        trans.Commit();
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore lettura profilo: " + ex.Message + Convert.ToChar(10));
            }
            return temp;
        }
    }
}
