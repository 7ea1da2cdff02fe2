/*
 * Wraps Civil 3D alignment constraint objects so that Dynamo graphs can build and pass them
 * around. Each public static factory forwards its arguments unchanged to the matching CreateBy
 * method on SCSSCSConstraints or SCSCSConstraints and stores the result in one untyped field.
 * Factories that take a Dynamo Point first convert it with ToPoint2d. Internal code gets the
 * concrete constraint back through ToSCSCS or ToSCSSCS, and it must pick the one matching the
 * factory family that built the instance.
 */
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.Civil.DatabaseServices;
using Autodesk.DesignScript.Geometry;
using Point = Autodesk.DesignScript.Geometry.Point;
using Autodesk.DesignScript.Runtime;

namespace Autodesk.Civil.DynamoNodes.AlignmentConstraintsExtensions
{
    /// <summary>
    /// Holds either an SCSSCSConstraints or an SCSCSConstraints object, depending on which factory
    /// made it, without recording which kind it is.
    /// </summary>
    public class AlignmentConstraints
    {
        /// <summary>
        /// Set only by the constructor and never reassigned, so one instance always wraps the same
        /// constraint object.
        /// </summary>
        private object _internal;

        /// <summary>
        /// Kept out of the Dynamo library so graph users never see the raw constraint object; the
        /// two conversion methods read the field through it.
        /// </summary>
        [IsVisibleInDynamoLibrary(false)]
        private object Internal
        {
            get { return _internal; }
        }

        /// <summary>
        /// Internal, so graph code can only get instances through the static factories below.
        /// </summary>
        internal AlignmentConstraints(object constraints)
        {
            _internal = constraints;
        }

        /// <summary>
        /// A plain cast: on an instance built by an SCSSCS factory it throws InvalidCastException,
        /// so callers must know which family created the instance.
        /// </summary>
        internal SCSCSConstraints ToSCSCS()
        {
            return (SCSCSConstraints)Internal;
        }

        /// <summary>
        /// The SCSSCS counterpart of ToSCSCS, with the same cast rule: it only succeeds on
        /// instances built by the SCSSCSBy factories.
        /// </summary>
        internal SCSSCSConstraints ToSCSSCS()
        {
            return (SCSSCSConstraints)Internal;
        }

        /// <summary>
        /// The SCSSCS factories share one parameter layout, four sp parameters and two radii, and
        /// differ only in their first argument, which picks the CreateBy method. The values pass
        /// through unchanged, with no checks here.
        /// </summary>
        public static AlignmentConstraints SCSSCSByArc1Angle(double arc1Angle, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc1Angle(arc1Angle, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByArc1Length(double arc1Len, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc1Length(arc1Len, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        /// <summary>
        /// A Dynamo Point is flattened to a 2D point by ToPoint2d before the call. Passing a null
        /// point makes this conversion fail before any constraint is built.
        /// </summary>
        public static AlignmentConstraints SCSSCSByArc1PassPt(Point passThroughPt, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc1PassPt(passThroughPt.ToPoint2d(), sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByArc2Angle(double arc2Angle, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc2Angle(arc2Angle, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByArc2Length(double arc2Len, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc2Length(arc2Len, sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByArc2PassPt(Point passThroughPt, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByArc2PassPt(passThroughPt.ToPoint2d(), sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByEndPoint(Point end, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByEndPoint(end.ToPoint2d(), sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }

        public static AlignmentConstraints SCSSCSByStartPoint(Point start, double sp1Param, double arc1Radius, double sp2Param, double sp3Param, double arc2Radius, double sp4Param, bool isParamAValue)
        {
            var scsscs = SCSSCSConstraints.CreateByStartPoint(start.ToPoint2d(), sp1Param, arc1Radius, sp2Param, sp3Param, arc2Radius, sp4Param, isParamAValue);
            return new AlignmentConstraints(scsscs);
        }


        /// <summary>
        /// The SCSCS factories take three sp parameters and two radii, one fewer sp parameter than
        /// the SCSSCS family. Their results are read back with ToSCSCS.
        /// </summary>
        public static AlignmentConstraints SCSCSByArc1Angle(double arc1Angle, double sp1Param, double arc1Radius , double sp2Param , double arc2Radius , double sp3Param , bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc1Angle(arc1Angle, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByArc1Length(double arc1Len, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc1Length(arc1Len, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        /// <summary>
        /// This overload takes a pass-through point and calls CreateByArc1PassPt. It shares its
        /// name with the length-based overload above, and C# tells them apart by whether the first
        /// argument is a Point or a double.
        /// </summary>
        public static AlignmentConstraints SCSCSByArc1Length(Point passThroughPt, double sp1Param, double arc1Radius , double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc1PassPt(passThroughPt.ToPoint2d(), sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByArc2Angle(double arc2Angle, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc2Angle(arc2Angle, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByArc2Length(double arc2Len, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc2Length(arc2Len, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByArc2PassPt(Point passThroughPt, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByArc2PassPt(passThroughPt.ToPoint2d(), sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByEndPoint(Point end, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByEndPoint(end.ToPoint2d(), sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByStartPoint(Point start, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByStartPoint(start.ToPoint2d(), sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        /// <summary>
        /// Unlike the SCSSCS family, the SCSCS factories also accept a length for the first or
        /// second tangent as the leading value.
        /// </summary>
        public static AlignmentConstraints SCSCSByTan1Length(double extTan1Len, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByTan1Length(extTan1Len, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }

        public static AlignmentConstraints SCSCSByTan2Length(double extTan2Len, double sp1Param, double arc1Radius, double sp2Param, double arc2Radius, double sp3Param, bool isParamAValue)
        {
            var scscs = SCSCSConstraints.CreateByTan2Length(extTan2Len, sp1Param, arc1Radius, sp2Param, arc2Radius, sp3Param, isParamAValue);
            return new AlignmentConstraints(scscs);
        }
    }
}
