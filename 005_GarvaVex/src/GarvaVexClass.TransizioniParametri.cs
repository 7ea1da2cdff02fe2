/*
 * Builds the speed profile of a Civil 3D alignment and loads the XML settings that the speed and
 * visibility drawings use. verificaTransizioni walks the alignment's entities through m_Alignment
 * and reports whether only spirals lie between two sub-entities. disegnaTransizione adds straight
 * speed-versus-station tangents to m_SpeedProfile, using a constant ACCELERATION for both speeding
 * up and slowing down. trovaGmax and trovaRmin look up limits in the lists that leggeParGmax and
 * leggeParRMV read from their XML files. leggeStili and leggeParVis copy named XML elements into
 * class fields, so they must run before any code that reads those fields.
 */
using System;

using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Windows;
using ACW = Autodesk.AutoCAD.Windows;
using ADW = Autodesk.AutoCAD.Windows;
using AEC = Autodesk.Aec;
using CIV = Autodesk.Civil;
using CIVAlignment = Autodesk.Civil.DatabaseServices;
using acAdd = Autodesk.AutoCAD.DatabaseServices;
using acAdd_DND = Autodesk.AutoCAD.ApplicationServices;
using acAdd_DND_EXC = Autodesk.AutoCAD.EditorInput;
using autoCAD = Autodesk.AutoCAD;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.PlottingServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using acApp = Autodesk.AutoCAD.ApplicationServices.Application;
using acExc = Autodesk.AutoCAD.EditorInput;
using acPlot = Autodesk.AutoCAD.PlottingServices;
using acPlotEng = Autodesk.AutoCAD.PlottingServices.PlotEngine;
using System.Windows.Forms;
using acAdd_DND_GRMAN = Autodesk.AutoCAD.GraphicsInterface;
using acAdd_DND_WND = Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.Internal;
using form = System.Windows.Forms;

using System.Collections.Generic;
using System.Xml;
using System.Runtime.Versioning;


namespace GarvaVex
{
    /// <summary>
    /// Main class for GarvaVex Civil 3D support.
    /// </summary>

    public partial class GarvaVexClass : IExtensionApplication
    {
        /// <summary>
        /// Returns true when every sub-entity strictly between prevEnt and ent is a spiral, and
        /// false as soon as any other kind is met. It follows EntityAfter links from prevEnt's
        /// entity to ent's entity. When ent comes right after prevEnt on the same entity, the range
        /// is empty and the result is true.
        /// </summary>
        bool verificaTransizioni(myAlignmentSubEntity prevEnt, myAlignmentSubEntity ent)
        {
            // Starts true, so an empty range counts as all spirals.
            bool comp = true;

            // Holds the id of the entity being scanned, and is moved forward through EntityAfter.
            int idcur = prevEnt.id;

            AlignmentEntity v0 = m_Alignment.Entities.EntityAtId(idcur);
            // The scan starts after prevEnt on its own entity and at the first sub-entity of each
            // entity after it.
            int first = prevEnt.subId + 1;
            bool last;
            do
            {
                // Worked out before the scan, so the loop body runs exactly once for ent's own
                // entity and then ends.
                last = idcur == ent.id;
                for (int i = first; i < v0.SubEntityCount; i++)
                {
                    // ent itself is left out of the check, and only its position on its own entity
                    // ends the scan there.
                    if (idcur == ent.id && i == ent.subId) // verificato fino alla transizione precedente, esco
                    {
                        break;
                    }
                    else
                    {
                        if (v0[i].SubEntityType != AlignmentSubEntityType.Spiral) //verifico se transizione o meno
                        {
                            // A single non-spiral is enough. Nothing later sets comp back to true.
                            comp = false;
                            // This break leaves only the inner for. The do-while still walks on to
                            // ent's entity, but the result can no longer change.
                            break;
                        }
                    }
                }

                // Every entity after the first is scanned from its first sub-entity.
                first = 0;
                // The walk moves on until ent's own entity has been scanned up to ent.
                if (!last)
                {
                    // Moves to the next entity in the chain. For the walk to end, ent.id must be
                    // reached through these links.
                    idcur = v0.EntityAfter;
                    v0 = m_Alignment.Entities.EntityAtId(idcur);
                }

            } while (!last);
            return comp;

        }

        /// <summary>
        /// Draws the speed over one stretch from previousStation to nextStation as tangents, with x
        /// the station and y the speed. D and DT are compared to choose the case: either there is
        /// room to speed up toward VpMax in the middle, or a single direct ramp is drawn. Speeds
        /// come from v² = v0² + 2·ACCELERATION·s, with the sign of ACCELERATION flipped for
        /// braking. A tangent that AddFixedTangent rejects is dropped and the drawing goes on.
        /// </summary>
        public void disegnaTransizione(double D, double DT, double VpMax,
                                       double previousVp, double nextVp,
                                       double nextStation, double previousStation)
        {
            // Both lengths are rounded to decimalPosition so that the comparisons below ignore
            // tiny differences. Lengths that are equal after rounding take the direct-ramp path
            // and show no warning.
            D = Math.Round(D, decimalPosition);
            DT = Math.Round(DT, decimalPosition);

            Point2d start, end;

            // The transition is longer than DT, so the shape can include a rise toward VpMax
            // before it settles at the end speed.
            if (D > DT)
            {
                // Slowing-down case. The braking to nextVp is fixed at the end of the stretch, and
                // the part before it gets a rise and fall.
                if (previousVp > nextVp)
                {
                    // Station where braking from previousVp to nextVp has to begin. Take
                    // ACCELERATION as 1 for the arithmetic, with previousVp 10, nextVp 6 and
                    // stations 0 to 100. Then x = 100 - (36 - 100)/(-2) = 68.
                    double x = nextStation - (nextVp * nextVp - previousVp * previousVp) / (2 * ACCELERATION * (-1));
                    double l_acceleration = x - previousStation;

                    // Peak speed if the free length l_acceleration is used half for speeding up
                    // and half for slowing back down. In the example this is sqrt(100 + 68) ≈
                    // 12.96.
                    double v = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (l_acceleration / 2));
                    // The peak passes the limit, so the shape becomes a rise, a flat run at VpMax
                    // and a fall.
                    if (v > VpMax)
                    {
                        v = VpMax;
                        // Station where VpMax is reached. With VpMax 12 in the example, y = 0 +
                        // (144 - 100)/2 = 22.
                        double y = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                        // Start of the fall back to previousVp, placed the same distance before x
                        // as y lies after previousStation. In the example, 68 - 22 = 46, which
                        // gives segments 0-22, 22-46 and 46-68.
                        double l_vmax = x - (y - previousStation);

                        start = new Point2d(previousStation, previousVp);
                        end = new Point2d(y, v);
                        // Tangents shorter than 0.001 in station are skipped, so a zero-length
                        // rise or flat run is never passed to AddFixedTangent.
                        if (Math.Abs(previousStation - y) >= 0.001)
                        {
                            // Any SystemException from adding the tangent is swallowed. The
                            // profile then has a gap there, but the remaining segments are still
                            // added.
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(y, v);
                        end = new Point2d(l_vmax, v);
                        if (Math.Abs(y - l_vmax) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(l_vmax, v);
                        end = new Point2d(x, previousVp);
                        if (Math.Abs(l_vmax - x) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                    }
                    else
                    {
                        // The speed after falling over the second half. Since the two halves are
                        // equal, this is previousVp again, apart from rounding.
                        double vn = Math.Sqrt(v * v + 2 * ACCELERATION * (-1) * (l_acceleration / 2));

                        start = new Point2d(previousStation, previousVp);
                        // With no cap, the peak sits at the midpoint between previousStation and
                        // x.
                        end = new Point2d(previousStation + (x - previousStation) / 2, v);
                        if (Math.Abs((x - previousStation) / 2) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                        start = new Point2d(previousStation + (x - previousStation) / 2, v);
                        end = new Point2d(x, vn);
                        if (Math.Abs(previousStation + (x - previousStation) / 2 - x) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }
                        }
                    }

                    // The braking ramp from x down to nextVp at nextStation is added in every
                    // slowing-down case, after the rise-and-fall part.
                    start = new Point2d(x, previousVp);
                    end = new Point2d(nextStation, nextVp);
                    if (Math.Abs(x - nextStation) >= 0.001)
                    {
                        try
                        {
                            m_SpeedProfile.Entities.AddFixedTangent(start, end);
                        }
                        catch (SystemException ex)
                        {
                        }
                    }

                }

                else if (previousVp == nextVp)
                {
                    // Equal end speeds. The peak is reached after half of D, and the shape is
                    // symmetric about the middle of the stretch.
                    double v = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D / 2)); //di transizione

                    if (v > VpMax)
                    {
                        v = VpMax;
                        // Station where VpMax is reached. With ACCELERATION 1, speed 10, VpMax 12
                        // and stations 0 to 100, x = 22.
                        double x = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                        // The fall starts as far before nextStation as x lies after
                        // previousStation, which is 100 - 22 = 78 in the example.
                        double y = nextStation - (x - previousStation);

                        start = new Point2d(previousStation, previousVp);
                        end = new Point2d(x, v);
                        if (Math.Abs(previousStation - x) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(x, v);
                        end = new Point2d(y, v);
                        if (Math.Abs(x - y) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(y, v);
                        end = new Point2d(nextStation, nextVp);
                        if (Math.Abs(y - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                    }


                    else
                    {

                        // The speed after the second half of D. Because the two halves match, this
                        // gives the starting speed back.
                        double v2 = Math.Sqrt(v * v + 2 * ACCELERATION * (-1) * (D / 2 - 0)); //di transizione

                        start = new Point2d(previousStation, previousVp);
                        // With no cap, the peak is placed at the midpoint of the station span.
                        end = new Point2d(previousStation + (nextStation - previousStation) / 2, v);
                        if (Math.Abs((nextStation - previousStation) / 2) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                        start = new Point2d(previousStation + (nextStation - previousStation) / 2, v);
                        end = new Point2d(nextStation, v2);
                        if (Math.Abs(previousStation + (nextStation - previousStation) / 2 - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }
                        }

                    }

                }

                else //gestito acc
                {
                    // Speeding-up case. First comes the station where nextVp is reached from
                    // previousVp. With ACCELERATION 1, speeds 6 and 10 and stations 0 to 100, x =
                    // (100 - 36)/2 = 32.
                    double x = previousStation + (nextVp * nextVp - previousVp * previousVp) / (2 * ACCELERATION);
                    // Length left after reaching nextVp. In the example it is 100 - 32 = 68, and
                    // it is used for a rise and fall around nextVp.
                    double l_acceleration = nextStation - x;

                    start = new Point2d(previousStation, previousVp);
                    end = new Point2d(x, nextVp);
                    if (Math.Abs(previousStation - x) >= 0.001)
                    {
                        try
                        {
                            m_SpeedProfile.Entities.AddFixedTangent(start, end);
                        }
                        catch (SystemException ex)
                        {
                        }

                    }

                    // Peak if half of the remaining length is spent speeding up from nextVp. In
                    // the example it is sqrt(100 + 68) ≈ 12.96.
                    double v = Math.Sqrt(nextVp * nextVp + 2 * ACCELERATION * (l_acceleration / 2));

                    if (v > VpMax)
                    {
                        v = VpMax;
                        // Station where VpMax is reached after x. With VpMax 12, y = 32 + (144 -
                        // 100)/2 = 54.
                        double y = x + (VpMax * VpMax - nextVp * nextVp) / (2 * ACCELERATION);
                        // Start of the fall back to nextVp, as far before nextStation as the rise
                        // was long. In the example, 100 - 22 = 78, which gives segments 0-32,
                        // 32-54, 54-78 and 78-100.
                        double l_vmax = nextStation - (y - x);

                        start = new Point2d(x, nextVp);
                        end = new Point2d(y, v);
                        if (Math.Abs(x - y) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(y, v);
                        end = new Point2d(l_vmax, v);
                        if (Math.Abs(y - l_vmax) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(l_vmax, v);
                        end = new Point2d(nextStation, nextVp);
                        if (Math.Abs(l_vmax - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }
                    }
                    else
                    {
                        // Speed at the end of the second half. Since both halves are equal, this
                        // is nextVp, so the rise starts and ends at that speed.
                        double vn = Math.Sqrt(v * v + 2 * ACCELERATION * (-1) * (l_acceleration / 2));
                        start = new Point2d(x, vn);
                        // With no cap, the peak lies halfway between x and nextStation.
                        end = new Point2d(x + (nextStation - x) / 2, v);
                        if (Math.Abs((nextStation - x) / 2) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(x + (nextStation - x) / 2, v);
                        end = new Point2d(nextStation, vn);
                        if (Math.Abs(x + (nextStation - x) / 2 - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }
                        }

                    }

                }
                previousVp = -1;
                nextVp = -1;
            }
            else if (D < DT)
            {
                // The shortfall is reported both on the command line and in a modal warning box.
                // The code then continues, and the direct-ramp branch below still draws the
                // stretch.
                m_Editor.WriteMessage("Lunghezza transizione non sufficiente a consentire la corretta decelerazione" + Convert.ToChar(10));
                System.Windows.Forms.MessageBox.Show("Lunghezza transizione non sufficiente a consentire la corretta decelerazione", "Diagramma Velocità", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
            // Runs when D < DT, after the warning, and when D equals DT, with no warning. Here the
            // slowing-down and speeding-up cases draw one straight ramp across the whole stretch.
            if (D <= DT)
            {
                if (previousVp > nextVp)
                {
                    // Speed reached after braking over the whole of D. It is drawn as a single
                    // tangent and does not take the 0.001 length check used elsewhere.
                    double v = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (-1) * D);
                    start = new Point2d(previousStation, previousVp);
                    end = new Point2d(nextStation, v);
                    try
                    {
                        m_SpeedProfile.Entities.AddFixedTangent(start, end);
                    }
                    catch (SystemException ex)
                    {
                    }

                }
                else if (previousVp == nextVp)
                {
                    // This equal-speed branch uses the same rise, optional flat run at VpMax, and
                    // fall as in the D > DT case.
                    double v = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D / 2)); //di transizione

                    if (v > VpMax)
                    {
                        v = VpMax;
                        double x = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                        double y = nextStation - (x - previousStation);

                        start = new Point2d(previousStation, previousVp);
                        end = new Point2d(x, v);
                        if (Math.Abs(previousStation - x) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(x, v);
                        end = new Point2d(y, v);
                        if (Math.Abs(x - y) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }


                        start = new Point2d(y, v);
                        end = new Point2d(nextStation, nextVp);
                        if (Math.Abs(y - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                    }


                    else
                    {

                        double v2 = Math.Sqrt(v * v + 2 * ACCELERATION * (-1) * (D / 2 - 0)); //di transizione

                        start = new Point2d(previousStation, previousVp);
                        end = new Point2d(previousStation + (nextStation - previousStation) / 2, v);
                        if (Math.Abs((nextStation - previousStation) / 2) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }

                        }

                        start = new Point2d(previousStation + (nextStation - previousStation) / 2, v);
                        end = new Point2d(nextStation, v2);
                        if (Math.Abs(previousStation + (nextStation - previousStation) / 2 - nextStation) >= 0.001)
                        {
                            try
                            {
                                m_SpeedProfile.Entities.AddFixedTangent(start, end);
                            }
                            catch (SystemException ex)
                            {
                            }
                        }

                    }

                }
                else //gestito acc
                {
                    // Speed after accelerating over the whole of D. It is not capped at VpMax.
                    double v = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D));
                    start = new Point2d(previousStation, previousVp);
                    end = new Point2d(nextStation, v);
                    try
                    {
                        m_SpeedProfile.Entities.AddFixedTangent(start, end);
                    }
                    catch (SystemException ex)
                    {
                    }

                }
                previousVp = -1;
                nextVp = -1;
            }

        }

        /// <summary>
        /// Reads the style and label-set names from the nomefile_stili XML file into the matching
        /// class fields. It returns false after printing a message if a SystemException occurs.
        /// Fields read before the failure keep their new values, and fields whose element is
        /// missing keep their old ones.
        /// </summary>
        public bool leggeStili()
        {
            bool comp = true;

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_stili))
                {
                    // With no resolver, the reader does not fetch external resources named in the
                    // file.
                    reader.XmlResolver = null;
                    // Moves to the first stili element. Reading then continues to the end of the
                    // document, not just to the end of that element, so a later element with a
                    // known name also sets its field.
                    reader.ReadToFollowing("stili");
                    while (reader.Read())
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            switch (reader.Name)
                            {
                                case "ALIGNMENT_STYLE":
                                    // Reads the element's text content and moves the reader past
                                    // its end tag.
                                    ALIGNMENT_STYLE = reader.ReadElementContentAsString();
                                    break;
                                case "ALIGNMENT_LABELSET":
                                    ALIGNMENT_LABELSET = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_NAME":
                                    PROFILE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABELSET_NAME":
                                    PROFILE_LABELSET_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_NAME":
                                    PROFILE_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_NAME":
                                    PROFILE_STYLE_VISMIN_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABELSET_VIS_NAME":
                                    PROFILE_LABELSET_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABEL_VEL_NAME":
                                    PROFILE_LABEL_VEL_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABEL_VIS_NAME":
                                    PROFILE_LABEL_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISEFF_NAME":
                                    PROFILE_STYLE_VISEFF_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_NAME":
                                    PROFILE_VIEW_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_V":
                                    PROFILE_VIEW_STYLE_NAME_V = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_R":
                                    PROFILE_VIEW_STYLE_NAME_R = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_VP":
                                    PROFILE_VIEW_STYLE_NAME_VP = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VIS_NAME":
                                    PROFILE_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VIS_NAME_OFF":
                                    PROFILE_STYLE_VIS_NAME_OFF = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISEFF_R_NAME":
                                    PROFILE_STYLE_VISEFF_R_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_R_NAME":
                                    PROFILE_STYLE_VISMIN_R_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_VIS_NAME":
                                    PROFILE_VIEW_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VIS_NAME":
                                    PROFILE_BAND_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_VIS_NAME_R":
                                    PROFILE_VIEW_STYLE_VIS_NAME_R = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_NAME_RAMPE":
                                    PROFILE_STYLE_VISMIN_NAME_RAMPE = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_R_NAME_RAMPE":
                                    PROFILE_STYLE_VISMIN_R_NAME_RAMPE = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VIS_NAME_RAMPE":
                                    PROFILE_BAND_STYLE_VIS_NAME_RAMPE = reader.ReadElementContentAsString();
                                    break;
                                case "TABLE_PROFILECHECK_STYLE_NAME":
                                    TABLE_PROFILECHECK_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "TABLE_TRACKLOSS_STYLE_NAME":
                                    TABLE_TRACKLOSS_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_NAME":
                                    PROFILEVIEW_BANDSET_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_VIS_NAME_RAMPE":
                                    PROFILEVIEW_BANDSET_STYLE_VIS_NAME_RAMPE = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_VIS_NAME_CICLO":
                                    PROFILEVIEW_BANDSET_STYLE_VIS_NAME_CICLO = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_VIS_NAME":
                                    PROFILEVIEW_BANDSET_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VISEFF_NAME":
                                    PROFILE_BAND_STYLE_VISEFF_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VISMIN_NAME":
                                    PROFILE_BAND_STYLE_VISMIN_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VISMIN_NAME_RAMPE":
                                    PROFILE_BAND_STYLE_VISMIN_NAME_RAMPE = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_PROFILE_BAND_STYLE_NAME":
                                    PROFILEVIEW_PROFILE_BAND_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_1to1":
                                    PROFILE_VIEW_STYLE_1to1 = reader.ReadElementContentAsString();
                                    break;
                                // Elements with other names are ignored, and so is any nesting
                                // between them.
                                default:
                                    break;
                            }

                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                // An I/O or XML format error ends the read. Only this message and the false result
                // report it.
                m_Editor.WriteMessage("Errore lettura file configurazione stili!" + Convert.ToChar(10));
                comp = false;
            }

            return comp;

        }

        /// <summary>
        /// Returns the gradient limit for speed vel. It is gd when the slope pen is negative and gs
        /// otherwise, taken from the entries whose v is at least the rounded speed. Each matching
        /// entry overwrites the result, so the last match in list order wins. An empty list or a
        /// speed above every v returns 0. For entries with v 40, 60 and 80 and a speed of 55, both
        /// 60 and 80 match, and the entry with v 80 gives the value.
        /// </summary>
        public double trovaGmax(double vel, List<gmax> listaGmax, double pen)
        {
            double valoregmax = 0;

            // Rounds to a whole number, with halves going to the even neighbour as Convert.ToInt32
            // does, before comparing with the table speeds.
            vel = Convert.ToInt32(vel);
            for (int i = 0; i < listaGmax.Count; i++)
            {
                if (vel <= listaGmax[i].v)
                {
                    // A zero slope is treated like a rising one.
                    if (pen < 0)
                        valoregmax = listaGmax[i].gd;
                    else
                        valoregmax = listaGmax[i].gs;
                }
            }

            return valoregmax;
        }

        /// <summary>
        /// Finds the minimum vertical radius for speed vel by linear interpolation in listaRMV,
        /// which is expected to be sorted by ascending v. CS equal to "C" selects r1, and any other
        /// value selects r2. A speed above the last v returns 0. An empty list throws when element
        /// 0 is read.
        /// </summary>
        public double trovaRmin(double vel, List<rmv> listaRMV, string CS)
        {
            double valoreRmin = 0;

            vel = Convert.ToInt32(vel);

            // Below the first table speed, the radius is scaled from zero in proportion to speed.
            // If the first v is 40 with r1 2000, a speed of 30 gives 2000 / 40 * 30 = 1500.
            if (vel < listaRMV[0].v)
            {
                double k = listaRMV[0].v;
                double velk = vel;
                if (CS == "C")
                    valoreRmin = listaRMV[0].r1 / k * velk;
                else
                    valoreRmin = listaRMV[0].r2 / k * velk;
            }
            else
            {
                for (int i = 0; i < listaRMV.Count - 1; i++)
                {
                    // Takes the first pair whose speeds bracket vel. A speed equal to a shared
                    // boundary matches the earlier pair, which gives the same radius at that
                    // point.
                    if (vel >= listaRMV[i].v && vel <= listaRMV[i + 1].v)
                    {
                        // Two rows with the same v make k zero, and the double division then
                        // yields infinity or NaN instead of throwing.
                        double k = listaRMV[i + 1].v - listaRMV[i].v;
                        double velk = vel - listaRMV[i].v;
                        // Interpolation example: with v 40 and 60 and r1 2000 and 3000, a speed of
                        // 50 gives 2000 + (1000 / 20) * 10 = 2500.
                        if (CS == "C")
                            valoreRmin = listaRMV[i].r1 + ((listaRMV[i + 1].r1 - listaRMV[i].r1) / k) * (velk);
                        else
                            valoreRmin = listaRMV[i].r2 + ((listaRMV[i + 1].r2 - listaRMV[i].r2) / k) * (velk);
                        break;
                    }
                }
            }

            return valoreRmin;
        }

        /// <summary>
        /// Reads the table of minimum vertical radii from nomefile_parrmv. After the rmv element,
        /// it reads one rmv entry per consecutive valore element. On any SystemException it prints
        /// a message and returns an empty list. Callers such as trovaRmin need the rows in
        /// ascending v order, as the file supplies them.
        /// </summary>
        public List<rmv> leggeParRMV()
        {
            List<rmv> listaRMV = new List<rmv>();

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_parrmv))
                {
                    reader.XmlResolver = null;
                    reader.ReadToFollowing("rmv");
                    bool terminato = false;
                    // The flag is checked only after the next Read, so one extra node is read
                    // after the scan has stopped.
                    while (reader.Read() && !terminato)
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // The first element that is not a valore ends the table. An extra
                            // child element after v inside a valore also counts as such an
                            // element.
                            if (reader.Name == "valore")
                            {
                                rmv scanRMV = new rmv();
                                // The nome attribute is kept as a string label. It is null when
                                // the attribute is missing.
                                scanRMV.num = reader.GetAttribute("nome");
                                // ReadToFollowing only moves forward, so inside each valore the
                                // r1, r2 and v elements must appear in that order. Content that is
                                // not a number throws and ends the whole read.
                                reader.ReadToFollowing("r1");
                                scanRMV.r1 = reader.ReadElementContentAsDouble();
                                reader.ReadToFollowing("r2");
                                scanRMV.r2 = reader.ReadElementContentAsDouble();
                                reader.ReadToFollowing("v");
                                scanRMV.v = reader.ReadElementContentAsDouble();
                                listaRMV.Add(scanRMV);
                            }
                            else
                                terminato = true;
                        }


                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione parametri raggi minimi verticali!" + Convert.ToChar(10));
                // Rows parsed before the error are discarded, so callers get either a complete
                // table or an empty one.
                listaRMV = new List<rmv>();
            }

            return listaRMV;
        }
        /// <summary>
        /// Reads the table of maximum gradients from nomefile_pargmax in the same way as
        /// leggeParRMV. Each valore gives gs, gd and v in that order, the first other element ends
        /// the table, and any SystemException leads to an empty list and a message.
        /// </summary>
        public List<gmax> leggeParGmax()
        {
            List<gmax> listaGmax = new List<gmax>();

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_pargmax))
                {
                    reader.XmlResolver = null;
                    reader.ReadToFollowing("gmax");
                    bool terminato = false;
                    while (reader.Read() && !terminato)
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            if (reader.Name == "valore")
                            {
                                gmax scanGmax = new gmax();
                                scanGmax.num = reader.GetAttribute("nome");
                                // gs, gd and v have to appear in this order inside each valore,
                                // because the reader cannot go back to an earlier element.
                                reader.ReadToFollowing("gs");
                                scanGmax.gs = reader.ReadElementContentAsDouble();
                                reader.ReadToFollowing("gd");
                                scanGmax.gd = reader.ReadElementContentAsDouble();
                                reader.ReadToFollowing("v");
                                scanGmax.v = reader.ReadElementContentAsDouble();
                                listaGmax.Add(scanGmax);
                            }
                            else
                                terminato = true;
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione parametri pendenze massime!" + Convert.ToChar(10));
                // Rows read before the failure are dropped, so trovaGmax then finds no entries and
                // returns 0.
                listaGmax = new List<gmax>();
            }

            return listaGmax;
        }

        /// <summary>
        /// Loads the two visibility coefficients from nomefile_parvis into COEF_SORPASSO and
        /// COEF_CAMBIOCORSIA. It returns false after printing a message if reading or number
        /// parsing throws a SystemException. A coefficient whose element is absent keeps its
        /// previous value.
        /// </summary>
        public bool leggeParVis()
        {
            bool comp = true;

            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_parvis))
                {
                    reader.XmlResolver = null;
                    // Scanning starts at parvis and runs to the end of the document, so a later
                    // element with one of these names replaces an earlier value.
                    reader.ReadToFollowing("parvis");
                    while (reader.Read())
                    {
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            switch (reader.Name)
                            {
                                case "sorpasso":
                                    // The content must parse as a double, or the whole read stops
                                    // in the catch below.
                                    COEF_SORPASSO = reader.ReadElementContentAsDouble();
                                    break;
                                case "cambio_corsia":
                                    COEF_CAMBIOCORSIA = reader.ReadElementContentAsDouble();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
            }
            catch (SystemException ex)
            {
                m_Editor.WriteMessage("Errore lettura file configurazione parametri visibilità!" + Convert.ToChar(10));
                // A coefficient set before the error keeps its new value even though false is
                // returned.
                comp = false;
            }

            return comp;

        }

    } // fine definizione classe


} // fine definizione namespace
