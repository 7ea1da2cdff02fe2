/*
 * Works out a design speed for an alignment piece from a road-class table read from XML. It also
 * cuts the current alignment's line and arc pieces into stretches bounded by its design-speed
 * stations. calcolaVP reads one class's speed limits, radius limits, superelevation range and
 * friction-versus-speed table from the file named by nomefile_classi_stradali. It then picks a
 * speed either from the radius or from the entry/exit mode, and leggeFT interpolates the friction
 * table inside its speed iteration. recuperaNextSubEnt and recuperaPreviousSubEnt walk
 * m_Alignment's entities in order and skip spirals; the shared RECALCULATEDS field decides whether
 * pieces are split at DesignSpeeds stations or taken whole, and aggiungiSubEnt appends each
 * piece's remaining tail. settaAltezze works inside whatever transaction is on top of
 * m_TransactionManager, so the caller must have one open.
 */
using System;
using System.Collections.Generic;
using System.IO.IsolatedStorage;
using Civil = Autodesk.Civil.ApplicationServices;
using Acad = Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Publishing;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;

#pragma warning disable CS8618 // Non-nullable field must contain a value when exiting constructor.
#pragma warning disable CS8604 // Possible null reference argument.
#pragma warning disable CS8602 // Possible null reference argument.
#pragma warning disable CA1416 // Possible null reference argument.
#pragma warning disable IDE1006
#pragma warning disable CS8600 // Possible null reference argument.

namespace GarvaVex
{
    public partial class GarvaVexClass:IExtensionApplication
    {

        /// <summary>
        /// Returns a design speed, in km/h per the formula below, for a piece of radius Radius,
        /// where 0 stands for a straight. With tipoCalcolo "S", or with "R" and an empty entPU, the
        /// speed follows from the radius. With "R" and entPU "P" or "U" it is the class's entry or
        /// exit speed. Any other combination returns 0. The class file is opened and parsed again
        /// on every call, so edits to it take effect at the next call.
        /// </summary>
        public double calcolaVP(double Radius, string roadClass, string tipoCalcolo, string entPU)

        {
            // Every class value starts at 0. A class name that is not in the file therefore gives
            // 0 in every mode, because VpMax, VpIN and VpOUT all stay 0 and a positive radius is
            // never below RMin 0. A read that fails partway leaves only the values after the
            // failure at 0.
            double velProgetto = 0.0;
            double qCurva = 0.0;
            double vpMin = 0.0;
            double vpMax = 0.0;
            double vpIn = 0.0;
            double vpOut = 0.0;
            double rMin = 0.0;
            double rMax25 = 0.0;
            double rMax = 0.0;
            double qMax = 0.0;
            double qMin = 0.0;
            // listatcg_ftv receives the friction-versus-speed pairs that leggeFT interpolates.
            // listratcg_r receives the radius/value pairs of the rv block.
            List<raggio> listratcg_r = new List<raggio>();
            List<ftv> listatcg_ftv = new List<ftv>();
            try
            {
                // The reader is forward-only, and both ReadToFollowing and
                // ReadElementContentAsDouble move it past what they consume. Every loop below
                // therefore depends on where the previous call left the reader.
                using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
                {
                    // With no resolver, the reader does not fetch DTDs or external entities that
                    // the file refers to.
                    reader.XmlResolver = null;
                    bool endfile = false;
                    // ReadToFollowing jumps to the next classe element anywhere ahead. Once the
                    // requested class has been read, endfile stops the scan, so the first class
                    // with a matching description wins and later duplicates are ignored.
                    while ((reader.ReadToFollowing("classe")) && (!endfile))
                    {

                        // The match is an exact, case-sensitive comparison. A classe without a
                        // descrizione attribute yields null and never matches a non-null
                        // roadClass.
                        if (reader.GetAttribute("descrizione") == roadClass)
                        {
                            bool endelemento = false;
                            // Walks the children of the matched class in document order, so the
                            // value elements may appear in any order. The walk stops at the next
                            // classe start tag or at the end of the document.
                            while (reader.Read() && (!endelemento))
                            {
                                if (reader.NodeType == XmlNodeType.Element)
                                {
                                    switch (reader.Name)
                                    {
                                        // ReadElementContentAsDouble parses with XML number rules,
                                        // a dot as the decimal separator, whatever the user's
                                        // culture. Text that does not parse raises an exception
                                        // derived from SystemException, which the outer catch
                                        // reports.
                                        case "VpMin":
                                            vpMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax":
                                            vpMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpMax25":
                                            reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpIN":
                                            vpIn = reader.ReadElementContentAsDouble();
                                            break;
                                        case "VpOUT":
                                            vpOut = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMin":
                                            rMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax":
                                            rMax = reader.ReadElementContentAsDouble();
                                            break;
                                        case "RMax25":
                                            rMax25 = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMin":
                                            qMin = reader.ReadElementContentAsDouble();
                                            break;
                                        case "QMax":
                                            qMax = reader.ReadElementContentAsDouble();
                                            break;
                                        // The rv block is read entry by entry until its own
                                        // closing tag. Each valore supplies a name attribute and
                                        // the r and v children that follow it.
                                        case "rv":
                                            bool endrv = false;
                                            while ((reader.Read()) && (!endrv))
                                            {
                                                if (reader.NodeType == XmlNodeType.Element)
                                                {
                                                    if (reader.Name == "valore")
                                                    {
                                                        raggio mrggio;
                                                        mrggio.num = reader.GetAttribute("nome");
                                                        // Each valore must contain r and then v, in that
                                                        // order. ReadToFollowing searches forward through
                                                        // the rest of the document, not only inside the
                                                        // current element.
                                                        reader.ReadToFollowing("r");
                                                        mrggio.r = reader.ReadElementContentAsDouble();
                                                        reader.ReadToFollowing("v");
                                                        mrggio.f = reader.ReadElementContentAsDouble();
                                                        listratcg_r.Add(mrggio);
                                                    }
                                                }
                                                else if (reader.NodeType == XmlNodeType.EndElement)
                                                {
                                                    // Only the closing rv tag ends this block; elements
                                                    // other than valore inside it are passed over.
                                                    if (reader.Name == "rv") { endrv = true; }
                                                }

                                            }
                                            break;
                                        // Unlike rv, the ftv block has no end-tag check. It ends
                                        // at the first element after its entries that is not a
                                        // valore.
                                        case "ftv":
                                            bool endftv = false;
                                            while ((reader.Read()) && (!endftv))
                                            {
                                                if (reader.NodeType == XmlNodeType.Element)
                                                {
                                                    if (reader.Name == "valore")
                                                    {
                                                        ftv mftv;
                                                        mftv.num = reader.GetAttribute("nome");
                                                        reader.ReadToFollowing("ft");
                                                        mftv.ft = reader.ReadElementContentAsDouble();
                                                        reader.ReadToFollowing("v");
                                                        mftv.v = reader.ReadElementContentAsDouble();
                                                        listatcg_ftv.Add(mftv);
                                                    }
                                                    else if (reader.Name == "classe")
                                                    {
                                                        // The next class's start tag ends both the friction
                                                        // table and the requested class.
                                                        endftv = true;
                                                        endelemento = true;

                                                    }
                                                    else
                                                    {
                                                        // Any other element ends the friction table, and the
                                                        // outer loop then carries on through the rest of
                                                        // this class.
                                                        endftv = true;
                                                    }
                                                }
                                            }
                                            break;
                                        case "classe":
                                            // A following class's start tag marks the end of the
                                            // requested class's data.
                                            endelemento = true;
                                            break;
                                    }
                                }
                            }
                            // Set even when the class runs to the end of the file rather than to
                            // another classe tag.
                            endfile = true;
                        }
                    }
                }

            }
            catch (System.SystemException e)
            {
                // The failure is only reported. The speed is still computed, from whatever was
                // read before the error and zeros for the rest.
                m_Editor.WriteMessage("Errore lettura file configurazione classi stradali!" + Convert.ToChar(10));
            }

            // Radius-driven mode: "S" always, and "R" only when no entry/exit flag is given.
            if (tipoCalcolo == "S" || (tipoCalcolo == "R" && entPU == ""))
            {
                // A zero radius is taken as a straight and gets the class maximum at once, with no
                // RMin check and no superelevation.
                if (Radius == 0)
                {//il tracciato è un rettilineo
                    velProgetto = vpMax;
                }
                else
                {
                    int i = 1;
                    // A radius under the class minimum is rejected and the speed stays 0. The same
                    // text goes both to the errore field for the caller and to the command line.
                    if (Radius < rMin)
                    {//calcolo Vp Errore
                        velProgetto = 0.0;
                        // errore is overwritten with this message, not appended to, so only the
                        // latest rejection is kept.
                        errore = "Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + rMin.ToString() + "), velocità = 0\n";
                        m_Editor.WriteMessage("Errore calcolo velocità: raggio curvatura tracciato (" + Radius.ToString() + ") inferiore a normativa (" + rMin.ToString() + "), velocità = 0!" + Convert.ToChar(10).ToString());
                    }
                    else
                    {
                        foreach (raggio r_a in listratcg_r)
                        {
                            if (Radius < r_a.r) { break; };
                            if (i == listratcg_r.Count) { break; };
                            i = i + 1;
                        }
                        //end foreach
                    }
                    // Superelevation q, in percent: qMax up to RMax, qMin beyond RMax25, and in
                    // between a straight-line blend of log q against log R.
                    if (Radius <= rMax)
                    {
                        qCurva = qMax;
                    }
                    else if (Radius <= Convert.ToDouble(rMax25))
                    {
                        // Example with qMax 7, qMin 2.5, RMax 100, RMax25 1000 and Radius 316.2.
                        // log10 of the radius lies halfway between 2 and 3, so q is the geometric
                        // mean of 7 and 2.5, about 4.18. At Radius = RMax the formula gives qMax
                        // and at RMax25 it gives qMin, so q joins the branches on either side. The
                        // /100 and *100 cancel, so q stays in percent.
                        qCurva = Math.Pow(10, Math.Log10(qMin / 100) + (Math.Log10(qMax / 100) - Math.Log10(qMin / 100)) * (Math.Log10(rMax25) - Math.Log10(Radius)) / (Math.Log10(rMax25) - Math.Log10(rMax))) * 100;
                    }
                    else
                    {
                        qCurva = qMin;
                    }
                    // Speed comes from V = sqrt(127 × R × (q/100 + ft)), with V in km/h and R in
                    // m. Friction ft itself depends on V, so the formula is repeated until V
                    // changes by no more than 0.1. A radius exactly equal to rMin also uses the
                    // formula, unless rMax is less than or equal to rMin.
                    if (Radius < rMax && Radius >= rMin)
                    {
                        // The first friction lookup uses vpMax as the starting guess for the
                        // speed, since no estimate exists yet.
                        double ft = leggeFT(vpMax, listatcg_ftv); ;
                        // Example: q 7, ft 0.15 and Radius 200 give sqrt(0.22 × 25400), about
                        // 74.8.
                        velProgetto = Math.Sqrt((qCurva / 100 + ft) * (Radius * 127));
                        double velOld = 0.0;
                        // Raising a low first estimate to vpMin only changes the speed used for
                        // the next friction lookup. The loop then recomputes the speed from the
                        // formula, so the final value can still be below vpMin.
                        if (velProgetto < vpMin)
                        {
                            velProgetto = vpMin;
                        }

                        // velOld starts at 0, so the loop runs at least once whenever the first
                        // estimate is above 0.1. It stops as soon as two successive estimates
                        // differ by 0.1 or less.
                        while (Math.Abs(velProgetto - velOld) > 0.1)
                        {
                            velOld = velProgetto;
                            ft = leggeFT(velProgetto, listatcg_ftv);
                            velProgetto = Math.Sqrt((qCurva / 100 + ft) * (Radius * 127));
                        };


                        // The class maximum caps the result even where q and friction would allow
                        // more.
                        if (velProgetto > vpMax)
                        {
                            velProgetto = vpMax;
                        }
                    }
                    else if (Radius >= rMax)
                    {
                        // Radii from RMax upward take the class maximum with no iteration, since
                        // there q is already qMax.
                        velProgetto = vpMax;
                    }

                }
            }
            else if (tipoCalcolo == "R")
            {
                if (entPU == "P")
                {
                    // Entry and exit speeds come straight from the class and ignore Radius. An
                    // entPU other than "P", "U" or empty leaves the speed at 0.
                    velProgetto = vpIn;
                }
                else if (entPU == "U")
                {
                    velProgetto = vpOut;
                };
            };


            // A result of 0 can mean a radius below RMin, an unmatched mode or flag, or a class
            // value that is itself 0.
            return velProgetto;


        }
       /// <summary>
       /// Looks up friction ft for speed vel in a table expected in decreasing order of v. The walk
       /// stops at the first entry whose v equals vel, which returns its ft, or is below vel. If
       /// that entry is the first one, vel is above the top of the table and the top friction is
       /// used; otherwise ft is interpolated linearly between that entry and the one before. A
       /// speed below every entry, or an empty table, returns 0.
       /// </summary>
       public double leggeFT(double vel, List<ftv> ftmax)
        {
            double ftgr = 0.0;
            for (int i = 0; i < ftmax.Count; i++)
            {
                // Exact equality is needed here because the interpolation below divides by the
                // speed gap to the previous entry and never reaches an equal speed.
                if (ftmax[i].v == vel)
                {
                    ftgr = ftmax[i].ft; break;
                }
                else if (ftmax[i].v < vel)
                {
                    // With descending speeds, a first entry already below vel means vel exceeds
                    // the whole table, and the top entry's friction is reused instead of
                    // extrapolating.
                    if (i == 0)
                    {
                        ftgr = ftmax[i].ft;
                        break;
                    }
                    // Example with entries (v 100, ft 0.12) then (v 80, ft 0.16) and vel 90. i is
                    // 1, so ft = 0.16 − 10 × (0.04 / 20) = 0.14, halfway between the two.
                    ftgr = ftmax[i].ft - (vel - ftmax[i].v) * ((ftmax[i].ft - ftmax[i - 1].ft) / (ftmax[i - 1].v - ftmax[i].v));
                    break;
                }
            }
            // Stays 0 when no entry has v at or below vel, which includes an empty table.
            return ftgr;
        }

        /// <summary>
        /// Appends one stretch from start to end of sub-entity ase. Arcs copy their radius and
        /// direction; any other type is stored as a line with radius 0 and Clockwise true. asub is
        /// passed by ref because Array.Resize replaces the array with a longer copy.
        /// </summary>
        private static void aggiungiSubEnt(ref myAlignmentSubEntity[] asub, AlignmentSubEntity ase, double start, double end)
        {
            // Zero-length and reversed stretches are dropped. This happens when a design-speed
            // station sits exactly on a piece's end and the cursor has already reached it.
            if (end <= start) { return; }
            myAlignmentSubEntity masub = new myAlignmentSubEntity();
            masub.StartStation = start;
            masub.EndStation = end;
            // Callers filter out spirals, so in practice the other case here is a line.
            if (ase.SubEntityType == AlignmentSubEntityType.Arc)
            {
                AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                masub.Radius = arc.Radius;
                masub.Clockwise = arc.Clockwise;
                masub.AlignementType = AlignmentSubEntityType.Arc;
            }
            else
            {
                masub.Radius = 0.0;
                masub.Clockwise = true;
                masub.AlignementType = AlignmentSubEntityType.Line;
            }
            // The array grows one slot per call, keeping stretches in the order they are added.
            Array.Resize(ref asub, asub.Length + 1);
            asub[asub.Length - 1] = masub;
        }

        /// <summary>
        /// Sets the elevation range of every profile view of m_Alignment to user-specified; the
        /// current minimum and maximum stay as they are.
        /// </summary>
        public void settaAltezze()
        {

            try
            {
                // This uses the transaction already open on the manager and leaves it open for
                // the caller. Any failure, including there being no open
                // transaction, is reported as one message.
                Transaction t = m_TransactionManager.TopTransaction;
                {

                    // Each profile view of the alignment is opened for write in the caller's
                    // transaction, and the change lasts only if the caller commits. An id that
                    // does not open as a ProfileView makes pv null and stops the loop at that
                    // view. Views handled before it keep the new mode within the transaction.
                    foreach (ObjectId id in m_Alignment.GetProfileViewIds())
                    {

                        ProfileView pv = t.GetObject(id, OpenMode.ForWrite) as ProfileView;

                        pv.ElevationRangeMode = ElevationRangeType.UserSpecified;
                    }

                }
            }
            catch (System.SystemException ex)
            {
                m_Editor.WriteMessage("Errore modifica elevazione profili esistenti!" + Convert.ToChar(10));
            }

        }
        /// <summary>
        /// Collects, in alignment order, the line and arc stretches lying at or after finStation.
        /// When RECALCULATEDS is false, each piece is also cut at every DesignSpeeds station inside
        /// it, and a piece straddling finStation is trimmed to start there. When it is true, whole
        /// pieces starting at or after finStation are taken and a straddling piece is left out.
        /// Example: an arc from 100 to 300 with stations 150 and 250 and finStation 200 gives
        /// 200–250 and 250–300.
        /// </summary>
        public myAlignmentSubEntity[] recuperaNextSubEnt(double iniStation, double finStation, bool ricalcola)
        {
            // Starts empty and grows one slot per stretch, so the result follows the order in
            // which stretches are found.
            myAlignmentSubEntity[] asub = new myAlignmentSubEntity[0];
            // Entities are visited from FirstEntity along EntityAfter up to LastEntity, the
            // alignment's own sequence.
            int i = m_Alignment.Entities.FirstEntity;
            while (i != -1)
            {
                AlignmentEntity ae = m_Alignment.Entities.EntityAtId(i);
                {
                    for (int j = 0; j < ae.SubEntityCount; j++)
                    {
                        AlignmentSubEntity sube = ae[j];
                        // Spirals contribute nothing, so the result has gaps where spirals lie.
                        if (sube.SubEntityType != AlignmentSubEntityType.Spiral)
                        {
                            AlignmentSubEntity ase = ae[j];
                            if (!RECALCULATEDS)
                            {
                                var newSt = false;
                                // mySubStartStation acts as a cursor. It starts at the piece's
                                // start and moves to each design-speed station found inside the
                                // piece, so each stretch added in the loop runs from the previous
                                // station to the current one.
                                var mySubStartStation = ase.StartStation;
                                var mySubEndStation = ase.EndStation;


                                for (int k = 0; k < m_Alignment.DesignSpeeds.Count; k++)
                                {//verifica se sub alignment appartiene a intervallo
                                    // Containment includes both ends. A station on a boundary
                                    // shared by two pieces counts as inside both, and
                                    // aggiungiSubEnt later drops the resulting empty tail.
                                    if (ase.StartStation <= m_Alignment.DesignSpeeds[k].Station && ase.EndStation >= m_Alignment.DesignSpeeds[k].Station)
                                    {//se il sub alignement appartiene ad area di interesse
                                        newSt = true;
                                        // Both the cursor and this station lie at or after
                                        // finStation, so the stretch from the cursor to the
                                        // station lies wholly in the wanted range.
                                        if (mySubStartStation >= finStation && m_Alignment.DesignSpeeds[k].Station >= finStation)
                                        {//se il sub è all'interno
                                            switch (sube.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            // The station is past the cursor here, so the
                                                            // stretch always has positive length.
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Radius = arc.Radius; ;
                                                            masub.Clockwise = arc.Clockwise;
                                                            masub.AlignementType = AlignmentSubEntityType.Arc;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }

                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                                default:

                                                    // Non-spiral, non-arc pieces are handled as lines,
                                                    // with radius 0 and Clockwise true.
                                                    AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Clockwise = true;
                                                            masub.Radius = 0.0;
                                                            masub.AlignementType = AlignmentSubEntityType.Line;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }
                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                            }
                                        }
                                        else if (mySubStartStation < finStation && m_Alignment.DesignSpeeds[k].Station > finStation)
                                        {//se il sub  a cavallo
                                            // The cursor is before finStation but this station is
                                            // past it, so the stretch is cut to start at
                                            // finStation and end at the station. A station at or
                                            // before finStation matches neither case, adds nothing
                                            // and only advances the cursor.
                                            switch (sube.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            // In the example above, station 250 with cursor 150
                                                            // and finStation 200 gives the stretch 200–250.
                                                            masub.StartStation = finStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Radius = arc.Radius; ;
                                                            masub.Clockwise = arc.Clockwise;
                                                            masub.AlignementType = AlignmentSubEntityType.Arc;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }

                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                                default:

                                                    AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = finStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Clockwise = true;
                                                            masub.Radius = 0.0;
                                                            masub.AlignementType = AlignmentSubEntityType.Line;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }
                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                            }
                                        }
                                    }
                                    // The next stretch starts at this station when the station
                                    // lies inside the piece. This is only correct if the
                                    // DesignSpeeds stations are listed in increasing order.
                                    if (ase.StartStation <= m_Alignment.DesignSpeeds[k].Station && ase.EndStation >= m_Alignment.DesignSpeeds[k].Station)
                                        mySubStartStation = m_Alignment.DesignSpeeds[k].Station;
                                }
                                // After the last station inside the piece, the rest of it, from
                                // the cursor to its end, is added. If the cursor is still before
                                // finStation, that remainder is trimmed to start at finStation; if
                                // the whole piece ends at or before finStation, nothing is added.
                                if (newSt)
                                {
                                    if (mySubStartStation >= finStation)
                                        aggiungiSubEnt(ref asub, ase, mySubStartStation, ase.EndStation);
                                    else if (ase.EndStation > finStation)
                                        aggiungiSubEnt(ref asub, ase, finStation, ase.EndStation);
                                }
                                // A piece with no station inside is taken whole, but only if it
                                // starts at or after finStation. A piece straddling finStation is
                                // dropped in this case.
                                if (!newSt && ase.StartStation >= finStation)
                                {
                                    switch (sube.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                            try
                                            {
                                                // The slot is added before the stretch is filled. A
                                                // piece whose start equals its end leaves that slot
                                                // unassigned.
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Radius = arc.Radius; ;
                                                masub.Clockwise = arc.Clockwise;
                                                masub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        default:

                                            AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Clockwise = true;
                                                masub.Radius = 0.0;
                                                masub.AlignementType = AlignmentSubEntityType.Line;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }


                            }
                            else
                            {//la verifica della piattaforma è stata eseguita, tutti i sub ricevuti saranno quindi all'interno dell'area di intervento

                                // Pieces are not split here. Each one starting at or after
                                // finStation is copied whole, and one straddling finStation is
                                // skipped.
                                if (ase.StartStation >= finStation)
                                {
                                    switch (sube.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Radius = arc.Radius; ;
                                                masub.Clockwise = arc.Clockwise;
                                                masub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        default:

                                            AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Clockwise = true;
                                                masub.Radius = 0.0;
                                                masub.AlignementType = AlignmentSubEntityType.Line;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }

                            }

                        }
                    }

                }


                // All sub-entities of one entity are handled before moving on, so the stretches
                // keep alignment order across entities.
                if (ae.EntityId != m_Alignment.Entities.LastEntity)
                {
                    i = ae.EntityAfter;
                }
                else
                {
                    i = -1;
                }

            }
            // Empty when nothing lies after finStation, or when the alignment holds only spirals.
            return asub;
        }



        /// <summary>
        /// Mirror of recuperaNextSubEnt for the part of the alignment at or before iniStation.
        /// Stretches are cut at DesignSpeeds stations, and a piece straddling iniStation is trimmed
        /// to end there when RECALCULATEDS is false. When it is true, only whole pieces ending at
        /// or before iniStation are taken. Example: an arc from 100 to 300 with stations 150 and
        /// 250 and iniStation 200 gives 100–150 and 150–200.
        /// </summary>
        public myAlignmentSubEntity[] recuperaPreviousSubEnt(double iniStation, double finStation, bool ricalcola)
        {
            myAlignmentSubEntity[] asub = new myAlignmentSubEntity[0];
            int i = m_Alignment.Entities.FirstEntity;
            while (i != -1)
            {
                AlignmentEntity ae = m_Alignment.Entities.EntityAtId(i);
                {
                    for (int j = 0; j < ae.SubEntityCount; j++)
                    {
                        AlignmentSubEntity sube = ae[j];
                        if (sube.SubEntityType != AlignmentSubEntityType.Spiral)
                        {
                            AlignmentSubEntity ase = ae[j];
                            // Without a prior platform check, pieces are split at the design-speed
                            // stations they contain.
                            if (!RECALCULATEDS)
                            {
                                var newSt = false;
                                var mySubStartStation = ase.StartStation;
                                // The cursor starts at the piece's start and follows each
                                // design-speed station inside it, as in recuperaNextSubEnt.
                                var mySubEndStation = ase.EndStation;


                                for (int k = 0; k < m_Alignment.DesignSpeeds.Count; k++)
                                {//verifica se sub alignment appartiene a intervallo
                                    if (ase.StartStation <= m_Alignment.DesignSpeeds[k].Station && ase.EndStation >= m_Alignment.DesignSpeeds[k].Station)
                                    {//se il sub alignement appartiene ad area di interesse
                                        newSt = true;
                                        // Both the cursor and this station are at or before
                                        // iniStation, so the whole stretch from the cursor to the
                                        // station is wanted.
                                        if (mySubStartStation <= iniStation && m_Alignment.DesignSpeeds[k].Station <= iniStation)
                                        {//se il sub è all'interno
                                            switch (sube.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Radius = arc.Radius; ;
                                                            masub.Clockwise = arc.Clockwise;
                                                            masub.AlignementType = AlignmentSubEntityType.Arc;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }

                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                                default:

                                                    AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            masub.EndStation = m_Alignment.DesignSpeeds[k].Station;
                                                            masub.Clockwise = true;
                                                            masub.Radius = 0.0;
                                                            masub.AlignementType = AlignmentSubEntityType.Line;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }
                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                            }
                                        }
                                        else if (mySubStartStation < iniStation && m_Alignment.DesignSpeeds[k].Station > iniStation)
                                        {//se il sub  a cavallo
                                            // The cursor is before iniStation and this station is
                                            // past it, so the stretch is cut to end at iniStation.
                                            switch (sube.SubEntityType)
                                            {
                                                case AlignmentSubEntityType.Arc:
                                                    AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            // In the example above, cursor 150 and station 250
                                                            // with iniStation 200 give the stretch 150–200.
                                                            masub.EndStation = iniStation;
                                                            masub.Radius = arc.Radius; ;
                                                            masub.Clockwise = arc.Clockwise;
                                                            masub.AlignementType = AlignmentSubEntityType.Arc;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }

                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                                default:

                                                    AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                                    try
                                                    {
                                                        if (m_Alignment.DesignSpeeds[k].Station > mySubStartStation)
                                                        {
                                                            Array.Resize(ref asub, asub.Length + 1);
                                                            myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                            masub.StartStation = mySubStartStation;
                                                            masub.EndStation = iniStation;
                                                            masub.Clockwise = true;
                                                            masub.Radius = 0.0;
                                                            masub.AlignementType = AlignmentSubEntityType.Line;
                                                            if (masub.StartStation != masub.EndStation)
                                                            {
                                                                asub[asub.Length - 1] = masub;
                                                            }
                                                        };
                                                    }
                                                    catch (System.SystemException ex)
                                                    {

                                                    }
                                                    break;
                                            }
                                        }
                                    }
                                    // After a station past iniStation, the cursor jumps beyond
                                    // iniStation. Neither case can match again, so later stations
                                    // in the same piece add nothing.
                                    if (ase.StartStation <= m_Alignment.DesignSpeeds[k].Station && ase.EndStation >= m_Alignment.DesignSpeeds[k].Station)
                                        mySubStartStation = m_Alignment.DesignSpeeds[k].Station;
                                }
                                // The remainder from the cursor to the piece's end is added if the
                                // piece ends at or before iniStation. Otherwise it is cut at
                                // iniStation, but only while the cursor is still before it; in the
                                // example the cursor is at 250, so nothing more is added.
                                if (newSt)
                                {
                                    if (ase.EndStation <= iniStation)
                                        aggiungiSubEnt(ref asub, ase, mySubStartStation, ase.EndStation);
                                    else if (mySubStartStation < iniStation)
                                        aggiungiSubEnt(ref asub, ase, mySubStartStation, iniStation);
                                }
                                // A piece with no station inside is taken whole only if it ends at
                                // or before iniStation. A piece straddling iniStation is dropped
                                // here.
                                if (!newSt && ase.EndStation <= iniStation)
                                {
                                    switch (sube.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                            try
                                            {
                                                // As in the other method, the slot is added before
                                                // the stretch is filled, and a zero-length piece
                                                // leaves that slot unassigned.
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Radius = arc.Radius; ;
                                                masub.Clockwise = arc.Clockwise;
                                                masub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        default:

                                            AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Clockwise = true;
                                                masub.Radius = 0.0;
                                                masub.AlignementType = AlignmentSubEntityType.Line;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }



                            }
                            else
                            {//la verifica della piattaforma è gia stata eseguita, tutti i sub ricevuti sono quindi all'interno dell'area di interesse
                                // No splitting in this path. Each piece ending at or before
                                // iniStation is copied whole, and a piece straddling iniStation is
                                // skipped.
                                if (ase.EndStation <= iniStation)
                                {
                                    switch (sube.SubEntityType)
                                    {
                                        case AlignmentSubEntityType.Arc:
                                            AlignmentSubEntityArc arc = (AlignmentSubEntityArc)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Radius = arc.Radius; ;
                                                masub.Clockwise = arc.Clockwise;
                                                masub.AlignementType = AlignmentSubEntityType.Arc;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                        default:

                                            AlignmentSubEntityLine line = (AlignmentSubEntityLine)ase;
                                            try
                                            {
                                                Array.Resize(ref asub, asub.Length + 1);
                                                myAlignmentSubEntity masub = new myAlignmentSubEntity();
                                                masub.StartStation = ase.StartStation;
                                                masub.EndStation = ase.EndStation;
                                                masub.Clockwise = true;
                                                masub.Radius = 0.0;
                                                masub.AlignementType = AlignmentSubEntityType.Line;
                                                if (masub.StartStation != masub.EndStation)
                                                {
                                                    asub[asub.Length - 1] = masub;
                                                }

                                            }
                                            catch (System.SystemException ex)
                                            {

                                            }
                                            break;
                                    }
                                }


                            }

                        }
                    }

                }

                // The walk follows EntityAfter and stops after LastEntity.
                if (ae.EntityId != m_Alignment.Entities.LastEntity)
                {
                    i = ae.EntityAfter;
                }
                else
                {
                    i = -1;
                }
            }
            // Stretches come in alignment order, from the first entity up to iniStation.
            return asub;
        }
    }
        
}
