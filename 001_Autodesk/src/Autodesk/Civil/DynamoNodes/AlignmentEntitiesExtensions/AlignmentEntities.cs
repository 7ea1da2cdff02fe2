using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.DesignScript.Runtime;
using Autodesk.DesignScript.Geometry;

using Autodesk.Civil.DynamoNodes;
using Autodesk.Civil.DynamoNodes.AlignmentEntitiesExtensions;
using Autodesk.Civil.DynamoNodes.AlignmentSubEntitiesExtensions;
using Autodesk.Civil.DynamoNodes.AlignmentConstraintsExtensions;

using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.ApplicationServices;
using Document = Autodesk.AutoCAD.DynamoNodes.Document;
using OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode;
using ACG = Autodesk.AutoCAD.Geometry;
using ACDB = Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.DynamoNodes.AlignmentEntitiesExtensions
{
    /// <summary>
    /// Hidden from the Dynamo library. Only the members marked visible below appear as nodes. Every
    /// node opens the alignment for write inside one document transaction, adds a single entity
    /// through the Civil 3D entity collection, and returns the same Alignment wrapper together with
    /// the sub-entities of the new entity.
    /// </summary>
    [IsVisibleInDynamoLibrary(false)]
    public static class AlignmentEntities
    {
        /// <summary>
        /// Maps the integer input of the spiral nodes onto SpiralType. The numbering must stay in
        /// step with the definitionType lists in the node documentation, because callers pick a
        /// value by that list.
        /// </summary>
        private static SpiralType GetSpiralDefinitionType(int definitionType)
        {
            // This starting value is never returned. Every value that passes the range check is
            // assigned by one of the branches below.
            SpiralType spiralType = SpiralType.Clothoid;
            // Values outside 0 to 15 throw before any mapping. A wrong input therefore fails the
            // node and no mapping is silently substituted.
            if (definitionType < 0 || definitionType > 15)
            {
                throw new Exception("Input must be between 0 and 15");
            }

            if (definitionType == 0)
            {
                spiralType = SpiralType.Bloss;
            }
            else if (definitionType == 1)
            {
                spiralType = SpiralType.LeastAbsoluteDeflection;
            }
            else if (definitionType == 2)
            {
                spiralType = SpiralType.Clothoid;
            }
            else if (definitionType == 3)
            {
                spiralType = SpiralType.Biquadratic;
            }
            else if (definitionType == 4)
            {
                spiralType = SpiralType.Cubic;
            }
            else if (definitionType == 5)
            {
                spiralType = SpiralType.CustomBiquadratic;
            }
            else if (definitionType == 6)
            {
                spiralType = SpiralType.CustomCubic;
            }
            else if (definitionType == 7)
            {
                spiralType = SpiralType.CustomCubicParabola;
            }
            else if (definitionType == 8)
            {
                spiralType = SpiralType.CustomParabola;
            }
            else if (definitionType == 9)
            {
                spiralType = SpiralType.CustomSemiquadratic;
            }
            else if (definitionType == 10)
            {
                spiralType = SpiralType.CustomSine;
            }
            else if (definitionType == 11)
            {
                spiralType = SpiralType.CustomUserDefined;
            }
            else if (definitionType == 12)
            {
                spiralType = SpiralType.Parabola;
            }
            else if (definitionType == 13)
            {
                spiralType = SpiralType.Radioid;
            }
            else if (definitionType == 14)
            {
                spiralType = SpiralType.Sinusoid;
            }
            else if (definitionType == 15)
            {
                spiralType = SpiralType.UserDefined;
            }

            return spiralType;
        }

        /// <summary>
        /// Maps 0 to Length and 1 to RadiusChordAngle. Any other value throws.
        /// </summary>
        private static ACDB.SpiralParamType GetSpiralParameterType(int paramType)
        {
            if (paramType < 0 || paramType > 1)
            {
                throw new Exception("paramType must be either 0 or 1");
            }
            // Length is kept for 0. Only 1 changes it.
            ACDB.SpiralParamType spParamType = ACDB.SpiralParamType.Length;
            if (paramType == 1)
            {
                spParamType = ACDB.SpiralParamType.RadiusChordAngle;
            }

            return spParamType;
        }

        /// <summary>
        /// Maps 0 to 8 onto CurveParamType in the order given in the paramType documentation. For
        /// example, 2 gives Length and 7 gives Delta.
        /// </summary>
        private static ACDB.CurveParamType GetCurveParamType(int paramType)
        {
            // The range is checked first, so the Length default below is only a placeholder. Each
            // accepted value is then set by its own branch.
            if (paramType < 0 || paramType > 8)
            {
                throw new Exception("paramType must be between 0 and 8");
            }
            ACDB.CurveParamType curveParamType = ACDB.CurveParamType.Length;
            if (paramType == 0)
            {
                curveParamType = ACDB.CurveParamType.ArcArea;
            }
            else if (paramType == 1)
            {
                curveParamType = ACDB.CurveParamType.ArcChordBearing;
            }
            else if (paramType == 2)
            {
                curveParamType = ACDB.CurveParamType.Length;
            }
            else if (paramType == 3)
            {
                curveParamType = ACDB.CurveParamType.LengthBearing;
            }
            else if (paramType == 4)
            {
                curveParamType = ACDB.CurveParamType.RadiusArea;
            }
            else if (paramType == 5)
            {
                curveParamType = ACDB.CurveParamType.RadiusAreaChordAngle;
            }
            else if (paramType == 6)
            {
                curveParamType = ACDB.CurveParamType.RadiusChordAngle;
            }
            else if (paramType == 7)
            {
                curveParamType = ACDB.CurveParamType.Delta;
            }
            else if (paramType == 8)
            {
                curveParamType = ACDB.CurveParamType.GeometryPoint;
            }

            return curveParamType;
        }

        /// <summary>
        /// Maps 0 to Floating and 1 to Free. Other values throw.
        /// </summary>
        private static ACDB.CurveType GetCurveType(int curveType)
        {
            if (curveType < 0 || curveType > 1)
            {
                throw new Exception("curveType must be either 0 or 1");
            }
            ACDB.CurveType curveTypeLocal = ACDB.CurveType.Floating;
            if (curveType == 1)
            {
                curveTypeLocal = ACDB.CurveType.Free;                
            }
            return curveTypeLocal;
        }

        /// <summary>
        /// Maps 0 to Beginning and 1 to End. Other values throw.
        /// </summary>
        private static ACDB.EntityAttachType GetAttachType(int attachType)
        {
            // Set before the range check, but an out-of-range value still throws before this value
            // is used.
            ACDB.EntityAttachType entityAttachType = ACDB.EntityAttachType.Beginning;
            if (attachType < 0 || attachType > 1)
            {
                throw new Exception("attachType must be either 0 or 1");

            }
            if (attachType == 1)
            {
                entityAttachType = ACDB.EntityAttachType.End;
            }
            return entityAttachType;
        }

        /// <summary>
        /// Maps 0 to Entrance and 1 to Exit. Other values throw.
        /// </summary>
        private static ACDB.SpiralCurveType GetSpiralCurveType(int spiralCurveType)
        {
            if (spiralCurveType < 0 || spiralCurveType > 1)
            {
                throw new Exception("SpiralCurveType must be an integer between 0 and 1");
            }
            ACDB.SpiralCurveType spCurveType = ACDB.SpiralCurveType.Entrance;

            if (spiralCurveType == 1)
            {
                spCurveType = ACDB.SpiralCurveType.Exit;
            }
            return spCurveType;
        }


        #region Overloads of FixedCurve

        /// <summary>
        /// Add a fixed curve to an alignment tangent to a selected subentity.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param> 
        /// <param name="passThrough"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, AlignmentSubEntity previous, Point passThrough)
        {
            // Stays empty if the created arc reports no sub-entities.
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Disposing the context at the end of the block ends the transaction. The sub-entities
            // are therefore read inside it, while the alignment is still open.
            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                // The alignment is opened for write because adding an entity changes its entity
                // collection.
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The arc is tied to the entity that owns the given sub-entity, not to the
                // sub-entity itself.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    previous.Entity.EntityId,
                    passThrough.ToPoint3d());

                // One wrapper is made per sub-entity of the new arc, in the order the arc reports
                // them.
                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    // The entity index is taken as the last slot of the collection, which is where
                    // the newly added entity is expected to sit. If that ever differs, the
                    // wrappers point at the wrong entity.
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            // The input alignment wrapper is passed back unchanged, so later nodes can chain on
            // the updated drawing object.
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve or line, depending on the geometry of the three points.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="passThroughPt1"></param>
        /// <param name="directionAtPt1"></param>
        /// <param name="passThroughPt2"></param>
        /// <param name="directionAtPt2"></param>
        /// <param name="passThroughPt3"></param>
        /// <param name="directionAtPt3"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedLineOrCurve(this Alignment alignment, Point passThroughPt1, Vector directionAtPt1, Point passThroughPt2, Vector directionAtPt2, Point passThroughPt3, Vector directionAtPt3)
        {
            // Replaced by one of the two branches, so the empty dictionary is never returned.
            Dictionary<string, object> out_dict = new Dictionary<string, object>();
            // IsAlmostEqualTo compares whole vectors, so reversed or differently scaled directions
            // count as different. Only when all three directions match is the path treated as
            // straight.
            if(directionAtPt1.IsAlmostEqualTo(directionAtPt2) &&
                directionAtPt3.IsAlmostEqualTo(directionAtPt2))
            {
                // The straight case uses only the first and third points, as the two ends of the
                // line.
                out_dict = alignment.AddFixedLine(passThroughPt1, passThroughPt3);
            }
            else
            {
                // The curved case passes through the first and third points and ends along the
                // third direction.
                out_dict = alignment.AddFixedCurve(passThroughPt1, passThroughPt3, directionAtPt3);
            }

            return out_dict;
        }

        /// <summary>
        /// Add a fixed lines or curves to an alignment using DesignScript geometry.
        /// Due to limitations of civil3d nodes and alignments, the start and end curves must be added before any others.
        /// </summary>
        /// <param name="alignment"></param>         
        /// <param name="curve"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedLinesOrCurves(this Alignment alignment, Curve curve)
        {
            // The input curve is broken into pieces that are added one by one, in the order they
            // come from the curve.
            IList<Curve> curves = new List<Curve>();
            CoordinateSystem csBeg = null;
            CoordinateSystem csMid = null;
            CoordinateSystem csEnd = null;
            Vector vecBeg = null;
            Vector vecMid = null;
            Vector vecEnd = null;
            Point ptStart = null;
            Point ptEnd = null;
            // A PolyCurve is split into its own segments. Any other geometry is exploded, and
            // every piece must cast to Curve or the node throws.
            if (curve is PolyCurve)
            {
                curves = ((Autodesk.DesignScript.Geometry.PolyCurve)(curve)).Curves().ToList();
            } else
            {
                // For a single simple curve, Explode is expected to give back that curve alone, so
                // one element is added.
                curves = ((Autodesk.DesignScript.Geometry.Geometry)curve).Explode().Cast<Curve>().ToList();
            }
            foreach(Curve c in curves)
            {
                // Parameters here are normalised, so 0, 0.5 and 1 are the start, middle and end of
                // each piece, whatever its length.
                csBeg = c.CoordinateSystemAtParameter(0.0); //this is the same as the start point and vector 
                csMid = c.CoordinateSystemAtParameter(0.5); //this is the same as the mid point test 
                csEnd = c.CoordinateSystemAtParameter(1.0); //this is the same as the end point

                // The Y axis of the coordinate system at a parameter is used as the travel
                // direction there. Equal Y axes at the start, middle and end mark a straight
                // piece.
                vecBeg = csBeg.YAxis;
                vecMid = csMid.YAxis;
                vecEnd = csEnd.YAxis;

                ptStart = csBeg.Origin;
                ptEnd = csEnd.Origin;

                // The middle direction is tested as well, so a curve that starts and ends in the
                // same direction, such as an S bend, is not taken as a line.
                if (vecBeg.IsAlmostEqualTo(vecMid) && vecEnd.IsAlmostEqualTo(vecMid))
                {
                    // The dictionaries returned for each piece are dropped. The final result is
                    // read back from the alignment instead.
                    alignment.AddFixedLine(ptStart, ptEnd);
                } else
                {
                    // The arc is fixed by its two end points and the direction at its end.
                    alignment.AddFixedCurve(ptStart, ptEnd, vecEnd);
                }
            }
            // GetSubEntities returns every sub-entity of the alignment, so entities that existed
            // before this call are included too. An empty curve list adds nothing, and only the
            // existing sub-entities come back.
            return new Dictionary<string, object>
            {
                {"Alignment", alignment }, {"SubEntities", alignment.GetSubEntities() }
            };
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing two points and an end direction.
        /// </summary>
        /// <param name="alignment"></param>         
        /// <param name="passThroughPt1"></param>         
        /// <param name="passThroughPt2"></param>         
        /// <param name="directionAtPt2"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point passThroughPt1, Point passThroughPt2, Vector directionAtPt2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The arc runs through both points and ends tangent to the given direction.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    passThroughPt1.ToPoint3d(),
                    passThroughPt2.ToPoint3d(),
                    directionAtPt2.ToVector3d());

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing a central point, a pass through point, and the direction of the curve.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="centerPt"></param> 
        /// <param name="passThroughPt"></param>
        /// <param name="isClockwise"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point centerPt, Point passThroughPt, bool isClockwise)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The centre and the pass-through point fix the radius. isClockwise picks which
                // way the arc turns.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    centerPt.ToPoint3d(),
                    passThroughPt.ToPoint3d(),
                    isClockwise);

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing two points and a radius.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="passThroughPt1"></param> 
        /// <param name="passThroughPt2"></param>
        /// <param name="radius"></param>
        /// <param name="isClockwise"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point passThroughPt1, Point passThroughPt2, double radius, bool isClockwise)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Two points and a radius allow arcs that bend either way. isClockwise picks one
                // of them.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    passThroughPt1.ToPoint3d(),
                    passThroughPt2.ToPoint3d(),
                    radius,
                    isClockwise);

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing a pass through point and the direction at that point.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="passThroughPt1"></param> 
        /// <param name="directionAtPt1"></param>
        /// <param name="passThroughPt2"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point passThroughPt1, Vector directionAtPt1, Point passThroughPt2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The arc starts at the first point along the given direction and ends at the
                // second point.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    passThroughPt1.ToPoint3d(),
                    directionAtPt1.ToVector3d(),
                    passThroughPt2.ToPoint3d());

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing a pass through point, the direction at that point, and the radius.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="passThroughPt1"></param> 
        /// <param name="directionAtPt1"></param>
        /// <param name="radius"></param>
        /// <param name="isClockwise"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point passThroughPt1, Vector directionAtPt1, double radius, bool isClockwise)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The arc starts at the point along the given direction with the given radius.
                // isClockwise sets the side it bends to.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    passThroughPt1.ToPoint3d(),
                    directionAtPt1.ToVector3d(),
                    radius,
                    isClockwise);

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing a center point, the radius, and the direction of the curve.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="centerPt"></param> 
        /// <param name="radius"></param>
        /// <param name="isClockwise"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, Point centerPt, double radius, bool isClockwise)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Only the centre, radius and turning direction are given, so this adds a full
                // circle position and no end points.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    centerPt.ToPoint3d(),
                    radius,
                    isClockwise);

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment tangent to a selected subentity by passing a start, middle and end point.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param> 
        /// <param name="start"></param>
        /// <param name="middle"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, AlignmentSubEntity previous, Point start, Point middle, Point end)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Tangent to the entity of previous, through the start, middle and end points.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    previous.Entity.EntityId, 
                    start.ToPoint3d(),
                    middle.ToPoint3d(),
                    end.ToPoint3d());

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a fixed curve to an alignment by passing in two points a radius.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>           
        /// <param name="passThroughPt1"></param>
        /// <param name="passThroughPt2"></param>
        /// <param name="radius"></param>
        /// <param name="isClockwise"></param>
        /// <param name="isGreaterThan180"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedCurve(this Alignment alignment, AlignmentSubEntity previous, Point passThroughPt1, Point passThroughPt2, double radius, bool isClockwise, bool isGreaterThan180)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // isGreaterThan180 picks between the two arcs that share the same chord and
                // radius.
                ACDB.AlignmentArc arc = ec.AddFixedCurve(
                    previous.Entity.EntityId,
                    passThroughPt1.ToPoint3d(),
                    passThroughPt2.ToPoint3d(),
                    radius,
                    isClockwise,
                    isGreaterThan180);

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        #endregion

        #region Overloads of FixedLine

        /// <summary>
        /// Add a fixed line to an alignment by passing a start and end point.
        /// </summary>
        /// <param name="alignment"></param>        
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedLine(this Alignment alignment, Point start, Point end)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // A line between two points has no tangency constraint with its neighbours.
                ACDB.AlignmentLine line = ec.AddFixedLine(
                    start.ToPoint3d(),
                    end.ToPoint3d());

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);

                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed line to an alignment tangent to a subentity by passing in a start and end point.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param> 
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedLine(this Alignment alignment, AlignmentSubEntity previous, Point start, Point end)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The line is tied to the entity of previous and runs from start to end.
                ACDB.AlignmentLine line = ec.AddFixedLine(
                    previous.Entity.EntityId,
                    start.ToPoint3d(), 
                    end.ToPoint3d());

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);

                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed line to an alignment tangent to a subentity by passing in a double length.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param> 
        /// <param name="distance"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedLine(this Alignment alignment, AlignmentSubEntity previous, double distance)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Continues tangent from the entity of previous for the given distance.
                ACDB.AlignmentLine line = ec.AddFixedLine(
                   previous.Entity.EntityId, 
                   distance);

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);

                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        #endregion

        #region Overloads of FixedSpiral

        /// <summary>
        /// Add a fixed spiral to an alignment tangent to subentity, by passing in a start, intersection of tangents, and an end point.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>
        /// <param name="start"></param>
        /// <param name="spiralPI"></param>
        /// <param name="end"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedSpiral(this Alignment alignment, AlignmentSubEntity previous, Point start, Point spiralPI, Point end, int definitionType = 2)
        {
            // definitionType defaults to 2, which maps to Clothoid.
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Here the spiral type is converted after the alignment is opened. An invalid
                // value throws inside the transaction, so nothing is added.
                SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);

                // The start point, the tangent intersection and the end point fix the spiral,
                // which is tied to the entity of previous.
                ACDB.AlignmentSpiral spiral = ec.AddFixedSpiral(
                    previous.Entity.EntityId,
                    start.ToPoint3d(),
                    spiralPI.ToPoint3d(),
                    end.ToPoint3d(),
                    spiralDefOut);

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed spiral to an alignment tangent to subentity, by passing in a start, intersection of tangents, a radius and a length.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>
        /// <param name="start"></param>
        /// <param name="spiralPI"></param>
        /// <param name="radius"></param>
        /// <param name="length"></param>
        /// <param name="isClockwise"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <param name="spiralCurveType">0: Entrance, 1: Exit.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedSpiral(this Alignment alignment, 
            AlignmentSubEntity previous, 
            Point start, 
            Point spiralPI, 
            double radius, 
            double length,
            bool isClockwise,
            int definitionType = 2,
            int spiralCurveType = 0)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Both integer inputs are converted before the transaction opens, so a bad value fails
            // the node before the drawing is touched.
            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralCurveType spiralCurveId = GetSpiralCurveType(spiralCurveType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;                
                // The argument order of the API call differs from the node order: the curve type
                // comes before isClockwise.
                ACDB.AlignmentSpiral spiral = ec.AddFixedSpiral(
                    previous.Entity.EntityId,
                    start.ToPoint3d(),
                    spiralPI.ToPoint3d(),                    
                    radius,
                    length,
                    spiralCurveId,
                    isClockwise, 
                    spiralDefOut);

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed spiral to an alignment between two tangents by passing in radii at the start and end,
        /// as well as the length of the spiral.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>
        /// <param name="start"></param>
        /// <param name="spiralPI"></param>
        /// <param name="startRadius"></param>
        /// <param name="endRadius"></param>
        /// <param name="length"></param>
        /// <param name="isClockwise"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedSpiral(this Alignment alignment, 
            AlignmentSubEntity previous, 
            Point start, 
            Point spiralPI, 
            double startRadius, 
            double endRadius, 
            double length, 
            bool isClockwise, 
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;
                // startRadius and endRadius describe a transition between two curvatures over the
                // given length.
                ACDB.AlignmentSpiral spiral = ec.AddFixedSpiral(
                    previous.Entity.EntityId,
                    start.ToPoint3d(),
                    spiralPI.ToPoint3d(),
                    startRadius,
                    endRadius,
                    length,
                    isClockwise,
                    spiralDefOut);

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed spiral to an alignment tangent to a subentity by passing in a radius and length.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>
        /// <param name="radius"></param>
        /// <param name="length"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <param name="spiralCurveType">0: Entrance, 1: Exit, the other options are invalid here.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedSpiral(this Alignment alignment,
            AlignmentSubEntity previous,
            double radius,
            double length,
            int definitionType = 2,
            int spiralCurveType = 0)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Only 0 (Entrance) and 1 (Exit) are accepted, matching the spiralCurveType
            // documentation.
            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralCurveType spiralCurveId = GetSpiralCurveType(spiralCurveType);
            
            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;
                // The direction comes from the entity of previous, so no isClockwise is passed
                // here.
                ACDB.AlignmentSpiral spiral = ec.AddFixedSpiral(
                    previous.Entity.EntityId,
                    radius,
                    length,
                    spiralCurveId,
                    spiralDefOut);

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }

        /// <summary>
        /// Add a fixed spiral to an alignment between two tangents by passing in radii at the start and end,
        /// as well as the length of the spiral.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous"></param>
        /// <param name="startRadius"></param>
        /// <param name="endRadius"></param>
        /// <param name="length"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFixedSpiral(this Alignment alignment,
            AlignmentSubEntity previous,
            double startRadius,
            double endRadius,
            double length,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;
                // The radii at both ends and the length are given, so the spiral joins two
                // curvatures and is tied to the entity of previous.
                ACDB.AlignmentSpiral spiral = ec.AddFixedSpiral(
                    previous.Entity.EntityId,
                    startRadius,
                    endRadius,
                    length,
                    spiralDefOut);

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>
            {
                { "Alignment", alignment },
                { "SubEntities", subEntities}
            };
        }
        #endregion

        #region Overloads of Floating
        /// <summary>
        /// Add a floating arc with a spiral preceding it to an alignment between two tangents, by passing in attachment point, attachment type,
        /// spiral parameter, spiral parameter type, definition of the spiral, radius, pass through point, and whether the arc exceeds 180 degrees.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="attach">Parent sub-entity to which the floating arc will be attached.</param>
        /// <param name="attachType">Point on the parent sub-entity to which the floating arc will be attached.  The options are either the beginning or end of the sub-entity.
        /// 0: Beginning, 1: End</param> 
        /// <param name="spParam">Either the spiral length or the radius chord angle of the spiral segment</param> 
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="radius">Radius of the floating arc.</param>
        /// <param name="passThroughPt">A point through which the floating arc passes.</param>
        /// <param name="isGreaterThan180">True if the delta angle between the tangent and passthrough point is greater thatn 180 degrees.</param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingArcWithSpiral(this Alignment alignment, 
            AlignmentSubEntity attach,
            int attachType,
            double spParam,
            int spiralParamType,
            double radius,
            Point passThroughPt,
            bool isGreaterThan180,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // All three integer inputs are checked before the transaction opens. The first invalid
            // one throws and nothing is added.
            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.EntityAttachType entityAttachType = GetAttachType(attachType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);


            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The result is an SCS group, so the returned sub-entities cover both the spiral
                // and the arc. spParam is read as a length or a radius chord angle, depending on
                // spParamType.
                ACDB.AlignmentSCS spiralArc = ec.AddFloatingArcWithSpiral(
                    attach.Entity.EntityId,
                    entityAttachType,
                    spParam,
                    spParamType,
                    radius,
                    passThroughPt.ToPoint3d(),
                    isGreaterThan180,
                    spiralDefOut);

                for (int i = 0; i < spiralArc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralArc, acAlignment.Entities.Count - 1, i, spiralArc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating arc with a spiral preceding it to an alignment between two tangents, by passing in attachment point, attachment type,
        /// spiral parameter, spiral parameter type, definition of the spiral, radius, arc length, and clockwise or counterclockwise
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="attach">Parent sub-entity to which the floating arc will be attached.</param>
        /// <param name="attachType">Point on the parent sub-entity to which the floating arc will be attached.  The options are either the beginning or end of the sub-entity.
        /// 0: Beginning, 1: End</param> 
        /// <param name="spParam">Either the spiral length or the radius chord angle of the spiral segment</param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="radius">Radius of the floating arc.</param>
        /// <param name="arcLength">Length of the curve.</param>
        /// <param name="isClockwise">True if the floating curve is to the right side of the tangent direction.</param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingArcWithSpiral(this Alignment alignment,
            AlignmentSubEntity attach,
            int attachType,
            double spParam,
            int spiralParamType,
            double radius,
            double arcLength,
            bool isClockwise,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.EntityAttachType entityAttachType = GetAttachType(attachType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);


            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // This has the same attachment as the pass-through version, but the arc is fixed
                // by its length and turning direction.
                ACDB.AlignmentSCS spiralArc = ec.AddFloatingArcWithSpiral(
                    attach.Entity.EntityId,
                    entityAttachType,
                    spParam,
                    spParamType,
                    radius,
                    arcLength,
                    isClockwise,
                    spiralDefOut);

                for (int i = 0; i < spiralArc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralArc, acAlignment.Entities.Count - 1, i, spiralArc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating CSS to an alignment between two tangents, by passing in a subentity to which the floating curve is attached, 
        /// the offset tangents points, the spiral definitions and parameter types.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="next">Parent subentity to which the floating CSS will be attached.</param>
        /// <param name="passThroughPoint1"></param> 
        /// <param name="passThroughPoint2"></param>
        /// <param name="sp3Param"></param>
        /// <param name="sp4Param"></param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCSS(this Alignment alignment, 
            AlignmentSubEntity next,
            Point passThroughPoint1,
            Point passThroughPoint2,
            double sp3Param,
            double sp4Param,
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The attached entity is passed first under the name next, since the CSS group is
                // placed before that entity. sp3Param and sp4Param share the single spParamType.
                ACDB.AlignmentSSCSS css = ec.AddFloatingCSS(
                    next.Entity.EntityId,
                    passThroughPoint1.ToPoint3d(),
                    passThroughPoint2.ToPoint3d(),
                    sp3Param,
                    sp4Param,
                    spParamType,
                    spiralDefOut);

                for (int i = 0; i < css.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, css, acAlignment.Entities.Count - 1, i, css[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating CSS to an alignment between two tangents, by passing in a subentity to which the floating curve is attached, 
        /// a radius and a passthrough point, the spiral definitions and parameter types.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="next">Parent subentity to which the floating CSS will be attached.</param>
        /// <param name="radius"></param>
        /// <param name="passThroughPt"></param>
        /// <param name="sp3Param"></param>
        /// <param name="sp4Param"></param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCSS(this Alignment alignment,
            AlignmentSubEntity next,
            double radius,
            Point passThroughPt,
            double sp3Param,
            double sp4Param,
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // This is the radius-and-point form of the same CSS group.
                ACDB.AlignmentSSCSS css = ec.AddFloatingCSS(
                    next.Entity.EntityId,
                    radius,
                    passThroughPt.ToPoint3d(),
                    sp3Param,
                    sp4Param,
                    spParamType,
                    spiralDefOut);

                for (int i = 0; i < css.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, css, acAlignment.Entities.Count - 1, i, css[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Adds a floating curve directionally and tangential to another subentity.
        /// </summary>
        /// <param name="alignment"></param>                
        /// <param name="subEnt">The subentity to which the alignment curve is attached</param>          
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="passThroughPt"></param>         
        /// <param name="dirAtPt"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCurve(this Alignment alignment, AlignmentSubEntity subEnt, bool next, Point passThroughPt, Vector dirAtPt)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Always assigned in one of the two branches below.
                ACDB.AlignmentArc arc = null;
                // The position of the entity id among the arguments selects the API overload. With
                // the id last the entity is the curve's next one, so the curve goes before it; with
                // the id first it is the previous one, so the curve goes at its end, as next asks.
                if(!next)
                {
                    arc = ec.AddFloatingCurve(
                    passThroughPt.ToPoint3d(),
                    dirAtPt.ToVector3d(),
                    subEnt.Entity.EntityId);
                }
                else
                {
                    arc = ec.AddFloatingCurve(
                    subEnt.Entity.EntityId,
                    passThroughPt.ToPoint3d(),
                    dirAtPt.ToVector3d());
                }

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating curve to an alignment by passing a passthrough point, orientation, and radius.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="subEnt">The subentity to which the alignment curve is attached</param>  
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="passThroughPt"></param> 
        /// <param name="radius"></param>
        /// <param name="isGreaterThan180"></param>
        /// <param name="curveType">0: Floating, 1: Free.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCurve(this Alignment alignment, AlignmentSubEntity subEnt, bool next, Point passThroughPt, double radius, bool isGreaterThan180, int curveType = 0)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Converted before the transaction opens, so an invalid curveType adds nothing.
            ACDB.CurveType curveTypeLocal = GetCurveType(curveType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentArc arc = null;
                if (!next)
                {
                    // Both branches pass the same values. Only the place of the entity id differs.
                    arc = ec.AddFloatingCurve(
                    passThroughPt.ToPoint3d(),
                    radius,
                    isGreaterThan180,
                    curveTypeLocal,
                    subEnt.Entity.EntityId);
                }
                else
                {
                    arc = ec.AddFloatingCurve(
                    subEnt.Entity.EntityId,
                    passThroughPt.ToPoint3d(),
                    radius,
                    isGreaterThan180,
                    curveTypeLocal);
                }

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <param name="alignment"></param> 
        /// <param name="subEnt"></param>  
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="passThroughPt"></param>         
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCurve(this Alignment alignment, AlignmentSubEntity subEnt, bool next, Point passThroughPt)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentArc arc = null;
                if (!next)
                {
                    arc = ec.AddFloatingCurve(
                    passThroughPt.ToPoint3d(), 
                    subEnt.Entity.EntityId);
                }
                else
                {
                    arc = ec.AddFloatingCurve(
                    subEnt.Entity.EntityId,
                    passThroughPt.ToPoint3d());
                }

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <param name="alignment"></param> 
        /// <param name="subEnt"></param>  
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="radius"></param> 
        /// <param name="paramValue"></param> 
        /// <param name="isClockwise"></param>
        /// <param name="paramType">
        /// 0: ArcArea
        /// 1: ArcChordBearing
        /// 2: Length
        /// 3: LengthBearing
        /// 4: RadiusArea
        /// 5: RadiusAreaChordAngle
        /// 6: RadiusChordAngle
        /// 7: Delta
        /// 8: GeometryPoint </param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingCurve(this Alignment alignment, AlignmentSubEntity subEnt, bool next, double radius, double paramValue, bool isClockwise, int paramType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // paramType defaults to 2, which is Length, so paramValue is read as an arc length
            // unless told otherwise.
            ACDB.CurveParamType curveParamType = GetCurveParamType(paramType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentArc arc = null;
                if (!next)
                {
                    // paramValue is read according to curveParamType. For example, with paramType
                    // 7 it is the delta angle.
                    arc = ec.AddFloatingCurve(
                    radius, 
                    paramValue, 
                    curveParamType, 
                    isClockwise,
                    subEnt.Entity.EntityId);
                }
                else
                {
                    arc = ec.AddFloatingCurve(
                    subEnt.Entity.EntityId,
                    radius,
                    paramValue,
                    curveParamType,
                    isClockwise);
                }

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <param name="alignment"></param>         
        /// <param name="subEnt"></param>   
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="passThroughPt"></param>         
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingLine(this Alignment alignment, AlignmentSubEntity subEnt, bool next, Point passThroughPt)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentLine line = null;
                // As with the floating curves, the argument order of the entity id picks whether
                // the line follows or precedes the entity.
                if (!next)
                {
                    line = ec.AddFloatingLine(passThroughPt.ToPoint3d(), subEnt.Entity.EntityId);
                }
                else
                {
                    line = ec.AddFloatingLine(
                    subEnt.Entity.EntityId,
                    passThroughPt.ToPoint3d());
                }

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <param name="alignment"></param> 
        /// <param name="subEnt"></param>   
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="length"></param>
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingLine(this Alignment alignment, AlignmentSubEntity subEnt, bool next, double length)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentLine line = null;
                // The length is passed first when next is false and second otherwise. The value is
                // the same.
                if (!next)
                {
                    line = ec.AddFloatingLine(length, subEnt.Entity.EntityId);
                }
                else
                {
                    line = ec.AddFloatingLine(
                    subEnt.Entity.EntityId,
                    length);
                }

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating line with a spiral preceding it to an alignment between two tangents, by passing in attachment point, attachment type,
        /// spiral parameter, spiral parameter type, definition of the spiral.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="attach">Parent sub-entity to which the floating line will be attached.</param>
        /// <param name="attachType">Point on the parent sub-entity to which the floating line will be attached.  The options are either the beginning or end of the sub-entity.
        /// 0: Beginning, 1: End</param> 
        /// <param name="spParam">Either the spiral length or the radius chord angle of the spiral segment</param>
        /// <param name="passThroughPt">A point through which the the floating line passes.</param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingLineWithSpiral(this Alignment alignment,
            AlignmentSubEntity attach,
            int attachType,
            double spParam,
            Point passThroughPt,
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.EntityAttachType entityAttachType = GetAttachType(attachType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The result is an STS group, so the returned sub-entities include the spiral as
                // well as the line.
                ACDB.AlignmentSTS spiralLine = ec.AddFloatingLineWithSpiral(
                    attach.Entity.EntityId,
                    entityAttachType,
                    spParam,
                    spParamType,
                    passThroughPt.ToPoint3d(),
                    spiralDefOut);

                for (int i = 0; i < spiralLine.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralLine, acAlignment.Entities.Count - 1, i, spiralLine[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating line with a spiral preceding it to an alignment between two tangents, by passing in attachment point, attachment type,
        /// spiral parameter, spiral parameter type, definition of the spiral.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="attach">Parent subentity to which the floating line will be attached.</param>
        /// <param name="attachType">Point on the parent sub-entity to which the floating line will be attached.  The options are either the beginning or end of the sub-entity.
        /// 0: Beginning, 1: End</param> 
        /// <param name="spParam">Either the spiral length or the radius chord angle of the spiral segment</param>
        /// <param name="tanLength">Length of the floating line.</param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingLineWithSpiral(this Alignment alignment,
            AlignmentSubEntity attach,
            int attachType,
            double spParam,
            double tanLength, 
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.EntityAttachType entityAttachType = GetAttachType(attachType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // tanLength sets the length of the line that follows the spiral.
                ACDB.AlignmentSTS spiralLine = ec.AddFloatingLineWithSpiral(
                    attach.Entity.EntityId,
                    entityAttachType,
                    spParam,
                    spParamType,
                    tanLength,
                    spiralDefOut);

                for (int i = 0; i < spiralLine.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralLine, acAlignment.Entities.Count - 1, i, spiralLine[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating SSC to an alignment between two tangents, by passing in a subentity to which the floating curve is attached, 
        /// the offset tangents points, the spiral definitions and parameter types.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">Parent subentity to which the floating SSC will be attached.</param>
        /// <param name="sp1Param"></param>
        /// <param name="sp2Param"></param>
        /// <param name="passThroughPt1"></param> 
        /// <param name="passThroughPt2"></param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingSSC(this Alignment alignment, 
            AlignmentSubEntity previous,
            double sp1Param,
            double sp2Param,
            Point passThroughPt1,
            Point passThroughPt2,
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // previous is the entity the SSC group follows. Both spirals are read with the
                // same spParamType.
                ACDB.AlignmentSSCSS ssc = ec.AddFloatingSSC(
                    previous.Entity.EntityId,
                    sp1Param,
                    sp2Param,
                    spParamType,
                    passThroughPt1.ToPoint3d(),
                    passThroughPt2.ToPoint3d(),
                    spiralDefOut);

                for (int i = 0; i < ssc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, ssc, acAlignment.Entities.Count - 1, i, ssc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating SSC to an alignment between two tangents, by passing in a subentity to which the floating curve is attached, 
        /// the spiral definitions and parameter types, the SSC radius, and a pass through point.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">Parent subentity to which the floating SSC will be attached.</param>
        /// <param name="sp1Param"></param>
        /// <param name="sp2Param"></param>
        /// <param name="radius"></param> 
        /// <param name="passThroughPt"></param>
        /// <param name="spiralParamType">The spiral parameter must be either length, 0, or radius chord angle, 1.</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatingSSC(this Alignment alignment,
            AlignmentSubEntity previous,
            double sp1Param,
            double sp2Param,
            double radius,
            Point passThroughPt,
            int spiralParamType,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(spiralParamType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Note the API order: spParamType comes before the radius and the point.
                ACDB.AlignmentSSCSS ssc = ec.AddFloatingSSC(
                    previous.Entity.EntityId,
                    sp1Param,
                    sp2Param,
                    spParamType,
                    radius,
                    passThroughPt.ToPoint3d(),                    
                    spiralDefOut);

                for (int i = 0; i < ssc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, ssc, acAlignment.Entities.Count - 1, i, ssc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating transition attached to a subentity by passing in a radius and a length.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="subEnt">The subentity to which the alignment curve is attached</param>   
        /// <param name="next">True if the new curve is added to the end of the subentity, false if it is added to the beginning.</param> 
        /// <param name="radius"></param> 
        /// <param name="length"></param>         
        /// <param name="isClockwise"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFloatSpiral(this Alignment alignment, 
            AlignmentSubEntity subEnt, 
            bool next,
            double radius,
            double length,
            bool isClockwise,
            int definitionType = 2)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spiralDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;
                // Always assigned in one of the branches below.
                ACDB.AlignmentSpiral spiral = null;
                if (!next)
                {
                    // With next false, the entity id sits between the length and isClockwise. This
                    // selects the overload that places the spiral before the entity.
                    spiral = ec.AddFloatSpiral(
                    radius,
                    length,
                    subEnt.Entity.EntityId,
                    isClockwise,
                    spiralDefOut);
                }
                else
                {
                    spiral = ec.AddFloatSpiral(
                    subEnt.Entity.EntityId,
                    radius,
                    length,                    
                    isClockwise,
                    spiralDefOut);
                }

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }
        #endregion

        #region Overloads of Free

        /// <summary>
        /// Add a curve not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the alignment curve.</param> 
        /// <param name="next">The internal subentity following the alignment curve.</param> 
        /// <param name="passThroughPt"></param>         
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeCurve(this Alignment alignment, AlignmentSubEntity previous, AlignmentSubEntity next, Point passThroughPt)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);

                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Both neighbours are given. The arc is fitted between them through the point.
                ACDB.AlignmentArc arc = ec.AddFreeCurve(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    passThroughPt.ToPoint3d()
                    );

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a curve not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param>         
        /// <param name="previous">The internal subentity preceding the alignment curve.</param> 
        /// <param name="next">The internal subentity following the floating alignment curve.</param> 
        /// <param name="paramValue"></param> 
        /// <param name="paramType">
        /// 0: ArcArea
        /// 1: ArcChordBearing
        /// 2: Length
        /// 3: LengthBearing
        /// 4: RadiusArea
        /// 5: RadiusAreaChordAngle
        /// 6: RadiusChordAngle
        /// 7: Delta
        /// 8: GeometryPoint </param> 
        /// <param name="isGreaterThan180"></param>
        /// <param name="curveType">0: Floating, 1: Free.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeCurve(this Alignment alignment, AlignmentSubEntity previous, AlignmentSubEntity next, double paramValue, int paramType, bool isGreaterThan180, int curveType = 0)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Both conversions run before the transaction, so either invalid input throws before
            // anything is added.
            ACDB.CurveParamType curveParamType = GetCurveParamType(paramType);
            ACDB.CurveType curveTypeLocal = GetCurveType(curveType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                ACDB.AlignmentArc arc = ec.AddFreeCurve(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    paramValue,
                    curveParamType,
                    isGreaterThan180,
                    curveTypeLocal
                    );

                for (int i = 0; i < arc.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, arc, acAlignment.Entities.Count - 1, i, arc[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating line not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment line.</param> 
        /// <param name="next">The internal subentity following the floating alignment line.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeLine(this Alignment alignment, AlignmentSubEntity previous, AlignmentSubEntity next)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The line is fully fixed by the two neighbouring entities. No other input is
                // taken.
                ACDB.AlignmentLine line = ec.AddFreeLine(
                    previous.Entity.EntityId,
                    next.Entity.EntityId
                    );

                for (int i = 0; i < line.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, line, acAlignment.Entities.Count - 1, i, line[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating SCS not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment SCS.</param> 
        /// <param name="next">The internal subentity following the floating alignment SCS.</param> 
        /// <param name="sp1Param"></param>
        /// <param name="sp2Param"></param>
        /// <param name="paramType">
        /// 0: Length
        /// 1: RadiusChordAngle  </param> 
        /// <param name="radius"></param>
        /// <param name="isGreaterThan180"></param>        
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSCS(this Alignment alignment, 
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double sp1Param,
            double sp2Param,
            int paramType,
            double radius,
            bool isGreaterThan180,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            // Unlike most nodes here, definitionType has no default on the free nodes and must be
            // supplied.
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(paramType);
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // sp1Param and sp2Param are the spirals on either side of the arc. Both are read
                // with the same spParamType.
                ACDB.AlignmentSCS scs = ec.AddFreeSCS(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    sp1Param,
                    sp2Param,
                    spParamType,
                    radius,
                    isGreaterThan180,
                    spDefOut
                    );

                for (int i = 0; i < scs.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, scs, acAlignment.Entities.Count - 1, i, scs[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating SCSCS not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment SCSCS.</param> 
        /// <param name="next">The internal subentity following the floating alignment SCSCS.</param> 
        /// <param name="constraints"></param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSCSCS(this Alignment alignment,
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            AlignmentConstraints constraints,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The constraints object is converted to the SCSCS form this API call expects.
                ACDB.AlignmentSCSCS scscs = ec.AddFreeSCSCS(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    constraints.ToSCSCS(),
                    spDefOut
                    );

                for (int i = 0; i < scscs.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, scscs, acAlignment.Entities.Count - 1, i, scscs[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating SCSSCS not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating SCSSCS.</param> 
        /// <param name="next">The internal subentity following the floating SCSSCS.</param> 
        /// <param name="constraints"></param>          
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSCSSCS(this Alignment alignment,
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            AlignmentConstraints constraints,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Uses the SCSSCS form of the constraints. Passing constraints built for another
                // group is not converted here.
                ACDB.AlignmentSCSSCS scscs = ec.AddFreeSCSSCS(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    constraints.ToSCSSCS(),
                    spDefOut
                    );

                for (int i = 0; i < scscs.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, scscs, acAlignment.Entities.Count - 1, i, scscs[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a floating spiral not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment spiral.</param> 
        /// <param name="next">The internal subentity following the floating alignment spiral.</param> 
        /// <param name="spParam"></param> 
        /// <param name="paramType">
        /// 0: Length
        /// 1: RadiusChordAngle  </param>   
        /// <param name="curveType">
        /// 0: Entrance
        /// 1: Exit</param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSpiral(this Alignment alignment, 
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double spParam,
            int paramType,
            int curveType,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            ACDB.SpiralParamType spParamType = GetSpiralParameterType(paramType);
            ACDB.SpiralCurveType spiralCurveType = GetSpiralCurveType(curveType);
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // The return type is AlignmentSCS, so the sub-entities come from that group
                // wrapper even though a single spiral is requested.
                ACDB.AlignmentSCS spiral = ec.AddFreeSpiral(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    spParam,
                    spParamType,
                    spiralCurveType,
                    spDefOut
                    );

                for (int i = 0; i < spiral.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiral, acAlignment.Entities.Count - 1, i, spiral[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a free spiral-spiral not bound to any subentities between the end of one curve and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment spiral.</param>
        /// <param name="next">The internal subentity following the floating alignment spiral.</param> 
        /// <param name="spRatio"></param> 
        /// <param name="paramType">
        /// 0: Length
        /// 1: RadiusChordAngle  </param>        
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSSBetweenCurves(this Alignment alignment, 
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double spRatio,
            int paramType,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            ACDB.SpiralParamType spParamType = GetSpiralParameterType(paramType);
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // spRatio is passed where the other spiral nodes take a spiral parameter. It is
                // read with spParamType.
                ACDB.AlignmentSTS spiralLine = ec.AddFreeSSBetweenCurves(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    spRatio,
                    spParamType,
                    spDefOut
                    );

                for (int i = 0; i < spiralLine.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralLine, acAlignment.Entities.Count - 1, i, spiralLine[i]);
                    subEntities.Add(subent);
                }
            }

            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a free spiral-spiral not bound to any subentities between the end of one tangent and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment curve.</param> 
        /// <param name="next">The internal subentity following the floating alignment curve.</param> 
        /// <param name="sp1Param"></param>  
        /// <param name="sp2Param"></param> 
        /// <param name="paramType">
        /// 0: Length
        /// 1: RadiusChordAngle  </param>         
        /// <param name="isGreaterThan180"></param>
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSSBetweenTangents(this Alignment alignment, 
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double sp1Param,
            double sp2Param,
            int paramType,
            bool isGreaterThan180,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            ACDB.SpiralParamType spParamType = GetSpiralParameterType(paramType);
            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // isGreaterThan180 picks between the two possible solutions between the tangents.
                ACDB.AlignmentSCS spiralLine = ec.AddFreeSSBetweenTangents(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    sp1Param,
                    sp2Param,
                    spParamType,
                    isGreaterThan180,
                    spDefOut
                    );

                for (int i = 0; i < spiralLine.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, spiralLine, acAlignment.Entities.Count - 1, i, spiralLine[i]);
                    subEntities.Add(subent);
                }
            }

            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a free STS not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment curve.</param> 
        /// <param name="next">The internal subentity following the floating alignment curve.</param> 
        /// <param name="tanLen"></param> 
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSTS(this Alignment alignment,
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double tanLen,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // Only the tangent length is given. The spirals on each side are sized by the API.
                ACDB.AlignmentSTS sts = ec.AddFreeSTS(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    tanLen,
                    spDefOut
                    );

                for (int i = 0; i < sts.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, sts, acAlignment.Entities.Count - 1, i, sts[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }

        /// <summary>
        /// Add a free STS not bound to any subentities between the end of one subentity and the beginning of another.
        /// </summary>
        /// <param name="alignment"></param> 
        /// <param name="previous">The internal subentity preceding the floating alignment curve.</param> 
        /// <param name="next">The internal subentity following the floating alignment curve.</param> 
        /// <param name="sp1Param"></param> 
        /// <param name="sp2Param"></param> 
        /// <param name="paramType">
        /// 0: Length
        /// 1: RadiusChordAngle  </param>          
        /// <param name="definitionType">Integer input indicating the definition type of the spiral/transition.  
        /// A value of 0 corresponds to Bloss.  
        /// 1 to LeastAbsoluteDeflection.  
        /// 2 to Clothoid.  
        /// 3 to Biquadratic.  
        /// 4 to Cubic.  
        /// 5 to CustomBiquadratic.  
        /// 6 to CustomCubic.  
        /// 7 to CustomCubicParabola.  
        /// 8 to CustomParabola.  
        /// 9 to CustomSemiquadratic.  
        /// 10 to CustomSine.  
        /// 11 to CustomUserDefined.  
        /// 12 to Parabola.  
        /// 13 to Radioid.  
        /// 14 to Sinusoid.  
        /// 15 to UserDefined.</param> 
        /// <returns></returns>
        [IsVisibleInDynamoLibrary(true)]
        [MultiReturn("Alignment", "SubEntities")]
        public static Dictionary<string, object> AddFreeSTS(this Alignment alignment,
            AlignmentSubEntity previous,
            AlignmentSubEntity next,
            double sp1Param,
            double sp2Param,
            int paramType,
            int definitionType)
        {
            IList<AlignmentSubEntity> subEntities = new List<AlignmentSubEntity>();

            SpiralType spDefOut = GetSpiralDefinitionType(definitionType);
            ACDB.SpiralParamType spParamType = GetSpiralParameterType(paramType);

            using (var tx = new DocumentContext(Document.Current.AcDocument))
            {
                ACDB.Alignment acAlignment = (ACDB.Alignment)tx.Transaction.GetObject(alignment.InternalObjectId, OpenMode.ForWrite);
                ACDB.AlignmentEntityCollection ec = acAlignment.Entities;

                // In this form both spirals are given explicitly, and the length of the line
                // between them follows from them.
                ACDB.AlignmentSTS sts = ec.AddFreeSTS(
                    previous.Entity.EntityId,
                    next.Entity.EntityId,
                    sp1Param,
                    sp2Param,
                    spParamType,
                    spDefOut
                    );

                for (int i = 0; i < sts.SubEntityCount; i++)
                {
                    AlignmentSubEntity subent = new AlignmentSubEntity(acAlignment, sts, acAlignment.Entities.Count - 1, i, sts[i]);
                    subEntities.Add(subent);
                }
            }
            return new Dictionary<string, object>{
                { "Alignment", alignment },
                { "SubEntities", subEntities}};
        }
        #endregion
    }
}
