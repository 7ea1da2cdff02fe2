using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.DesignScript.Geometry;
using Autodesk.AutoCAD.DynamoApp.Services;



namespace Autodesk.AutoCAD.DynamoNodes
{
   [DynamoServices.RegisterForTrace]
    public class Viewport: ObjectBase
    {

        #region private constructor
        internal Viewport(Autodesk.AutoCAD.DatabaseServices.Viewport viewport, bool isDynamoOwned)
          : base(viewport, isDynamoOwned)
        {
        }
        #endregion

        #region internal properties
        internal Autodesk.AutoCAD.DatabaseServices.Viewport AcViewport
        {
            // `as` yields null if the wrapped object is not a Viewport, and every getter below
            // would then throw.
            get { return this.AcObject as Autodesk.AutoCAD.DatabaseServices.Viewport; }
        }

        #endregion

        #region public properties

        /// <summary>
        /// Width of the Viewport
        /// </summary>
        public double Width
        {
            get { return this.AcViewport.Width; }
        }

        /// <summary>
        /// Height of the Viewport
        /// </summary>
        public double Height
        {
            get { return this.AcViewport.Height; }
        }

        /// <summary>
        /// Center point of the Viewport
        /// </summary>
        public Autodesk.DesignScript.Geometry.Point Center
        {
            get { return this.AcViewport.CenterPoint.ToPoint(); }
        }

        /// <summary>
        /// Custom scale for this Viewport
        /// </summary>
        public double Scale
        {
            get { return this.AcViewport.CustomScale; }
        }

        /// <summary>
        /// Z-axis value of the paper space extrusion vector.
        /// </summary>
        public double Elevation
        {
            get { return this.AcViewport.Elevation; }
        }

        /// <summary>
        /// Distance from the target plane to the front clipping plane
        /// </summary>
        public double FrontClipDistance
        {
            get { return this.AcViewport.FrontClipDistance; }
        }

        /// <summary>
        /// Lens Length
        /// </summary>
        public double LensLength
        {
            get { return this.AcViewport.LensLength; }
        }

        /// <summary>
        /// Viewport number of this viewport
        /// </summary>
        public double Number
        {
            get { return this.AcViewport.Number; }
        }

        /// <summary>
        /// Twist angle for the current viewport
        /// </summary>
        public double TwistAngle
        {
            // This value is exposed in degrees, while the matrix code reads TwistAngle directly in
            // radians.
            get { return this.AcViewport.TwistAngle.RadToDeg(); }
        }

        /// <summary>
        /// DCS(2d) coordinates of the center of view in a Viewport
        /// </summary>
        public Autodesk.DesignScript.Geometry.Point ViewCenter
        {
            get { return this.AcViewport.ViewCenter.ToPoint(); }
        }

        /// <summary>
        /// View target point of the current viewport
        /// </summary>
        public Autodesk.DesignScript.Geometry.Point ViewTarget
        {
            get { return this.AcViewport.ViewTarget.ToPoint(); }
        }

        /// <summary>
        ///  Gets the height of the viewport.
        ///  This value is in DCS coordinates for the viewport.
        /// </summary>
        public double ViewHeight
        {
            get { return this.AcViewport.ViewHeight; }
        }

        /// <summary>
        ///    Gets the direction from which the user is looking at
        ///    the model in the viewport.
        /// </summary>
        public Autodesk.DesignScript.Geometry.Vector ViewDirection
        {
            get { return this.AcViewport.ViewDirection.ToVector(); }
        }

        /// <summary>
        /// The Coordinate System of the Viewport in Paper Space
        /// </summary>
        public Autodesk.DesignScript.Geometry.CoordinateSystem CoordinateSystem
        {
            get
            {
                // This holds only an origin at Center and uses the default world axes.
                return CoordinateSystem.ByOrigin(this.Center);
            }
        }

        public Autodesk.DesignScript.Geometry.PolyCurve Boundary
        {
            get
            {
                var bounds = (PolyCurve)null;
                var transformBounds = CoordinateSystem.Identity();

                // The context supplies the transaction used to open the non-rectangular clip
                // entity.
                using (var dsDoc = new DocumentContext(Document.Current.AcDocument))
                {

                    var entId = this.AcViewport.NonRectClipEntityId;
                    var isNonRectClip = this.AcViewport.NonRectClipOn;

                    if (isNonRectClip == true)
                    {
                        // A polyline clip is converted whole; a circle, ellipse or spline gives its
                        // one curve, and a region the curves that bound it.
                        var clipEnt = dsDoc.Transaction.GetObject(this.AcViewport.NonRectClipEntityId, OpenMode.ForRead);
                        if (clipEnt is Autodesk.AutoCAD.DatabaseServices.Polyline clipPl)
                        {
                            bounds = clipPl.ToPolyCurve();
                        }
                        else
                        {
                            var clipParts = new DBObjectCollection();
                            if (clipEnt is Autodesk.AutoCAD.DatabaseServices.Curve) clipParts.Add(clipEnt); else ((Entity)clipEnt).Explode(clipParts);
                            var clipCurves = new List<Autodesk.DesignScript.Geometry.Curve>();
                            foreach (Autodesk.AutoCAD.DatabaseServices.Curve part in clipParts) clipCurves.Add(part.ToCurve());
                            bounds = PolyCurve.ByJoinedCurves(clipCurves);
                        }

                        // The clip polyline is taken to sit at its paper-space position already,
                        // so it gets a frame at the origin with no offset. The rectangle below, by
                        // contrast, is built around the origin.
                        transformBounds = Autodesk.DesignScript.Geometry.CoordinateSystem.ByOrigin(Autodesk.DesignScript.Geometry.Point.Origin());
                    }
                    else
                    {

                        // With no clip, the outline is a Width by Height rectangle, axis-aligned
                        // in paper space.
                        var boundsTemp = new List<Autodesk.DesignScript.Geometry.Curve>();


                        // Generate a rectangle centered at the origin.
                        // Exploding returns a set of Line geometry.
                        foreach (var segment in Autodesk.DesignScript.Geometry.Rectangle.ByWidthLength(AcViewport.Width, AcViewport.Height).Explode())
                        {
                            boundsTemp.Add(segment as Autodesk.DesignScript.Geometry.Curve);
                        }

                        // In this way, our Viewport boundary will retain the ability to find a paramater (u,v) on the outline.
                        bounds = Autodesk.DesignScript.Geometry.PolyCurve.ByJoinedCurves(boundsTemp, 0.001);


                        // These bounds are relative to the center point of the viewport, not the origin.
                        transformBounds = CoordinateSystem;
                    }
                }

                // The transaction is only needed to open the clip entity, so the transform runs
                // after the context is disposed. A failed cast here would leave bounds null.
                bounds = bounds.Transform(transformBounds) as PolyCurve;

                return bounds;
            }
        }

        /// <summary>
        /// A CoordinateSystem to that transforms any point within the Model Space to the corresponding
        /// point in Paper Space for this Viewport.
        /// </summary>
        public Autodesk.DesignScript.Geometry.CoordinateSystem ModelToPaperCS
        {
            get
            {
                var mat = ModelToPaper(this.AcViewport);

                return mat.ToCoordinateSystem();
            }
        }

        /// <summary>
        /// A CoordinateSystem that transforms any point within the Paper Space to the corresponding
        /// point in Model Space for this Viewport.
        /// </summary>
        public Autodesk.DesignScript.Geometry.CoordinateSystem PaperToModelCS
        {
            // The inverse of ModelToPaper gives back the PaperToModel matrix.
            get { return this.ModelToPaperCS.Inverse(); }
        }

        #endregion

        #region private mtheods

        /// <summary>
        /// Paper to model matrix : small scaling factor and model space displacement settings
        ///
        ///  Create a matrix to do the following :
        ///   - uniformly scale around the viewport center
        ///   - move from the origin to the viewport center
        ///   - move from the current view center to the origin
        ///   - rotate about the view target and based on the view direction and the twist angle
        ///   - move from the origin to the current viewtarget
        ///     transforms all three sets of coordinates to share the same scale and displacement setting)
        /// </summary>
        /// <param name="vp"></param>
        /// <returns>Autodesk.AutoCAD.Geometry.Matrix3d</returns>
        private static Matrix3d PaperToModel(Autodesk.AutoCAD.DatabaseServices.Viewport vp)
        {
            // Matrix products apply right to left. A DCS point has ViewCenter subtracted, then
            // CenterPoint added, then is scaled about CenterPoint by CustomScale. For example,
            // with CustomScale 0.5, CenterPoint (10,10) and ViewCenter (100,50), DCS (120,50) goes
            // to (20,0), then (30,10), then (20,10). So 20 model units span 10 paper units, and
            // the inverse below maps paper (20,10) back to DCS (120,50).
            Matrix3d newScaleSmall = Matrix3d.Scaling(vp.CustomScale, vp.CenterPoint) *
                                     Matrix3d.Displacement(vp.CenterPoint.GetAsVector()) *
                                     Matrix3d.Displacement(new Vector3d(-vp.ViewCenter.X, -vp.ViewCenter.Y, 0));

            // This maps DCS to world coordinates. The DCS plane is first placed by ViewDirection,
            // then moved to ViewTarget, then rotated by the negated twist about ViewDirection
            // through ViewTarget. Changing the order changes where twisted views land.
            Matrix3d newViewDisplacement = Matrix3d.Rotation(-vp.TwistAngle, vp.ViewDirection, vp.ViewTarget) *
                                           Matrix3d.Displacement(vp.ViewTarget - Point3d.Origin) *
                                           Matrix3d.PlaneToWorld(vp.ViewDirection);

            // Undo the newScaleSmall matrix we calculated above
            Matrix3d matNoScale = newScaleSmall.Inverse();

            // Create our final matrix, including newScaleSmall and newViewDisplacement
            Matrix3d matPaperToModel = newViewDisplacement * matNoScale;
            return matPaperToModel;
        }


        private static Autodesk.AutoCAD.Geometry.Matrix3d ModelToPaper_(Autodesk.AutoCAD.DatabaseServices.Viewport vp)
        {
            #region GetInputs

            var viewDir = vp.ViewDirection;
            var viewCtr = new Point3d(vp.ViewCenter.X, vp.ViewCenter.Y, 0);
            var tgt = vp.ViewTarget;
            var centerPoint = vp.CenterPoint;
            var twist = -vp.TwistAngle;
            var viewHeight = vp.ViewHeight;
            var vpHeight = vp.Height;
            var vpWidth = vp.Width;
            var aspect = viewHeight / vpHeight;
            var lensLength = vp.LensLength;
            #endregion

            #region Set Alignment Vectors
            // Set some alignment vectors for use later.
            var vecX = viewDir.GetNormal();
            var vecYp = Vector3d.ZAxis.CrossProduct(viewDir);
            Vector3d vecY;

            // The cross product is zero when the view looks straight along the world Z axis, so
            // the axes are chosen explicitly in the two branches below.
            if (!vecYp.IsZeroLength())
            {
                vecYp = vecYp.GetNormal();
                vecY = vecX.CrossProduct(vecYp);
            }
            else if (vecX.Z < 0.0)
            {
                // Looking straight up: use the flipped world axes.
                vecYp = Vector3d.XAxis * -1.0;
                vecY = Vector3d.YAxis;
                vecX = Vector3d.ZAxis * -1.0;
            }
            else
            {
                // Looking straight down: use the world axes.
                vecYp = Vector3d.XAxis;
                vecY = Vector3d.YAxis;
                vecX = Vector3d.ZAxis;
            }

            #endregion

            #region Set base uniform scaling matrix
            // Get the matrix to do the uniform scaling
            var matScale = Matrix3d.Displacement(Point3d.Origin - centerPoint);

            // Transform everything about the same base point.
            // This will create something like a mapping-matrix with a coordinate-system
            matScale *= Matrix3d.Scaling(aspect, centerPoint);
            #endregion

            // Add a transformation, which retains the current scaling matrix,
            // but also adds Displacement of the points relative to the center point
            var centerPointToOrigin = Matrix3d.Displacement(viewCtr - Point3d.Origin);
            var mat = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin, vecYp, vecY, vecX);
            centerPointToOrigin = mat * centerPointToOrigin;

            // Move the transformation to the view target.
            centerPointToOrigin = Matrix3d.Displacement(tgt - Point3d.Origin) * centerPointToOrigin;

            // Add a "twist" factor to the transformation about the target of the Viewport
            centerPointToOrigin = Matrix3d.Rotation(twist, vecX, tgt) * centerPointToOrigin;


            #region Create Perspective effect


            // Calculate the vanishing point.
            Matrix3d matPerspective;

            if (vp.PerspectiveOn)
            {
                // Now check for the perspective mode being on
                var vpSizeY = viewHeight;
                var vpAspect = vpWidth / vpHeight;

                var mapping = 1.0 / 42.0;


                var perspectiveFactor = vpSizeY * lensLength * Math.Sqrt(1 + vpAspect * vpAspect) * mapping;
                var d = viewDir.Length;

                var nearDistance = d - perspectiveFactor;

                double[] matArray = {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, (perspectiveFactor - nearDistance) / perspectiveFactor, nearDistance * (d - perspectiveFactor) / perspectiveFactor, 0, 0, -1 / perspectiveFactor, d / perspectiveFactor};
                matPerspective = new Matrix3d(matArray);
            }
            else
            {
                matPerspective = Matrix3d.Identity;
            }

            #endregion

            return matScale.Inverse() * matPerspective * centerPointToOrigin.Inverse();

        }

        private static Autodesk.AutoCAD.Geometry.Matrix3d ModelToPaper(Autodesk.AutoCAD.DatabaseServices.Viewport vp)
        {
            // This is only the inverse of PaperToModel, so any change to PaperToModel changes
            // ModelToPaperCS as well.
            return PaperToModel(vp).Inverse();
        }

        #endregion

        public static Autodesk.DesignScript.Geometry.Point PointFromPaperToModelSpace(Viewport viewport, Autodesk.DesignScript.Geometry.Point point)
        {
            var vp = viewport.AcViewport;

            // This repeats the matrix from PaperToModel. Keep the two in step, or this method will
            // disagree with PaperToModelCS.
            var matTempScaleSml = Matrix3d.Scaling(vp.CustomScale, vp.CenterPoint) *
                                  Matrix3d.Displacement(vp.CenterPoint.GetAsVector()) *
                                  Matrix3d.Displacement(new Vector3d(-vp.ViewCenter.X, -vp.ViewCenter.Y, 0));

            Matrix3d matTempT2DCS2WCSAndTargetTranslation =
                Matrix3d.Rotation(-vp.TwistAngle, vp.ViewDirection, vp.ViewTarget) *
                Matrix3d.Displacement(vp.ViewTarget - Point3d.Origin) *
                Matrix3d.PlaneToWorld(vp.ViewDirection);


            Matrix3d matNoScale = matTempScaleSml.Inverse();

            Matrix3d matPaperToModel = matTempT2DCS2WCSAndTargetTranslation * matNoScale;

            // The input Z takes part in the transform.
            var wcsPoint = new Point3d(point.X, point.Y, point.Z).TransformBy(matPaperToModel);

            // Z is discarded, so the result always lies on the XY plane.
            return Autodesk.DesignScript.Geometry.Point.ByCoordinates(wcsPoint.X, wcsPoint.Y, 0);
        }


        #region Public Methods

        public override string ToString()
        {
            return String.Format("Viewport", "");
        } 
        #endregion
    }
}
