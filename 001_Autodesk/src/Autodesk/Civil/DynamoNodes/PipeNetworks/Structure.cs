using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DynamoNodes.PipeNetworks;
using Autodesk.Consulting;
using DynamoServices;

namespace Autodesk.Civil.DynamoNodes.PipeNetworks
{

    /// <summary>
    /// A structure in a larger pipe network.
    /// </summary>
    [RegisterForTrace]
    public class Structure : CivilObject
    {
        //Fields
        private string networkName;
        private string _name;
        private Autodesk.DesignScript.Geometry.Point _startPoint;
        private Autodesk.DesignScript.Geometry.Point _endPoint;
        private double _barrelPipeClearance;
        private String _shape;
        private double _coneHeight;
        private string _cover;
        private double _outerDiameterOrWidth;
        private double _floorThickness;
        private string _frame;
        private double _frameDiameter;
        private double _frameHeight;
        private string _grate;
        private double _height;
        private double _innerDiameterOrWidth;
        private double _innerLength;
        private double _length;
        private string _material;
        private double _offset;
        private double _pipeLowestBottomDepth;
        private double _pipeUpperTopDepth;
        private string _partDescription;
        private string _partSizeName;
        private string _partSubType;
        private string _partType;
        private string _alignmentReference;
        private string _surfaceReference;
        private double _rimElevation;
        private double _rimToSumpHeight;
        private double _rotation;
        private double _sumpElevation;
        private double _station;
        private double _sumpDepth;
        private double _wallThickness;
        private Autodesk.DesignScript.Geometry.Solid _solid;

        /// <summary>
        /// The name of the pipe network which this structure belongs to.
        /// </summary>
        public string PipeNetworkName { get { return networkName; } }

        /// <summary>
        /// The name of the structure.
        /// </summary>
        public string Name { get { return _name; } }

        /// <summary>
        /// The start point of the structure.
        /// </summary>
        public DesignScript.Geometry.Point StartPoint { get { return _startPoint; } }

        /// <summary>
        /// The end point of the structure.
        /// </summary>
        public DesignScript.Geometry.Point EndPoint { get { return _endPoint; } }

        /// <summary>
        /// Barrel Pipe Clearance
        /// </summary>
        public double BarrelPipeClearance { get { return _barrelPipeClearance; } }
        
        /// <summary>
        /// Bounding shape of the structure.
        /// </summary>
        public string Shape { get { return _shape; } }

        /// <summary>
        /// Cone height of the structure.
        /// </summary>
        public double ConeHeight { get { return _coneHeight; } }

        /// <summary>
        /// Cover cast type for the structure.
        /// </summary>
        public string Cover { get { return _cover; } }


        /// <summary>
        /// The outside width of the section of the structure.
        /// </summary>
        public double OuterDiameterOrWidth { get { return _outerDiameterOrWidth; } }

        /// <summary>
        /// Floor thickness of the structure.
        /// </summary>
        public double FloorThickness {get { return _floorThickness; }}


        /// <summary>
        /// Frame cast type for the structure.
        /// </summary>
        public string Frame { get { return _frame; } }


        /// <summary>
        /// Frame diameter of the structure.
        /// </summary>
        public double FrameDiameter { get { return _frameDiameter; } }


        /// <summary>
        /// Frame height of the structure
        /// </summary>
        public double FrameHeight { get { return _frameHeight; } }


        /// <summary>
        /// Grate cast type for the structure.
        /// </summary>
        public string Grate { get { return _grate; } }


        /// <summary>
        /// The height of the structure.
        /// </summary>
        public double Height { get { return _height; } }


        /// <summary>
        /// The inside diameter or width of the section of the structure.
        /// </summary>
        public double InnerDiameterOrWidth { get { return _innerDiameterOrWidth; } }

        /// <summary>
        /// The inside length of the section of the structure.
        /// </summary>
        public double InnerLength { get { return _innerLength; } }

        /// <summary>
        /// The length of the structure.
        /// </summary>
        public double Length { get { return _length; } }

        /// <summary>
        /// The material of the structure.
        /// </summary>
        public string Material { get { return _material; } }

        /// <summary>
        /// Offset
        /// The distance from the alignment to the center of the structure in plan view.
        /// </summary>
        public double Offset { get { return _offset; } }

        /// <summary>
        /// Pipe's lowest bottom depth for structure. 
        /// </summary>
        public double PipeLowestBottomDepth { get { return _pipeLowestBottomDepth; } }

        /// <summary>
        /// Returns the upper top depth for structure.
        /// </summary>
        public double PipeUpperTopDepth { get { return _pipeUpperTopDepth; } }

        /// <summary>
        /// The PartDescription property returns or sets the description of a part.
        /// </summary>
        public string PartDescription { get { return _partDescription; } }

        /// <summary>
        /// The PartSizeName property returns or sets the name of the domain object part size.
        /// </summary>
        public string PartSizeName { get { return _partSizeName; } }

        /// <summary>
        /// The PartSize is a complex object that contains information about the size of a structure.
        /// </summary>
        public PartSize PartSize
        {
            // The search runs on every read and takes the first match by name across all parts
            // lists and structure families of the current document, so two families that both hold
            // a size of this name give whichever is found first.
            get
            {
                PartSize ret = null;
                IList<Autodesk.Civil.DynamoNodes.PipeNetworks.PartsList> pLists = Selection.PartsLists(Autodesk.AutoCAD.DynamoNodes.Document.Current);
                foreach (PartsList pl in pLists)
                {
                    try
                    {
                        IList<Autodesk.Civil.DynamoNodes.PipeNetworks.PartFamily> pfList = Selection.PartStructureFamilies(pl);
                        if (pfList.Count > 0)
                        {
                            foreach (Autodesk.Civil.DynamoNodes.PipeNetworks.PartFamily pf in pfList)
                            {
                                try
                                {
                                    IList<Autodesk.Civil.DynamoNodes.PipeNetworks.PartSize> psList = Selection.PartSizes(pf);
                                    if (psList.Count > 0)
                                    {
                                        // Matching is by _partSizeName only, and the family is not
                                        // compared, so this can return a size from a family other
                                        // than the structure's own.
                                        ret = Selection.PartSizeByName(pf, this._partSizeName);
                                        if (ret != null)
                                        {
                                            break;
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    Autodesk.Consulting.Log.Instance.Exception(e);
                                }
                            }
                        }
                        // This exits the outer loop as well, because the break above only leaves
                        // the family loop.
                        if (ret != null)
                        {
                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        Autodesk.Consulting.Log.Instance.Exception(e);
                    }
                }
                // Returns null when no size matches or when _partSizeName is null.
                return ret;
            }

        }

        /// <summary>
        /// The PartSubType property returns or sets the name of the subclass that a pipe part belongs to.
        /// </summary>
        public string PartSubType { get { return _partSubType; } }


        /// <summary>
        /// The PartType property returns or sets the type of a specific structure part which defines if it is manhole or catch basin.
        /// </summary>
        public string PartType { get { return _partType; } }

        /// <summary>
        /// The Structure created for a specified Alignment 
        /// </summary>
        public string AlignmentReference { get { return _alignmentReference; } }

        /// <summary>
        /// Sets and returns which surface (like a tin surface) the structure references.
        /// </summary>
        public string SurfaceReference { get { return _surfaceReference; } }


        /// <summary>
        /// The rim elevation of the structure.
        /// </summary>
        public double RimElevation { get { return _rimElevation; } }


        /// <summary>
        /// Returns the height value from the sump (the deepest point inside a structure) to the rim (defined as the top of the cover).
        /// </summary>
        public double RimToSumpHeight { get { return _rimToSumpHeight; } }

        /// <summary>
        /// Returns the rotation angle of the structure part.
        /// </summary> 
        public double Rotation { get { return _rotation; } }

        /// <summary>
        /// The structure's sump elevation, which applies to the deepest point inside a structure and is established by the location of the structure's connecting pipes.
        /// Returns the rim (top of cover), dub (bottom), sump, grate, and frame elevations.
        /// </summary>
        public double SumpElevation { get { return _sumpElevation; } }

        /// <summary>
        /// Sets or gets the station for a subclass structure at the start or end.
        /// </summary>
        public double Station { get { return _station; } }

        /// <summary>
        /// Returns the distance from the sump (bottom of the pipe) to the structure's rim (top of manhole). 
        /// </summary>
        public double SumpDepth { get { return _sumpDepth; } }


        /// <summary>
        /// Return the wall thickness of the structure.   
        /// </summary>
        public double WallThickness { get { return _wallThickness; } }

        /// <summary>
        /// This property returns the solid boundary data for the structure.
        /// </summary>
        public Autodesk.DesignScript.Geometry.Solid Solid { get { return _solid; } }

        /// <summary>
        /// This property returns geometry defining the structure's envelope
        /// </summary>
        public Autodesk.DesignScript.Geometry.Geometry[] Geometry { get { return new Autodesk.DesignScript.Geometry.Geometry[] { Solid, StartPoint, EndPoint }; } }

        internal Autodesk.Civil.DatabaseServices.Structure Internal
        {
            get { return AcObject as Autodesk.Civil.DatabaseServices.Structure; }
        }

        /// <summary>
        /// Each property is read in its own try so that a part type without a value (for example a
        /// cylindrical structure without InnerLength) leaves only that field at its default (0 or
        /// null) and the rest still load. This is a snapshot and does not track later edits.
        /// </summary>
        internal Structure(Autodesk.Civil.DatabaseServices.Structure structure, bool isDynamoOwned)
            : base(structure, isDynamoOwned)
        {
            try
            {
                _startPoint = structure.StartPoint.ToPoint();
            }
            catch { }

            try
            {
                _endPoint = structure.EndPoint.ToPoint();
            }
            catch { }
            try
            {
                _name = structure.Name;
            }
            catch { }
            try
            {
                networkName = structure.NetworkName;
            }
            catch { }
            try
            {
                _barrelPipeClearance = structure.BarrelPipeClearance;
            }
            catch { }
            try
            {
                _shape = structure.BoundingShape.ToString();
            }
            catch { }
            try
            {
                _coneHeight = structure.ConeHeight;
            }
            catch { }
            try
            {
                _cover = structure.Cover;
            }
            catch { }
            try
            {
                _outerDiameterOrWidth = structure.DiameterOrWidth;
            }
            catch { }
            try
            {
                _floorThickness = structure.FloorThickness;
            }
            catch { }
            try
            {
                _frame = structure.Frame;
            }
            catch { }
            try
            {
                _frameDiameter = structure.FrameDiameter;
            }
            catch { }
            try
            {
                _frameHeight = structure.FrameHeight;
            }
            catch { }
            try
            {
                _grate = structure.Grate;
            }
            catch { }
            try
            {
                _height = structure.Height;
            }
            catch { }
            try
            {
                _innerDiameterOrWidth = structure.InnerDiameterOrWidth;
            }
            catch { }
            try
            {
                _innerLength = structure.InnerLength;
            }
            catch { }
            try
            {
                _length = structure.Length;
            }
            catch { }
            try
            {
                _material = structure.Material;
            }
            catch { }
            try
            {
                _offset = structure.Offset;
            }
            catch { }
            try
            {
                _pipeLowestBottomDepth = structure.PipeLowestBottomDepth;
            }
            catch { }
            try
            {
                _pipeUpperTopDepth = structure.PipeUpperTopDepth;
            }
            catch { }
            try
            {
                _partDescription = structure.PartDescription;
            }
            catch { }
            try
            {
                _partSizeName = structure.PartSizeName;
            }
            catch { }
            try
            {
                _partSubType = structure.PartSubType;
            }
            catch { }
            try
            {
                _partType = structure.PartType.ToString();
            }
            catch { }
            try
            {
                _alignmentReference = structure.RefAlignmentName;
            }
            catch { }
            try
            {
                _surfaceReference = structure.RefSurfaceName;
            }
            catch { }
            try
            {
                _rimElevation = structure.RimElevation;
            }
            catch { }
            try
            {
                _rimToSumpHeight = structure.RimToSumpHeight;
            }
            catch { }
            try
            {
                _rotation = structure.Rotation;
            }
            catch { }
            try
            {
                _sumpElevation = structure.SumpElevation;
            }
            catch { }
            try
            {
                _station = structure.Station;
            }
            catch { }
            try
            {
                _sumpDepth = structure.SumpDepth;
            }
            catch { }
            try
            {
                _wallThickness = structure.WallThickness;
            }
            catch { }

            try
            {
                // Converting the body to a Dynamo solid can fail; when it does, Solid and the
                // first element of Geometry are null.
                _solid = structure.Solid3dBody.ToSolid();
            }
            catch { }
        }


        /// <summary>
        /// Set the structure location (x, y).
        /// </summary>
        /// <param name="point"> Point to return the structure location (x, y, z).</param>
        /// <returns> Structure class </returns>
        public Structure SetLocation(DesignScript.Geometry.Point point)
        {
            try
            {

                // The database object has to be opened for write inside the document transaction,
                // and DowngradeOpen must follow before the context is disposed.
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    // Only x and y are documented; the z of the point is passed through too.
                    Internal.Location = point.ToPoint3d();
                    // Moving the structure leaves its pipes' end points where they were, so each
                    // pipe end that refers to this structure is reconnected and follows the new
                    // location.
                    for (int i = 0; i < Internal.ConnectedPipesCount; i++)
                    {
                        Autodesk.Civil.DatabaseServices.Pipe pipe = persister.Transaction.GetObject(Internal.get_ConnectedPipe(i), OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.Pipe;
                        // The end connector is checked first. A pipe whose start and end both
                        // point here is reconnected only at its end.
                        if (pipe.EndStructureId == this.InternalObjectId)
                        {
                            pipe.ConnectToStructure(Autodesk.Civil.DatabaseServices.ConnectorPositionType.End, InternalObjectId, true);
                        }
                        else if (pipe.StartStructureId == this.InternalObjectId)
                        {
                            pipe.ConnectToStructure(Autodesk.Civil.DatabaseServices.ConnectorPositionType.Start, InternalObjectId, true);
                        }
                    }
                    InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception)
            {
            }
            // The snapshot is rebuilt so the caller sees values re-read after the change; this
            // instance keeps the old values.
            return new Structure(Internal, false);
        }


        /// <summary>
        /// Set the structure rotation angle.
        /// </summary>
        /// <param name="angle"> double value of the structure rotation angle.</param>
        /// <returns> Structure class </returns>
        public Structure SetRotation(double angle)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    // The input is in degrees and is stored in radians, for example 90 becomes
                    // about 1.5708.
                    Internal.Rotation = angle.DegToRad();
                    InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception e)
            {
                Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }
        #region Part Size 

        /// <summary>
        /// Swapping the Part Family / Size for a Part.
        /// </summary>
        /// <param name="partSize"> new Part Size. </param>
        /// <returns> Structure class </returns>
        public Structure SetSize(PartSize partSize)
        {
            // A size from a pipe family would have the wrong domain, so it throws here instead of
            // being logged like other failures.
            if (null != partSize && partSize.AeccPartFamily.Domain != DomainType.Structure)
            {
                throw new Exception("The PartSize does not match the object domain");
            }

            if (null == partSize)
            {
                Autodesk.Consulting.Log.Instance.Error($"partSize is null");
                // A null size leaves the structure unchanged and returns this instance, not a new
                // snapshot.
                return this;
            }

            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    // This needs partSize.PartFamily. A PartSize built without the Dynamo family
                    // wrapper throws here, and the exception is logged below.
                    Internal.SwapPartFamilyAndSize(partSize.PartFamily.Internal.ObjectId, partSize.Internal.ObjectId);
                    Log.Instance.Add($"INFO: {partSize.PartFamily.Name}, {partSize.Name}");
                    InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }


        /// <summary>
        /// Set Structure Part by Inner Diameter
        /// </summary>
        /// <param name="innerDimension"></param>
        /// <param name="useClosestSize"></param>
        /// <param name="dimension"> 0 = Using Diameter or Width; 1 = Using Length; 2 = Using Height.</param>
        /// <returns>Structure</returns>
        public Structure SetSizeByInnerDimension(double innerDimension, bool useClosestSize = true, int dimension = 0)
        {
            if (dimension < 0 || dimension > 2)
            {
                throw new Exception("dimenions must be an integer between 0 and 2");
            }
            // This resolves the current size in the structure's own family and re-applies it
            // before the search, which then scans that same family.
            PartSize currentSize = this.OwnPartSize();
            this.SetSize(currentSize);
            PartSize partSize = null;
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    // With useClosestSize, the smallest |value - innerDimension| wins. For
                    // example, sizes of 1.2, 1.5 and 1.8 with input 1.6 pick 1.5 (delta 0.1).
                    double bestDelta = double.MaxValue;
                    // value is not reset for each size. A size whose field read fails after an
                    // earlier success reuses the previous value and is still weighed.
                    double value = -1;
                    foreach (PartSize ps in Selection.PartSizes(currentSize.PartFamily))
                    {
                        Autodesk.Civil.DatabaseServices.PartDataField pdf = null;
                        if (dimension == 0)
                        {
                            try
                            {
                                // The catalogue field is read as an object and converted; a
                                // missing field or a value that will not convert is logged and the
                                // size is skipped.
                                pdf = ps.Internal.SizeDataRecord.GetDataFieldBy(PartContextType.StructInnerDiameter);
                                value = Convert.ToDouble(pdf.Value);
                            }
                            catch (Exception e)
                            {
                                Autodesk.Consulting.Log.Instance.Exception(e);
                            }
                        }
                        else if (dimension == 1)
                        {
                            try
                            {
                                pdf = ps.Internal.SizeDataRecord.GetDataFieldBy(PartContextType.StructInnerLength);
                                value = Convert.ToDouble(pdf.Value);
                            }
                            catch (Exception e)
                            {
                                Autodesk.Consulting.Log.Instance.Exception(e);
                            }
                        }
                        else
                        {
                            try
                            {
                                pdf = ps.Internal.SizeDataRecord.GetDataFieldBy(PartContextType.StructInnerHeight);
                                value = Convert.ToDouble(pdf.Value);
                            }
                            catch (Exception e)
                            {
                                Autodesk.Consulting.Log.Instance.Exception(e);
                            }
                        }
                        // -1 marks "no value read yet", so a real field value of exactly -1 would
                        // also be skipped.
                        if (pdf == null || value == -1)
                        {
                            continue;
                        }
                        if (!useClosestSize)
                        {
                            // Exact mode takes the first size within 0.00001 of the input, and
                            // otherwise finds nothing.
                            if (Math.Abs(value - innerDimension) < Utilities.TOLERANCE)
                            {
                                bestDelta = 0;
                                partSize = ps;
                                break;
                            }
                        }
                        else
                        {
                            double delta = Math.Abs(value - innerDimension);
                            if (delta < bestDelta)
                            {
                                bestDelta = delta;
                                partSize = ps;
                            }
                            // Stops early once a size matches within tolerance, because no later
                            // size can be closer.
                            if (bestDelta < Utilities.TOLERANCE)
                            {
                                break;
                            }

                        }
                        Autodesk.Consulting.Log.Instance.Add($"DEBUG: Value {value} Delta {bestDelta}");
                    }
                    try
                    {
                        // partSize is null when nothing matched; the resulting exception is only
                        // logged, and the null check below handles it.
                        Autodesk.Consulting.Log.Instance.Add($"INFO: {partSize.PartFamily.Name}, {partSize.Name}");
                    }
                    catch (Exception e)
                    {
                        Autodesk.Consulting.Log.Instance.Exception(e);
                    }
                    InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            if (partSize == null)
            {
                Autodesk.Consulting.Log.Instance.Add($"ERROR: Could not find a Part Size");
                return this;
            }
            // The size is applied after the context above is disposed, and SetSize opens its own
            // context.
            Structure structure = this.SetSize(partSize);
            return structure;
        }

        private PartSize OwnPartSize()
        {
            ObjectId familyId = Internal.PartFamilyId;
            foreach (PartsList pl in Selection.PartsLists(Autodesk.AutoCAD.DynamoNodes.Document.Current))
            {
                try
                {
                    foreach (PartFamily pf in Selection.PartStructureFamilies(pl))
                    {
                        if (pf.Internal.ObjectId == familyId)
                        {
                            PartSize ps = Selection.PartSizeByName(pf, this._partSizeName);
                            if (ps != null)
                            {
                                return ps;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Autodesk.Consulting.Log.Instance.Exception(e);
                }
            }
            return this.PartSize;
        }
        #endregion


        #region set structure parameters

        /// <summary>
        /// Set structure sump elevation.
        /// </summary>
        /// <param name="elevation"> double value of the structure sump elevation.</param>
        /// <returns> Structure class </returns>
        public Structure SetSumpElevation(double elevation)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    // Sump elevation, sump depth, rim elevation and rim-to-sump height are linked
                    // in the drawing, so setting one can change the others. Re-read them from the
                    // returned snapshot.
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).SumpElevation = elevation;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }

        /// <summary>
        /// Set structure sump depth.
        /// </summary>
        /// <param name="depth"> double value of the structure sump depth.</param>
        /// <returns> Structure class </returns>
        public Structure SetSumpDepth(double depth)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).SumpDepth = depth;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }

        /// <summary>
        /// Set structure elevation.
        /// Returns the rim (top of cover), dub (bottom), sump (deepest point), grate, and frame elevations.
        /// </summary>
        /// <param name="elevation"> double value of the structure elevation.</param>
        /// <returns> Structure class </returns>
        public Structure SetRimElevation(double elevation)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).RimElevation = elevation;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }

        /// <summary>
        /// Set structure RimToSumpHeight.
        /// Returns the height value from the sump (the deepest point inside a structure) to the rim (defined as the top of the cover).
        /// </summary>
        /// <param name="height"> double value of the structure height value.</param>
        /// <returns> Structure class </returns>
        public Structure SetRimToSumpHeight(double height)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).RimToSumpHeight = height;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }


        /// <summary>
        /// Set structure SurfaceAdjustmentValue.
        /// </summary>
        /// <param name="adjustment"> double value of the structure adjustment.</param>
        /// <returns> Structure class </returns>
        public Structure SetSurfaceAdjustmentValue(double adjustment)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).SurfaceAdjustmentValue = adjustment;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }


        /// <summary>
        /// Set structure RefSurface.
        /// </summary>
        /// <param name="surface"> String value of the Surface Object reference.</param>
        /// <returns> Structure class </returns>
        public Structure SetRefSurface(string surface)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    Autodesk.Civil.ApplicationServices.CivilDocument civilDoc = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(persister.Database);
                    var ids = civilDoc.GetSurfaceIds();
                    foreach (ObjectId id in ids)
                    {
                        Autodesk.Civil.DatabaseServices.TinSurface tinSurface = persister.Transaction.GetObject(id, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.TinSurface;

                        // Only TIN surfaces are matched by name. Other surface kinds come back
                        // null from the cast and are skipped. When no name matches, the reference
                        // stays as it was.
                        if (tinSurface != null && tinSurface.Name == surface)
                        {
                            // If names repeat, every match is assigned in turn and the last one
                            // wins.
                            InternalDBObject.UpgradeOpen();
                            (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).RefSurfaceId = id;
                            InternalDBObject.DowngradeOpen();
                        }
                    }
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }

        /// <summary>
        /// Set Alignment Reference.
        /// </summary>
        /// <param name="alignment"> String value of the Alignment Object reference.</param>
        /// <returns>Structure class </returns>
        public Structure SetRefAlignment(string alignment)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    Autodesk.Civil.ApplicationServices.CivilDocument civilDoc = Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(persister.Database);
                    var ids = civilDoc.GetAlignmentIds();
                    foreach (ObjectId id in ids)
                    {
                        Autodesk.Civil.DatabaseServices.Alignment alignmentOut = persister.Transaction.GetObject(id, OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Alignment;

                        // Matching is by exact, case-sensitive name, and the last alignment with
                        // that name wins.
                        if (alignmentOut.Name == alignment)
                        {

                            InternalDBObject.UpgradeOpen();
                            (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).RefAlignmentId = id;
                            InternalDBObject.DowngradeOpen();
                        }
                    }
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }


        /// <summary>
        /// Set Automatic Rim Surface Adjustment.
        /// Structure AutomaticRimSurfaceAdjustment = active; activates the adjust option in the surface along the streamline(s).
        /// </summary>
        /// <param name="active"> Boolean value of the structure adjustment.</param>
        /// <returns> Structure class </returns>
        public Structure SetAutomaticRimSurfaceAdjustment(bool active)
        {
            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    (InternalDBObject as Autodesk.Civil.DatabaseServices.Structure).AutomaticRimSurfaceAdjustment = active;
                    InternalDBObject.DowngradeOpen();
                }

            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return new Structure(Internal, false);
        }

        #endregion

        /// <summary>
        /// Gets the pipe connected to the structure.
        /// </summary>
        /// <returns> List of Pipes </returns>
        public List<Pipe> GetConnectedPipes()
        {
            List<Pipe> _connectedPipes = new List<Pipe>();
            // The network is looked up by name in the current document, so this needs the
            // structure to be in that document and its network name to be unique there.
            PipeNetwork network = PipeNetwork.ByName(Autodesk.AutoCAD.DynamoNodes.Document.Current, this.PipeNetworkName);
            List<Pipe> _connectableObj = network.GetPipesStructures()["Pipes"] as List<Pipe>;

            try
            {
                using (DocumentContext persister = new DocumentContext(this.InternalDBObject.Database))
                {
                    InternalDBObject.UpgradeOpen();
                    // Connected pipes are paired with the network's Pipe wrappers by name.
                    string[] _pipesOut = Internal.GetConnectedPipeNames();
                    foreach (string name in _pipesOut)
                    {
                        // First throws, and never returns null, when no pipe has the name. The
                        // exception is logged and the list gathered so far is returned.
                        Pipe _conPipe = _connectableObj.First(p => p.Name == name);
                        if (_conPipe != null)
                        {
                            _connectedPipes.Add(_conPipe);
                        }
                    }
                    InternalDBObject.DowngradeOpen();
                }
            }
            catch (Exception e)
            {
                Autodesk.Consulting.Log.Instance.Exception(e);
            }
            return _connectedPipes;
        }

        /// <summary>
        /// Structure with only basic information. 
        /// </summary>
        public override string ToString()
        {
            return $"Structure(Name={Name})";
        }

    }
}
