/*
 * Draws speed diagrams on the profile held in m_SpeedProfile and loads the plug-in's settings.
 * disegnaTransizione turns one transition between two stations into straight fixed tangents whose
 * vertical value is speed. It uses the constant acceleration ACCELERATION and the relation v² =
 * v0² + 2·a·s, and in the longer cases it caps the peak at VpMax. leggeStili, leggeParVis and
 * leggeParAlt each read one XML file into class fields; on an error they write to m_Editor and
 * return false instead of throwing. comboClassi and comboTracciati build two-column DataTables
 * whose first row is a prompt, listing road classes from XML and alignments from the drawing.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using System;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using System.Xml;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
using System.Data;

namespace GarvaVex2024
{
    public partial class GarvaVex2024Class : IExtensionApplication
    {
        /// <summary>
        /// Draws the stretch from previousStation to nextStation as fixed tangents on
        /// m_SpeedProfile, each point being (station, speed). The shape depends on whether D
        /// exceeds DT and on how previousVp compares with nextVp. Peaks are found by accelerating
        /// over half the free distance and are then tested against VpMax. Each AddFixedTangent call
        /// has its own catch, so a SystemException on one segment drops that segment while the
        /// remaining ones are still attempted.
        /// </summary>
        public void disegnaTransizione(double D, double DT, double VpMax, double previousVp, double nextVp, double nextStation, double previousStation)
        {
            // D and DT are rounded to decimalPosition places before they are compared, so values
            // that differ only beyond that precision count as equal and take the D <= DT path.
            D = Math.Round(D, decimalPosition);
            DT = Math.Round(DT, decimalPosition);
            Point2d pt1, pt2;
            ProfileTangent pT1 = null, pT2 = null;
            // Long enough transition: every shape in this branch ends at nextStation with a speed
            // equal to nextVp. That speed is either set directly or comes back out of a symmetric
            // rise and fall.
            if (D > DT)
            {
                // Braking case: the curve rises from previousVp and returns to it by station DR,
                // then falls in a straight line to nextVp at nextStation.
                if (previousVp > nextVp)
                { //frenata passa per DT e poi converge su nextStation
                    // DR is the station where braking must start. The braking distance
                    // (previousVp² − nextVp²) / (2·ACCELERATION) is taken back from nextStation.
                    // Example with ACCELERATION = 1, previousVp = 10, nextVp = 6, nextStation =
                    // 100: (36 − 100) / −2 = 32, so DR = 68.
                    double DR = nextStation - (nextVp * nextVp - previousVp * previousVp) / (2 * ACCELERATION * -1);//lunghezza frenata
                    // D2 is the free run before braking; with previousStation = 0 in the example
                    // it is 68.
                    double D2 = DR - previousStation;//distanza da previousStation a inizio frenaura

                    // This is the peak reached by accelerating over the first half of D2 and then
                    // slowing over the second half back to previousVp. In the example it is
                    // sqrt(100 + 2·1·34) ≈ 12.96.
                    double N1 = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D2 / 2)); // Velocità raggiunta in andatura

                    // When that peak would exceed VpMax, the free run becomes rise, cruise at
                    // VpMax, fall.
                    if (N1 > VpMax)
                    {
                        N1 = VpMax;
                        // D1 is the station where VpMax is reached from previousVp; with VpMax =
                        // 12 in the example, 0 + (144 − 100) / 2 = 22.
                        double D1 = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                        // D3 mirrors D1: the fall back to previousVp takes as much distance as the
                        // rise, so it starts that far before DR. In the example 68 − 22 = 46,
                        // giving 0→22 rising, 22→46 at 12, then 46→68 falling.
                        double D3 = DR - (D1 - previousStation);
                        pt1 = new Point2d(previousStation, previousVp);
                        pt2 = new Point2d((D1), N1);
                        // Segments shorter than 0.001 along the station axis are skipped, so a
                        // start already at VpMax or a cruise of zero length adds no degenerate
                        // tangent; the same guard is repeated for each segment below.
                        if (Math.Abs(previousStation - D1) >= 0.001)
                        {                            
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                        pt1 = new Point2d(D1, N1);
                        pt2 = new Point2d(D3, N1);
                        if (Math.Abs(D1 - D3) >= 0.001)
                        {
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                        pt1 = new Point2d(D3, N1);
                        // The fall ends at previousVp, which is the speed the braking segment
                        // below starts from, so the two tangents meet.
                        pt2 = new Point2d(DR, previousVp);
                        if (Math.Abs(D3 - DR) >= 0.001)
                        {
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                    }
                    else
                    {
                        // Without the cap the free run is a symmetric triangle. N2 slows from N1
                        // over the second half of D2 and so comes back to previousVp, up to
                        // rounding.
                        double N2 = Math.Sqrt(N1 * N1 + 2 * ACCELERATION * -1 * (D2 / 2));
                        pt1 = new Point2d(previousStation, previousVp);
                        // The apex sits halfway between previousStation and DR, that is at
                        // previousStation + D2/2; in the example at 34.
                        pt2 = new Point2d(previousStation+((DR - previousStation) / 2), N1);
                        // Half of D2 is exactly the length of this first segment, so this tests
                        // the same span as the points.
                        if (Math.Abs((D2) / 2) >= 0.001)
                        {
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                        pt1 = new Point2d(previousStation + ((DR - previousStation) / 2), N1);
                        pt2 = new Point2d(DR, N2);
                        if (Math.Abs(previousStation + ((DR - previousStation) / 2) - DR) >= 0.001)
                        {
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                    }
                    // The braking tangent is drawn in both sub-cases, from (DR, previousVp)
                    // straight to (nextStation, nextVp). It is skipped only when the braking
                    // distance is below 0.001, that is when the two speeds are almost equal.
                    pt1 = new Point2d(DR, previousVp);
                    pt2 = new Point2d(nextStation, nextVp);
                    if (Math.Abs(DR - nextStation) >= 0.001)
                    {
                        try
                        {
                            pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                        }
                        catch (System.SystemException) { }
                    }
                }
                else
                {
                    // Equal end speeds need no separate braking or acceleration zone, so the whole
                    // span is one rise and fall, or rise, cruise and fall. The peak speed is
                    // computed from D, while the stations of the segments come from
                    // previousStation and nextStation.
                    if (previousVp == nextVp)
                    {
                        //accelero in D/2 fin quando non raggiungo VpMax dopodichè resto a VpMax per il resto del tempo
                        //D1 distanza da previousStation a VpMax

                        double N1 = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D / 2)); // Velocità raggiunta in andatura
                        if (N1 > VpMax)
                        {
                            N1 = VpMax;
                            // D1 is where VpMax is reached, and D2 starts the fall the same
                            // distance before nextStation. Example with ACCELERATION = 1,
                            // previousVp = nextVp = 10, VpMax = 12, previousStation = 0,
                            // nextStation = 100: D1 = 22, D2 = 78.
                            double D1 = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                            double D2 = nextStation - (D1 - previousStation);
                            pt1 = new Point2d(previousStation, previousVp);
                            pt2 = new Point2d((D1), N1);
                            if (Math.Abs(previousStation - (D1)) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d((D1), N1);
                            pt2 = new Point2d(D2, N1);
                            if (Math.Abs((D1) - D2) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d(D2, N1);
                            pt2 = new Point2d(nextStation, nextVp);
                            // This last tangent ends at nextVp, which equals previousVp here, so
                            // the fall mirrors the rise.
                            if (Math.Abs(D2 - nextStation) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }

                        }
                        else
                        {
                            // N2 removes the speed gained over D/2, so it equals the starting
                            // speed, which here is both previousVp and nextVp.
                            double N2 = Math.Sqrt(N1 * N1 + 2 * ACCELERATION * -1 * ((D / 2) - 0));
                            pt1 = new Point2d(previousStation, previousVp);
                            // The apex is placed at the middle station of the span.
                            pt2 = new Point2d(previousStation + ((nextStation - previousStation) / 2), N1);
                            if (Math.Abs(((nextStation - previousStation)) / 2) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d(previousStation + ((nextStation - previousStation) / 2), N1);
                            pt2 = new Point2d(nextStation, N2);
                            if (Math.Abs(previousStation + ((nextStation - previousStation) / 2) - nextStation) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                        }

                    }
                    else
                    {
                        // Acceleration case: first a straight rise from previousVp to nextVp
                        // ending at D1 = previousStation + (nextVp² − previousVp²) /
                        // (2·ACCELERATION). Example with ACCELERATION = 1, previousVp = 6, nextVp
                        // = 10, previousStation = 0: D1 = 32.
                        double D1 = previousStation + (nextVp * nextVp - previousVp * previousVp) / (2 * ACCELERATION);
                        // D2 is the distance left after nextVp is reached. That remainder is
                        // shaped like the equal-speed case, starting and ending at nextVp; with
                        // nextStation = 100 it is 68.
                        double D2 = (nextStation - D1);
                        pt1 = new Point2d(previousStation, previousVp);
                        pt2 = new Point2d(D1, nextVp);
                        if(Math.Abs(previousStation - D1) >= 0.001)
                        {
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }

                        }

                        // Peak over half of D2, starting from nextVp; in the example sqrt(100 +
                        // 2·1·34) ≈ 12.96.
                        double N1 = Math.Sqrt(nextVp * nextVp + 2 * ACCELERATION * (D2 / 2)); // Velocità raggiunta in andatura
                        if (N1 > VpMax)
                        {
                            N1 = VpMax;
                            // D3 is where VpMax is reached after D1, and D4 starts the fall the
                            // same distance before nextStation. With VpMax = 12: D3 = 32 + 22 = 54
                            // and D4 = 100 − 22 = 78, so the cruise runs from 54 to 78 and the
                            // fall from 78 to 100.
                            double D3 = D1 + (VpMax * VpMax - nextVp * nextVp) / (2 * ACCELERATION);
                            double D4 = nextStation - (D3 - D1);
                            pt1 = new Point2d(D1, nextVp);
                            pt2 = new Point2d(D3, N1);
                            if (Math.Abs(D1 - D3) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d(D3, N1);
                            pt2 = new Point2d(D4, N1);
                            if (Math.Abs(D3 - D4) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d(D4, N1);
                            pt2 = new Point2d(nextStation, nextVp);
                            if (Math.Abs(D4 - nextStation) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                        }
                        else
                        {
                            // N2 slows from the apex over the second half of D2 and so returns to
                            // nextVp. It serves both as the start speed at D1 and as the end speed
                            // at nextStation, joining the first rise.
                            double N2 = Math.Sqrt(N1 * N1 + 2 * ACCELERATION * -1 * (D2 / 2));
                            pt1 = new Point2d(D1, N2);
                            // The apex is at the middle of the remainder, D1 + D2/2.
                            pt2 = new Point2d(D1 + ((nextStation - D1) / 2), N1);
                            if (Math.Abs(((nextStation - D1)) / 2) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                            pt1 = new Point2d(D1 + ((nextStation - D1) / 2), N1);
                            pt2 = new Point2d(nextStation, N2);
                            if (Math.Abs(D1 + ((nextStation - D1) / 2) - nextStation) >= 0.001)
                            {
                                try
                                {
                                    pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                }
                                catch (System.SystemException) { }
                            }
                        }
                        
                    }

                }
                // azzero valori del tratto disegnato
                previousVp = -1;
                nextVp = -1;
            }
            else
            {
                //Lunghezza transizione non sufficiente
                if (D < DT)
                {
                    // Only a strictly shorter D warns, both on the command line and in a modal
                    // message box. A D equal to DT draws the same short shapes without a warning.
                    m_Editor.WriteMessage("Lunghezza transizione non sufficiente a consentire la corretta decelerazione" + Convert.ToChar(10));
                    MessageBox.Show("Lunghezza transizione non sufficiente a consentire la corretta decelerazione", "Diagramma Velocità", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

                }
                // Inside this branch D <= DT always holds, so the shapes below are drawn for every
                // short transition, after any warning.
                if (D <= DT)
                {
                    if (previousVp > nextVp)
                    {
                        // Braking over the whole of D from previousVp gives one tangent whose end
                        // speed is the result of this formula, not nextVp. Example with
                        // ACCELERATION = 1, previousVp = 10, D = 18: sqrt(100 − 36) = 8.
                        double N1 = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * -1 * (D)); //Fr
                        pt1 = new Point2d(previousStation, previousVp);
                        pt2 = new Point2d(nextStation, N1);
                        // These single tangents have no 0.001 length guard. If AddFixedTangent
                        // rejects one with a SystemException, nothing is drawn for the span and no
                        // message is shown.
                        try
                        {
                            pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                        }
                        catch (System.SystemException) { }
                    }
                    else
                    {
                        if (previousVp == nextVp)
                        {
                            // Same rise and fall, or rise, cruise and fall, as the equal-speed
                            // case of the long branch, recomputed here with the same formulas.
                            double N1 = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D / 2));
                            if (N1 > VpMax)
                            {
                                N1 = VpMax;
                                //calcoloVD la distanza da previousStation a cui raggiungo VpMax
                                double D1 = previousStation + (VpMax * VpMax - previousVp * previousVp) / (2 * ACCELERATION);
                                double D2 = nextStation - (D1 - previousStation);
                                pt1 = new Point2d(previousStation, previousVp);
                                pt2 = new Point2d((D1), N1);
                                if (Math.Abs(previousStation - D1) >= 0.001)
                                {
                                    try
                                    {
                                        pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                    }
                                    catch (System.SystemException) { }
                                }
                                pt1 = new Point2d((D1), N1);
                                pt2 = new Point2d(D2, N1);
                                if (Math.Abs((D1) - D2) >= 0.001)
                                {
                                    try
                                    {
                                        pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                    }
                                    catch (System.SystemException) { }
                                }
                                pt1 = new Point2d(D2, N1);
                                pt2 = new Point2d(nextStation, nextVp);
                                if (Math.Abs(D2 - nextStation) >= 0.001)
                                {
                                    try
                                    {
                                        pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                    }
                                    catch (System.SystemException) { }
                                }
                            }
                            else
                            {
                                //calcoloNextV la velocità che ottengo a distanza nextStation
                                double NextV = Math.Sqrt(N1 * N1 + 2 * ACCELERATION * -1 * (D / 2));
                                pt1 = new Point2d(previousStation, previousVp);
                                pt2 = new Point2d(previousStation + ((nextStation - previousStation) / 2), N1);
                                if (Math.Abs(((nextStation - previousStation)) / 2) >= 0.001)
                                {
                                    try
                                    {
                                        pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                    }
                                    catch (System.SystemException) { }
                                }
                                pt1 = new Point2d(previousStation + ((nextStation - previousStation) / 2), N1);
                                pt2 = new Point2d(nextStation, NextV);
                                if (Math.Abs(previousStation + ((nextStation - previousStation) / 2) - nextStation) >= 0.001)
                                {
                                    try
                                    {
                                        pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                                    }
                                    catch (System.SystemException) { }
                                }
                            }
                        }
                        else
                        {
                            // Accelerating over the whole of D gives one tangent that ends at the
                            // computed speed rather than at nextVp. Example with ACCELERATION = 1,
                            // previousVp = 6, D = 32: sqrt(36 + 64) = 10.
                            double N1 = Math.Sqrt(previousVp * previousVp + 2 * ACCELERATION * (D)); //Fr
                            pt1 = new Point2d(previousStation, previousVp);
                            pt2 = new Point2d(nextStation, N1);
                            try
                            {
                                pT1 = m_SpeedProfile.Entities.AddFixedTangent(pt1, pt2);
                            }
                            catch (System.SystemException) { }
                        }
                    }
                    // azzero valori del tratto disegnato
                    previousVp = -1;
                    nextVp = -1;
                }
            }

        }
        /// <summary>
        /// Reads style names from the file named by nomefile_stili into the matching string fields
        /// and returns true. On failure it writes an error to m_Editor and returns false. Fields
        /// set before a failure keep their new values, and fields whose element is absent keep
        /// their old ones.
        /// </summary>
        public bool leggeStili()
        {
            bool esito = true;
            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_stili))
                {
                    // Without a resolver, external references such as a DTD are not fetched while
                    // reading.
                    reader.XmlResolver = null;
                    // Moves to the first stili element. If there is none, the reader ends at end
                    // of file, the loop never runs and the method returns true with nothing set.
                    reader.ReadToFollowing("stili");

                    // The loop runs to the end of the document, not only to the closing stili tag,
                    // so matching element names found after it are read too.
                    while (reader.Read())
                    {

                        // Verifica di essere un tag
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            // Names match case-sensitively. Unknown elements fall to default and
                            // are ignored, and a repeated name overwrites the earlier value.
                            switch (reader.Name)
                            {
                                case "ALIGNMENT_STYLE":
                                    // ReadElementContentAsString returns the element's text and
                                    // moves the reader past its end tag.
                                    ALIGNMENT_STYLE = reader.ReadElementContentAsString();
                                    break;
                                case "ALIGNMENT_LABELSET":
                                    ALIGNMENT_LABELSET = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_NAME":
                                    PROFILE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_NAME":
                                    PROFILE_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABELSET_NAME":
                                    PROFILE_LABELSET_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABEL_VEL_NAME":
                                    PROFILE_LABEL_VEL_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABEL_VIS_NAME":
                                    PROFILE_LABEL_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VIS_NAME":
                                    PROFILE_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VIS_NAME_OFF":
                                    PROFILE_STYLE_VIS_NAME_OFF = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISEFF_NAME":
                                    PROFILE_STYLE_VISEFF_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_NAME":
                                    PROFILE_STYLE_VISMIN_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISEFF_R_NAME":
                                    PROFILE_STYLE_VISEFF_R_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_STYLE_VISMIN_R_NAME":
                                    PROFILE_STYLE_VISMIN_R_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_LABELSET_VIS_NAME":
                                    PROFILE_LABELSET_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_VIS_NAME":
                                    PROFILE_VIEW_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_VIS_NAME_R":
                                    PROFILE_VIEW_STYLE_VIS_NAME_R = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_VIS_NAME":
                                    PROFILEVIEW_BANDSET_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VIS_NAME":
                                    PROFILE_BAND_STYLE_VIS_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VISEFF_NAME":
                                    PROFILE_BAND_STYLE_VISEFF_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_BAND_STYLE_VISMIN_NAME":
                                    PROFILE_BAND_STYLE_VISMIN_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_NAME":
                                    PROFILE_VIEW_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_V":
                                    PROFILE_VIEW_STYLE_NAME_V = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_VP":
                                    PROFILE_VIEW_STYLE_NAME_VP = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_NAME_R":
                                    PROFILE_VIEW_STYLE_NAME_R = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_BANDSET_STYLE_NAME":
                                    PROFILEVIEW_BANDSET_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILEVIEW_PROFILE_BAND_STYLE_NAME":
                                    PROFILEVIEW_PROFILE_BAND_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "TABLE_PROFILECHECK_STYLE_NAME":
                                    TABLE_PROFILECHECK_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                case "PROFILE_VIEW_STYLE_1to1":
                                    PROFILE_VIEW_STYLE_1to1 = reader.ReadElementContentAsString();
                                    break;
                                case "TABLE_TRACKLOSS_STYLE_NAME":
                                    TABLE_TRACKLOSS_STYLE_NAME = reader.ReadElementContentAsString();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
            }
            catch (System.SystemException)
            {
#pragma warning disable CS0612
                // Any SystemException ends up here, for example a missing file or malformed XML.
                // Convert.ToChar(10) appends a line feed to the message.
                m_Editor.WriteMessage("Errore lettura file configurazione stili!" + Convert.ToChar(10));
#pragma warning restore CS0612
                esito = false;
            }
            return esito;
        }
        /// <summary>
        /// Uses the same reading pattern as leggeStili on nomefile_parvis, starting from the parvis
        /// element. It fills COEF_SORPASSO and COEF_CAMBIOCORSIA and returns false after an error
        /// message if reading fails.
        /// </summary>
        public bool leggeParVis()
        {
            bool esito = true;
            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_parvis))
                {
                    reader.XmlResolver = null;
                    reader.ReadToFollowing("parvis");

                    while (reader.Read())
                    {
                        // Verifica di essere un tag
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            switch (reader.Name)
                            {
                                case "sorpasso":
                                    // ReadElementContentAsDouble parses in XML Schema number
                                    // format, which does not depend on the machine culture. So 0.5
                                    // is accepted, while 0,5 raises an exception that the catch
                                    // turns into a false result.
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
            catch (System.SystemException)
            {
#pragma warning disable CS0612
                m_Editor.WriteMessage("Errore lettura file configurazione parametri visibilità!" + Convert.ToChar(10));
#pragma warning restore CS0612
                esito = false;
            }
            return esito;
        }
        /// <summary>
        /// Uses the same pattern on nomefile_paralt, starting from the paralt element. The numeric
        /// parameters of the vertical check are read as doubles and the four type settings
        /// (TipoRaccordo, TipoLivelletta, TipoDosso, TipoSacca) as strings.
        /// </summary>
        public bool leggeParAlt()
        {
            bool esito = true;
            try
            {
                using (XmlTextReader reader = new XmlTextReader(nomefile_paralt))
                {
                    reader.XmlResolver = null;
                    reader.ReadToFollowing("paralt");

                    while (reader.Read())
                    {
                        // Verifica di essere un tag
                        if (reader.NodeType == XmlNodeType.Element)
                        {
                            switch (reader.Name)
                            {
                                case "RminDossi":
                                    COEF_RMINDOSSI = reader.ReadElementContentAsDouble();
                                    break;
                                case "RminSacche":
                                    COEF_RMINSACCHE = reader.ReadElementContentAsDouble();
                                    break;
                                case "PassoVeolocitaMT":
                                    COEF_PASSOVELOCITAMT = reader.ReadElementContentAsDouble();
                                    break;
                                case "AccelerazioneVertMax":
                                    COEF_ACCELERAZIONEVERTMAX = reader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOcchioH1":
                                    COEF_ALTEZZAOCCHIOH1 = reader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOstacoloH2Arresto":
                                    COEF_ALTEZZAOSTACOLOH2ARRESTO = reader.ReadElementContentAsDouble();
                                    break;
                                case "AltezzaOstacoloH2Sorpasso":
                                    COEF_ALTEZZAOSTACOLOH2SORPASSO = reader.ReadElementContentAsDouble();
                                    break;
                                case "AngoloTeta":
                                    COEF_ANGOLOTETA = reader.ReadElementContentAsDouble();
                                    // AngoloTeta is written in degrees in the file and stored in
                                    // radians; for example 2 degrees becomes about 0.0349.
                                    COEF_ANGOLOTETA = COEF_ANGOLOTETA * (Math.PI / 180d);
                                    break;
                                case "AltezzaFari":
                                    COEF_ALTEZZAFARI = reader.ReadElementContentAsDouble();
                                    break;
                                case "TipoRaccordo":
                                    COEF_TIPORACCORDO = reader.ReadElementContentAsString();
                                    break;
                                case "TipoLivelletta":
                                    COEF_TIPOLIVELLETTA = reader.ReadElementContentAsString();
                                    break;
                                case "TipoDosso":
                                    COEF_TIPODOSSO = reader.ReadElementContentAsString();
                                    break;
                                case "TipoSacca":
                                    COEF_TIPOSACCA = reader.ReadElementContentAsString();
                                    break;
                                default:
                                    break;
                            }
                        }
                    }

                }
            }
            catch (System.SystemException)
            {
#pragma warning disable CS0612
                m_Editor.WriteMessage("Errore lettura file configurazione parametri di verifica altimetrica!" + Convert.ToChar(10));
#pragma warning restore CS0612
                // Coefficients read before the failing element keep their new values; the later
                // ones stay unchanged.
                esito = false;
            }
            return esito;
        }

        /// <summary>
        /// Gives the folder that contains the running assembly, which suits locating files
        /// installed beside it.
        /// </summary>
        public static string AssemblyDirectory
        {
            get
            {
                // CodeBase is the assembly's location as a file URI, so it must be turned back
                // into a plain path.
                string codeBase = System.Reflection.Assembly.GetExecutingAssembly().CodeBase;
                UriBuilder uri = new UriBuilder(codeBase);
                // UriBuilder.Path keeps URI escapes; unescaping turns sequences such as %20 back
                // into spaces before the directory is taken.
                string path = Uri.UnescapeDataString(uri.Path);
                return Path.GetDirectoryName(path);
            }
        }

        /// <summary>
        /// Builds a selection table of road classes. The first row has an empty nome and a prompt
        /// text, followed by one row per classe element in nomefile_classi_stradali. Both columns
        /// of each class row get the element's descrizione attribute, so value and displayed text
        /// coincide. There is no catch here, so a missing or malformed file throws to the caller.
        /// </summary>
        public DataTable comboClassi()
        {
            DataTable prop = new DataTable();
            prop.Clear();
            prop.Columns.Add("nome");
            prop.Columns.Add("descrizione");
            DataRow row = prop.NewRow();
            // The empty nome marks the prompt row, so a caller can tell it apart from a real
            // class.
            row["nome"] = "";
            row["descrizione"] = "Selezionare la classe";
            prop.Rows.Add(row);
            using (XmlTextReader reader = new XmlTextReader(nomefile_classi_stradali))
            {
                reader.XmlResolver = null;
                // ReadToFollowing finds classe elements at any depth in document order and returns
                // false after the last one, which ends the loop.
                while (reader.ReadToFollowing("classe"))
                {
                row = prop.NewRow();
                row["nome"] = reader.GetAttribute("descrizione");
                row["descrizione"] = reader.GetAttribute("descrizione");
                prop.Rows.Add(row);
                }
            }
            return prop;
        }

        /// <summary>
        /// Builds the alignment selection table: a prompt row with an empty id, then one row per
        /// entry of ALM_IDS in collection order. Each object is opened for read in the caller's
        /// transaction ts, which must still be active. Every id must refer to an Alignment, because
        /// any other object makes the as cast give null before alm.Id is read.
        /// </summary>
        private DataTable comboTracciati(Transaction ts, ObjectIdCollection ALM_IDS)
        {
            DataTable prop = new DataTable();
            prop.Clear();
            // Columns added by name alone are string columns, so both id and nome hold text.
            prop.Columns.Add("id");
            prop.Columns.Add("nome");
            DataRow row = prop.NewRow();
            row["id"] = "";
            row["nome"] = "Selezionare il tracciato";
            prop.Rows.Add(row);
            foreach (ObjectId almId in ALM_IDS)
            {
                Alignment alm = ts.GetObject(almId, OpenMode.ForRead) as Alignment;
                row = prop.NewRow();
                // The ObjectId is stored as its ToString text, so it has to be parsed or matched
                // as text to find the alignment again.
                row["id"] = alm.Id.ToString();
                row["nome"] = alm.Name;
                prop.Rows.Add(row);
            }
            return prop;
        }
    }
}
