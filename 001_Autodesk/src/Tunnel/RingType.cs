/*
 * Models a segmental tunnel ring as Dynamo geometry. Both public factories check their inputs,
 * build a list of segment angle pairs in degrees and call the private constructor. The constructor
 * derives the inner diameter and the short and long lengths, places the centre, back, front and
 * next-ring coordinate systems, then lofts and trims the ring solid. It then cuts that solid into
 * segments unless the joint inclination is too wide for the key. GetSegmentsGeometry picks each
 * joint's inclination sign from the ring system and segment order, and GenericSegment carves one
 * segment out of RingGeometry, so the ring solid must exist before segments are built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;

namespace Tunnel
{
    /// <summary>
    /// This class has all parameters necessary to represent a tunnel ring
    /// </summary>
    public class RingType
    {
        /// <summary>
        /// Outer diameter as passed in; the solids use half of it as the outer radius.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// external diameter
        /// </summary>
        public double Dext {get;}

        /// <summary>
        /// Derived in the constructor as Dext minus twice Thickness, so 5 and 0.5 give 4; a
        /// thickness of half Dext or more leaves zero or a negative diameter.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// internal diameter
        /// </summary>
        public double Dint { get; }

        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// tickness of the tunnel
        /// </summary>
        public double Thickness { get; }

        /// <summary>
        /// Nominal ring length. The solids and coordinate systems are computed once in the
        /// constructor, so setting L later leaves them unchanged.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// length
        /// </summary>
        public double L { get; set; }

        /// <summary>
        /// L minus Taper: with L 1 and Taper 0.05 it is 0.95.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// secondary lenght
        /// </summary>
        public double L1 { get; }

        /// <summary>
        /// L plus Taper, 1.05 for the same inputs; the ring tube is lofted over this length and
        /// each segment profile is thickened from it.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// secondary lenght
        /// </summary>
        public double L2 { get; }

        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// taper
        /// </summary>
        public double Taper { get; }

        /// <summary>
        /// Degrees from atan2(Taper, Dext): Taper 0.05 over Dext 5 gives about 0.573°. Here it only
        /// enlarges the end cutting boxes in GeRingGeometry.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// angle of the wedge
        /// </summary>
        public double Alpha { get; }

        /// <summary>
        /// Coordinate system on the global YZ plane before the ring is rotated by Angle; the centre
        /// system is derived from it.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// Ring centerline cs
        /// </summary>
        public CoordinateSystem CenterCSnoRot { get; set; }

        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// Ring centerline cs
        /// </summary>
        public CoordinateSystem CenterCoordinateSystem { get; set; }

        /// <summary>
        /// Obtained from the helper's start method applied to the rotated centre; GeRingGeometry
        /// removes everything behind its XY plane.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// back central cs
        /// </summary>
        public CoordinateSystem BackCoordinateSystem { get; set; }

        /// <summary>
        /// Obtained from the helper's end method; GeRingGeometry removes everything beyond its XY
        /// plane.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// front central cs
        /// </summary>
        public CoordinateSystem FrontCoordinateSystem { get; set; }

        /// <summary>
        /// Rotation in degrees about the start system's Z axis; both factories pass 0.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// angle of rotation
        /// </summary>
        public double Angle { get; set; }

        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// cs of the next ring
        /// </summary>
        public CoordinateSystem CS_NextRing { get; set; }

        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// Number of key positions
        /// </summary>
        public int Positions { get; set; }

        /// <summary>
        /// Count of angle pairs handed to the constructor.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// Number of segments
        /// </summary>
        public int Nsegments { get; set; }

        /// <summary>
        /// 360 divided by Positions, 22.5° for 16 positions. It is stored only; segment boundaries
        /// come from the angle list.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// Key angle
        /// </summary>
        public double KeyAngle { get; set; }

        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// Tunnel ecpansion system (Rectangular, Rhomboidal or Trapezoidal)
        /// </summary>
        public RingSystem RingSytem { get; set; }

        /// <summary>
        /// Trimmed ring body, or null when GeRingGeometry fails; every segment is cut from it.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// Solid of the ring body
        /// </summary>
        public Solid RingGeometry { get; set; }

        /// <summary>
        /// Joint inclination in degrees, applied with a sign per joint by GetSegmentsGeometry.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        /// <summary>
        /// angle
        /// </summary>
        public double Beta { get; set; }

        /// <summary>
        /// Null when the joint inclination is too wide for the first segment; an empty list for a
        /// Trapezoidal ring with an odd number of segments.
        /// </summary>
        [IsVisibleInDynamoLibrary(true)]
        /// <summary>
        /// solids of the every segments
        /// </summary>
        public List<Solid> SegmentsGeometry { get; set; }

        /// <summary>
        /// Constructor that builds a ring according to the input parameters
        /// </summary>
        /// <param name="dext">Exterior diameter</param>
        /// <param name="thickness">Tunnel thickness</param>
        /// <param name="taper">Taper length</param>
        /// <param name="l">Ring Length</param>
        /// <param name="keyPositions">Number of key positions</param>
        /// <param name="beta">Angle of taper</param>
        /// <param name="ringSystem">Ring system selected. The available systems are Rectangular, Rhomboidal and Trapezoidal</param>
        /// <param name="segmentsAngles">Angles of every segments</param>
        /// <param name="angle">Angle of Ring in tunnel</param>
        private RingType(double dext, double thickness, double taper, double l, int keyPositions, double beta,RingSystem ringSystem, List<List<double>> segmentsAngles, double angle)
        {
            Dext = dext;
            Dint = dext - 2 * thickness;
            Thickness = thickness;
            L = l;
            L1 = l - taper;
            L2 = l + taper;
            Taper = taper;
            // Math.Atan2 returns radians, converted here to degrees.
            Alpha = Math.Atan2(taper, dext) * 180 / Math.PI;
            RingSytem = ringSystem;
            // The YZ plane's normal is the global X axis, so the unrotated ring axis runs along X.
            CenterCSnoRot = CoordinateSystem.ByPlane(Plane.YZ());
            // The helpers receive this before construction ends, so only the dimensions assigned
            // above hold values for them; the temporary start system is disposed at the end of the
            // block.
            using (CoordinateSystem start = CoordinateSystemHelper.GetStart(CenterCSnoRot, this))
            {
                // Rotate about the start point's Z axis by angle degrees; with the factories' 0
                // the rotated system matches CenterCSnoRot.
                CoordinateSystem rotated = CenterCSnoRot.Rotate(start.Origin, start.ZAxis, angle);
                CoordinateSystem end = CoordinateSystemHelper.GetEnd(rotated, this);
                CenterCoordinateSystem = rotated;
                FrontCoordinateSystem = end;
                // Back is taken from the rotated system, whereas start above came from the
                // unrotated one.
                BackCoordinateSystem = CoordinateSystemHelper.GetStart(rotated, this);
                // GetNext receives this only after the centre, front and back systems are
                // assigned.
                CS_NextRing = CoordinateSystemHelper.GetNext(this, this);
            }          
            Angle = angle;
            Nsegments = segmentsAngles.Count;
            Positions = keyPositions;
            Beta = beta;
            KeyAngle = 360.0 / Positions;
            // Must follow the coordinate systems, which GeRingGeometry uses to place and trim the
            // tube.
            RingGeometry = GeRingGeometry();
            // Arc length of the first segment on the outer surface: angular width in radians times
            // the outer radius. For 16 key positions the key spans 22.5°, about 0.3927 rad, giving
            // 0.982 for Dext 5. Indexing [0] throws on an empty angle list.
            double widthOuterSide = Math.Abs(segmentsAngles[0][0] - segmentsAngles[0][1]) * Math.PI / 180 * Dext / 2;
            // Segments are skipped when the joint's offset over half the ring length,
            // tan(beta)·l/2, reaches half that width: beta 45° and l 1 give 0.5, above 0.491, so
            // SegmentsGeometry is null. Beta 0 passes whenever the width is positive.
            if (Math.Abs(Math.Tan(beta * Math.PI / 180) * l / 2) >= (widthOuterSide / 2)) SegmentsGeometry = null;
            else SegmentsGeometry = GetSegmentsGeometry(segmentsAngles, ringSystem);
        }

        /// <summary>
        /// Ring Constructor Dexistone. It needs keyPositions equal to (segmentsNumber-1)*k+1
        /// </summary>
        /// <param name="externalDiameter">External diameter of the tunnel</param>
        /// <param name="thickness">tunnel thickness</param>
        /// <param name="tapering">The maximum tapering length </param>
        /// <param name="lengthMed">Ring length between two wedges</param>
        /// <param name="segmentsNumber">Number of segments that you want. Note that these equals to number of external plats</param>
        /// <param name="keyPositions">Number of key positions</param>
        /// <param name="beta">Beta angle of taper. If there is taper, this angle has to be different from zero</param>
        /// <returns> Ring Type object </returns>
        public static RingType ByDimensions(double externalDiameter = 5, double thickness=0.5, double tapering = 0.05, double lengthMed = 1, int segmentsNumber = 6, int keyPositions = 16, double beta=0)
        {
            // Negative position counts give null.
            if (keyPositions < 0) return null;
            RingType rt = null;
            // The key spans one position: 360/16 = 22.5°.
            double angleKeystone = 360.0 / keyPositions;
            // At least two segments are required, which also keeps segmentsNumber - 1 non-zero for
            // the modulo below.
            if (segmentsNumber <= 1) return rt;
            // Each ordinary segment must cover a whole number of positions: 16 positions and 6
            // segments give 15 % 5 = 0, while 16 and 5 give 15 % 4 = 3 and return null.
            if ((keyPositions - 1) % (segmentsNumber - 1) != 0) return rt;
            List<List<double>> segmentsAngles = new List<List<double>>();
            // The key segment is centred on 0°: -11.25° to 11.25° for 16 positions.
            segmentsAngles.Add(new List<double> { -angleKeystone / 2, angleKeystone / 2 });
            // The ordinary segments share the other key positions evenly, starting where the key
            // ends: three each (67.5°) for 16 positions and 6 segments.
            double span = (keyPositions - 1) / (segmentsNumber - 1) * angleKeystone;
            // The first ordinary segment begins where the key ends: 11.25° to 78.75°.
            segmentsAngles.Add(new List<double> { angleKeystone / 2, angleKeystone / 2 + span });
            // Middle segments continue in steps of span: for k from 2 to 4 these are 78.75–146.25,
            // 146.25–213.75 and 213.75–281.25.
            for (int k = 2; k < segmentsNumber - 1; k++) segmentsAngles.Add(new List<double> { angleKeystone / 2 + span * (k - 1), angleKeystone / 2 + span * k });
            // The last segment closes onto the key's start, so its end (-11.25) is below its start
            // (281.25); GetSegmentsGeometry unwraps such pairs.
            segmentsAngles.Add(new List<double> { angleKeystone / 2 + span * (segmentsNumber - 2), -angleKeystone / 2 });
            // This factory always builds a Rectangular system with rotation 0.
            rt = new RingType(externalDiameter, thickness, tapering, lengthMed, keyPositions, beta, RingSystem.Rectangular, segmentsAngles, 0);
            return rt;
        }

        /// <summary>
        /// Ring Constructor. Note that the input too high, doesn't work. For example the tapering size could be lower than lengthMed
        /// </summary>
        /// <param name="externalDiameter">External diameter of the tunnel</param>
        /// <param name="thickness">tunnel thickness</param>
        /// <param name="tapering">The maximum tapering length </param>
        /// <param name="lengthMed">Ring length between two wedges</param>
        /// <param name="keyPositions">Number of key positions</param>
        /// <param name="beta">Beta angle of taper. If there is taper, this angle has to be different from zero</param>
        /// <param name="ringSystem">System of expansion of the tunnel. Rectangle, Rhomobidal or trapezoidal, both K0 or K1 and symmetric or asymmetric</param>
        /// <param name="segmentsAngles">Optional if you want to sets different angle</param>
        /// <returns>Ring object</returns>
        public static RingType ByDimensionsAndSystem(double externalDiameter, double thickness, double tapering, double lengthMed, int keyPositions, double beta, RingSystem ringSystem, List<List<double>> segmentsAngles)
        {
            // Fewer than five key positions give null; otherwise keyPositions is only stored and
            // does not shape the default angles.
            if (keyPositions < 5) return null;
            // Non-positive diameter, thickness or length, or a negative taper, give null; zero
            // taper is allowed.
            if ((externalDiameter <= 0) || (thickness <= 0) || (tapering < 0) || lengthMed<=0) return null;
            List<List<double>> angles = new List<List<double>>();
            // Without angles a six-segment layout is used: a 40° key centred on 0° and five 64°
            // segments, 40 + 5·64 = 360.
            if (segmentsAngles == null)
            {
                angles.Add(new List<double> { -20, 20 });
                angles.Add(new List<double> { 20, 84 });
                angles.Add(new List<double> { 84, 148 });
                angles.Add(new List<double> { 148, 212 });
                angles.Add(new List<double> { 212, 276 });
                // Ends at -20, the key's start, so this pair wraps past 360°.
                angles.Add(new List<double> { 276, -20});
            }
            else angles = segmentsAngles;
            // As in ByDimensions the rotation is 0; a caller's angle list reaches the constructor
            // with no check of its count or coverage here.
            RingType rt = new RingType(externalDiameter, thickness, tapering, lengthMed, keyPositions, beta, ringSystem, angles, 0);
            return rt;
        }

        /// <summary>
        /// Constuct the RingType geometry
        /// </summary>
        /// <returns>Solid geometry</returns>
        private Solid GeRingGeometry()
        {
            // Any exception from the geometry calls yields null, so RingGeometry can be null.
            try
            {
                // Tube end centres lie L2/2 either side of the centre along its Z axis, so the
                // tube spans the longer ring length.
                Point CenterPoint11 = Point.ByCartesianCoordinates(CenterCoordinateSystem, 0, 0, L2 / 2);
                Point CenterPoint22 = Point.ByCartesianCoordinates(CenterCoordinateSystem, 0, 0, -L2 / 2);
                Circle internalCircle11 = Circle.ByCenterPointRadiusNormal(CenterPoint11, Dint / 2, CenterCoordinateSystem.ZAxis);
                Circle externalCircle11 = Circle.ByCenterPointRadiusNormal(CenterPoint11, Dext / 2, CenterCoordinateSystem.ZAxis);
                Circle internalCircle22 = Circle.ByCenterPointRadiusNormal(CenterPoint22, Dint / 2, CenterCoordinateSystem.ZAxis);
                Circle externalCircle22 = Circle.ByCenterPointRadiusNormal(CenterPoint22, Dext / 2, CenterCoordinateSystem.ZAxis);
                // Lofting each circle pair gives a solid cylinder; subtracting the inner from the
                // outer leaves the hollow tube.
                Solid sol1 = Solid.ByLoft(new List<Curve> { internalCircle11, internalCircle22 });
                Solid sol2 = Solid.ByLoft(new List<Curve> { externalCircle11, externalCircle22 });
                Solid solFinal = sol2.Difference(sol1);
                // Dext/cos(Alpha) exceeds Dext and, multiplied by ten below, makes each cutting
                // box far wider than the ring.
                double internalRadiusRectangle = Dext / Math.Cos(Alpha * Math.PI / 180);
                // Cuboid.ByLengths centres the box on the front system; shifting it L2/2 along
                // that Z axis puts its near face on the front plane, so it removes only material
                // beyond the front.
                Geometry getCub = Cuboid.ByLengths(FrontCoordinateSystem, internalRadiusRectangle*10, internalRadiusRectangle * 10, L2).Translate(FrontCoordinateSystem.ZAxis, L2 / 2);
                // The matching box behind the back plane, shifted the opposite way.
                Geometry getCub2 = Cuboid.ByLengths(BackCoordinateSystem, internalRadiusRectangle * 10, internalRadiusRectangle * 10, L2).Translate(BackCoordinateSystem.ZAxis, -L2 / 2);
                // Removing both boxes trims the tube to the material between the back and front
                // planes. Translate returns Geometry, hence the casts.
                Solid solFinal2 = solFinal.Difference((Solid)getCub2).Difference((Solid)getCub);
                // Intermediates are released; only solFinal2 goes back to the caller.
                CenterPoint11.Dispose();
                CenterPoint22.Dispose();
                internalCircle11.Dispose();
                internalCircle22.Dispose();
                externalCircle11.Dispose();
                externalCircle22.Dispose();
                sol1.Dispose();
                sol2.Dispose();
                solFinal.Dispose();
                getCub.Dispose();
                getCub2.Dispose();
                return solFinal2;
            }
            catch { return null; }
        }

        /// <summary>
        /// Transform a solid ring body in a lost of segments
        /// </summary>
        /// <param name="segmentsAngles">List of angles</param>
        /// <param name="ringSystem">System</param>
        /// <returns></returns>
        private List<Solid> GetSegmentsGeometry(List<List<double>> segmentsAngles, RingSystem ringSystem)
        {
            List<Solid> segments = new List<Solid>();
            // counter is the 1-based position of the current pair in the list; each branch
            // increments it once.
            int counter = 1;
            int numberSegments = segmentsAngles.Count();
            // middle is read only in the Rhomboidal branch, where the two lines below always
            // replace this 3.
            int middle = 3;
            // For an even count the middle segment is n/2 + 1: 6 segments give (6-2)/2 + 2 = 4.
            if ((ringSystem == RingSystem.Rhomboidal) && (numberSegments % 2 == 0)) middle = (numberSegments - 2) / 2 + 2;
            // For an odd count: 7 segments give (7-3)/2 + 2 = 4.
            if ((ringSystem == RingSystem.Rhomboidal) && (numberSegments % 2 == 1)) middle = (numberSegments - 3) / 2 + 2;
            // With an odd count the last and first segments both take the odd pattern, so their
            // shared joint would get Beta from one side and -Beta from the other; an empty list is
            // returned instead.
            if ((ringSystem == RingSystem.Trapezoidal) && (numberSegments % 2 == 1)) return segments;
            foreach (List<double> l in segmentsAngles)
            {
                var arr = l.ToArray();
                // Unwrap so start is below end: [276, -20] becomes start -84, end -20. Equal
                // angles become start a-360 and end a, a full 360° span.
                var start = arr[0] < arr[1] ? arr[0] : arr[0] - 360;
                var end = start < arr[1] ? arr[1] : arr[1] + 360;
                // Rectangular: only the key's two joints are inclined. The key gets (-Beta, Beta),
                // the second segment Beta at its start to match the key's end, the last -Beta at
                // its end to match the key's start, and the rest straight joints.
                if (ringSystem == RingSystem.Rectangular)
                {
                    if (counter == 1)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, -Beta, Beta, RingGeometry));
                        counter += 1;
                    }
                    else if (counter == 2)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, Beta, 0, RingGeometry));
                        counter += 1;
                    }
                    else if (counter == numberSegments)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, 0, -Beta, RingGeometry));
                        counter += 1;
                    }
                    else
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, 0, 0, RingGeometry));
                        counter += 1;
                    }            
                }
                else if (ringSystem == RingSystem.Rhomboidal)
                {
                    // Rhomboidal: segments after the key and before the middle take (Beta, Beta),
                    // the middle (Beta, -Beta) and later ones (-Beta, -Beta), so each shared joint
                    // gets the same sign from both sides; for 6 segments the middle is the 4th.
                    if (counter == 1)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, -Beta, Beta, RingGeometry));
                        counter += 1;
                    }
                    else if (counter == middle)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, Beta, -Beta, RingGeometry));
                        counter += 1;
                    }
                    else if (counter < middle)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, Beta, Beta, RingGeometry));
                        counter += 1;
                    }
                    else if (counter > middle)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, -Beta, -Beta, RingGeometry));
                        counter += 1;
                    }
                }
                else if (ringSystem == RingSystem.Trapezoidal)
                {
                    // Trapezoidal: odd positions, starting with the key, take (-Beta, Beta) and
                    // even ones (Beta, -Beta), so neighbouring joints agree.
                    if (counter % 2 == 1)
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, -Beta, Beta, RingGeometry));
                        counter += 1;
                    }                  
                    else
                    {
                        segments.Add(GenericSegment(CenterCoordinateSystem, Dext / 2, Dint / 2, L2, start, end, Beta, -Beta, RingGeometry));
                        counter += 1;
                    }
                }
            }
            // Solids follow the order of segmentsAngles; a system matching none of the three
            // branches adds nothing.
            return segments;
        }

        /// <summary>
        /// Method to create a generic segment traslated from the central cs
        /// </summary>
        /// <param name="cs">Cs reference</param>
        /// <param name="rext">external exterior diameter</param>
        /// <param name="rint">internal diameter</param>
        /// <param name="L2">Length 2</param>
        /// <param name="angle_start">angle start</param>
        /// <param name="angle_end">angle end</param>
        /// <param name="beta_start">angle start cut</param>
        /// <param name="beta_end">angle end cut</param>
        /// <param name="ringSolid">ring solid</param>
        /// <returns>Solid segment</returns>
        private Solid GenericSegment(CoordinateSystem cs, double rext, double rint, double L2, double angle_start, double angle_end, double beta_start, double beta_end, Solid ringSolid)
        {
            // Angular widening in degrees from the joint's axial offset L2·tan(beta) measured
            // along the outer arc. With L2 1.05, beta 5° and rext 2.5 the offset is about 0.092
            // and the widening about 2.1°.
            double diffstart = beta_start == 0 ? 0 : Math.Abs((L2 * Math.Tan(beta_start * Math.PI / 180)) * 180 / (Math.PI * rext));
            double diffend = beta_end == 0 ? 0 : Math.Abs((L2 * Math.Tan(beta_end * Math.PI / 180)) * 180 / (Math.PI * rext));
            // The profile is widened by diffstart before the start and diffend past the end so the
            // inclined joint faces fall inside it; the +90 turns every angle a quarter turn from
            // the coordinate system's X axis.
            double a1 = angle_start + 90 - diffstart;
            double b1 = angle_end + 90+diffend;
            // Outer points p1, p5, p2 and inner p21, p51, p11 sit at a1, the midpoint and b1; p3,
            // p4, p31 and p41 lie on the exact, unwidened boundaries.
            using (Point p1 = Point.ByCylindricalCoordinates(cs, a1, 0, rext))
            {
                using (Point p2 = Point.ByCylindricalCoordinates(cs,b1, 0, rext))
                {
                    using (Point p3 = Point.ByCylindricalCoordinates(cs, angle_start+90, 0, rext))
                    {
                        using (Point p4 = Point.ByCylindricalCoordinates(cs, angle_end+90, 0, rext))
                        {
                            using (Point p5 = Point.ByCylindricalCoordinates(cs, (a1 + b1) / 2, 0, rext))
                            {
                                using (Point p11 = Point.ByCylindricalCoordinates(cs, b1, 0, rint))
                                {
                                    using (Point p21 = Point.ByCylindricalCoordinates(cs, a1, 0, rint))
                                    {
                                        using (Point p31 = Point.ByCylindricalCoordinates(cs, angle_end + 90, 0, rint))
                                        {
                                            using (Point p41 = Point.ByCylindricalCoordinates(cs, angle_start + 90, 0, rint))
                                            {
                                                using (Point p51 = Point.ByCylindricalCoordinates(cs, (a1 + b1) / 2, 0, rint))
                                                {
                                                    // The closed profile runs outer arc a, radial line
                                                    // c, inner arc b back from b1 to a1, then radial
                                                    // line d to p1; curveList keeps this loop order.
                                                    using (Arc a = Arc.ByThreePoints(p1, p5, p2))
                                                    {
                                                        using (Arc b = Arc.ByThreePoints(p11, p51, p21))
                                                        {
                                                            using (Line c = Line.ByStartPointEndPoint(p2, p11))
                                                            {
                                                                using (Line d = Line.ByStartPointEndPoint(p21, p1))

                                                                {

                                                                    // Lines e and f are not part of the profile; they
                                                                    // are the exact boundary radii about which the joint
                                                                    // planes are turned.
                                                                    using (Line e = Line.ByStartPointEndPoint(p4, p31))
                                                                    {
                                                                        using (Line f = Line.ByStartPointEndPoint(p41, p3))
                                                                        {
                                                                            List<Curve> curveList = new List<Curve>();
                                                                            curveList.Add(a);
                                                                            curveList.Add(c);
                                                                            curveList.Add(b);
                                                                            curveList.Add(d);
                                                                            using (var polycurve = PolyCurve.ByJoinedCurves(curveList))
                                                                            {
                                                                                using (Surface s = Surface.ByPatch(polycurve))
                                                                                {
                                                                                    // Thickening by 1.2·L2 makes the sector prism longer
                                                                                    // than the ring length L2.
                                                                                    using (Solid sSolid = s.Thicken(1.2 * L2))
                                                                                    {
                                                                                        // Subtracting twice leaves the part of the ring
                                                                                        // inside the prism: ring minus (ring minus prism).
                                                                                        using (Solid externalSolid = ringSolid.Difference(sSolid))
                                                                                        {
                                                                                            using (Solid internalSolid = ringSolid.Difference(externalSolid))
                                                                                            {
                                                                                                // Points one unit along Z from the boundary radii at
                                                                                                // mid-wall radius, so the vector to them from each
                                                                                                // boundary line's midpoint is parallel to the ring
                                                                                                // axis before rotation.
                                                                                                using (Point middle1 = Point.ByCylindricalCoordinates(cs, angle_start + 90, 1, (rext+rint)/2))
                                                                                                {
                                                                                                    using (Point middle2 = Point.ByCylindricalCoordinates(cs, angle_end + 90, 1, (rext + rint) / 2))
                                                                                                    {
                                                                                                        // Turning that point by beta degrees tilts the axial
                                                                                                        // direction; reversing f makes both rotation axes
                                                                                                        // run from outer to inner radius, like e.
                                                                                                        using (Point rotated1 = (Point)middle1.Rotate(f.PointAtParameter(0.5), f.Direction.Reverse(), beta_start))
                                                                                                        {
                                                                                                            using (Point rotated2 = (Point)middle2.Rotate(e.PointAtParameter(0.5), e.Direction, beta_end))
                                                                                                            {
                                                                                                                // Each joint plane contains its boundary radius and
                                                                                                                // the tilted axial direction; with beta 0 it is the
                                                                                                                // radial plane through the ring axis.
                                                                                                                Plane middle_plane1 = Plane.ByOriginXAxisYAxis(f.PointAtParameter(0.5), Vector.ByTwoPoints(f.PointAtParameter(0.5), rotated1), f.Direction.Reverse());
                                                                                                                Plane middle_plane2 = Plane.ByOriginXAxisYAxis(e.PointAtParameter(0.5), Vector.ByTwoPoints(e.PointAtParameter(0.5), rotated2), e.Direction);
                                                                                                                // The box half-size is the larger of the outer
                                                                                                                // diameter and L2, enough to cover the ring on one
                                                                                                                // side of each plane.
                                                                                                                double height = Math.Max((rext * 2), L2);
                                                                                                                using (CoordinateSystem cs1 = CoordinateSystem.ByPlane(middle_plane1))
                                                                                                                {
                                                                                                                    using (CoordinateSystem cs2 = CoordinateSystem.ByPlane(middle_plane2))
                                                                                                                    {
                                                                                                                        // The box centred on cs1 is shifted height along
                                                                                                                        // cs1's +Z, so it fills the half-space on that side
                                                                                                                        // of the first joint plane; the second box goes the
                                                                                                                        // opposite way from the second plane.
                                                                                                                        using (Solid getCub = ((Solid)Cuboid.ByLengths(cs1, 2 * height, 2 * height, 2 * height).Translate(cs1.ZAxis.Reverse(), -height)))
                                                                                                                        {
                                                                                                                            using (Solid getCub2 = ((Solid)Cuboid.ByLengths(cs2, 2 * height, 2 * height, 2 * height).Translate(cs2.ZAxis.Reverse(), height)))
                                                                                                                            {
                                                                                                                                List<Solid> halfcuts = new List<Solid> { getCub, getCub2 };
                                                                                                                                // Removing both half-spaces leaves the segment
                                                                                                                                // between its two joint planes; the using blocks
                                                                                                                                // dispose every intermediate once this returns.
                                                                                                                                return internalSolid.DifferenceAll(halfcuts);
                                                                                                                            }
                                                                                                                        }
                                                                                                                    }
                                                                                                                }
                                                                                                            }
                                                                                                        }
                                                                                                    }
                                                                                                }
                                                                                            }
                                                                                        }
                                                                                    }
                                                                                }
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
