/*
 * Wraps a Civil 3D pressure fitting as a Dynamo node object and wraps part families and part sizes
 * in helper classes that are hidden from the Dynamo library. The fitting's constructor takes a
 * one-time snapshot of its name, network, description, material and end points. The Curves and
 * Solid properties instead read geometry from the database each time they are accessed, inside a
 * transaction, with the fitting upgraded to write and then downgraded. SetLocation moves the
 * database fitting and returns a new wrapper built from that same object, so the new wrapper's
 * snapshot fields reflect the move. The part family and part size wrappers keep their database
 * object and cache a count or a name when they are built.
 */
using System;
using System.Collections.Generic;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.DesignScript.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.Civil.DynamoNodes.PressurePipeNetworks
{
    [DynamoServices.RegisterForTrace]
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(true)]
    public class PressureFitting : CivilObject
    {
        /// <summary>
        /// The constructor fills these fields once, and nothing refreshes them afterwards. Any
        /// field whose read threw stays null.
        /// </summary>
        private String _networkName;
        private String _name;
        private String _partDescription;
        private Autodesk.DesignScript.Geometry.Point _startPoint;
        private Autodesk.DesignScript.Geometry.Point _endPoint;
        private String _material;
        private List<Autodesk.DesignScript.Geometry.Curve> _curves;
        /// <summary>
        /// Each read of Solid overwrites this field.
        /// </summary>
        private Autodesk.DesignScript.Geometry.Solid _solid;

        public String PipeNetworkName {
            get { return _networkName; }
        }

        public String Name {
            get { return _name; }
        }

        public Autodesk.DesignScript.Geometry.Point StartPoint {
            get { return _startPoint; }
        }

        public Autodesk.DesignScript.Geometry.Point EndPoint {
            get { return _endPoint; }
        }

        public String Material {
            get { return _material; }
        }

        public String PartDescription {
            get { return _partDescription; }
        }

        /// <summary>
        /// Explodes the fitting, takes the first block reference from the explode output and then
        /// the first nested block reference inside that block's definition. Each curve in the
        /// nested definition is converted to a Dynamo curve. Every access returns a new list, which
        /// is empty if no nested block reference is found.
        /// </summary>
        public List<Autodesk.DesignScript.Geometry.Curve> Curves
        {
            get
            {

                var curves = new List<Autodesk.DesignScript.Geometry.Curve>();
                Autodesk.Civil.DatabaseServices.PressureFitting fitting = Internal;
                Database db = fitting.Database;
                {
                    // The transaction is disposed without a Commit call, so changes made through
                    // it, such as the style edits below, are rolled back when the using block
                    // ends.
                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {
                        fitting.UpgradeOpen();

                        // Each pressure fitting style in the active document is opened for write,
                        // and its plan view option is set to Detailed before the explode below.
                        // Objects that do not cast to PressureFittingStyle are skipped.
                        foreach (ObjectId id in CivilApplication.ActiveDocument.Styles.GetPressureFittingStyles()) {
                            PressureFittingStyle pfs = (tr.GetObject(id, OpenMode.ForWrite)) as PressureFittingStyle;
                            if (pfs != null) pfs.PlanOption.ViewOptions = PressureFittingPlanViewType.Detailed;
                        }

                        DBObjectCollection objCol = new DBObjectCollection();
                        // Explode fills objCol with new objects that are not added to the
                        // database. Only the block references among them are examined.
                        fitting.Explode(objCol);

                        foreach (Object o in objCol) {
                            // Only the first block reference in the explode output is handled. The
                            // break at the end of this branch ends the outer loop even if no
                            // nested block was found.
                            if (o is BlockReference) {
                                BlockReference b = o as BlockReference;
                                BlockTableRecord record = (tr.GetObject(b.BlockTableRecord, OpenMode.ForRead)) as BlockTableRecord;
                                if (record != null) {
                                    foreach (ObjectId objid in record) {
                                        Autodesk.AutoCAD.DatabaseServices.DBObject o2 = tr.GetObject(objid, OpenMode.ForRead);
                                        // Within the definition, the first nested block reference
                                        // whose own definition opens is processed. The break below
                                        // then ends the search.
                                        if (o2 is BlockReference) {
                                            BlockReference subblockref = o2 as BlockReference;
                                            CoordinateSystem cs = AutoCADToDynamo.ToCoordinateSystem(subblockref.BlockTransform);
                                            BlockTableRecord subblock = (tr.GetObject(subblockref.BlockTableRecord, OpenMode.ForRead)) as BlockTableRecord;
                                            if (subblock != null) {
                                                foreach (ObjectId subid in subblock) {
                                                    Autodesk.AutoCAD.DatabaseServices.DBObject subobj = tr.GetObject(subid, OpenMode.ForRead);
                                                    if (subobj == null) {
                                                        continue;
                                                    } else if (subobj is Autodesk.AutoCAD.DatabaseServices.Curve) {
                                                        // The curve is cloned so that the transforms do not
                                                        // change the curve stored in the block definition.
                                                        // The clone is moved by the nested reference's
                                                        // transform and then by the fitting location. The
                                                        // outer reference's transform is not applied.
                                                        // Example: a point at (1,0,0), a nested transform
                                                        // that translates by (2,0,0) and a fitting at
                                                        // (100,50,0) give (103,50,0).
                                                        Autodesk.AutoCAD.DatabaseServices.Curve sc = (Autodesk.AutoCAD.DatabaseServices.Curve)subobj.Clone();
                                                        sc.TransformBy(subblockref.BlockTransform);
                                                        sc.TransformBy(Matrix3d.Displacement(fitting.Location.GetAsVector()));
                                                        var f = AutoCADToDynamo.ToCurve(sc);
                                                        if (f != null) {
                                                            curves.Add(f);
                                                        } else {
                                                            // A curve whose conversion returns null is logged
                                                            // with the fitting name and left out of the result.
                                                            Consulting.Log.Instance.Add(String.Format("ERROR: {0} {1}", fitting.Name, "Solid is null"));
                                                        }
                                                    }
                                                }
                                                _curves = curves;
                                                break;
                                            }
                                        }
                                    }
                                }
                                break;
                            }
                        }

                        fitting.DowngradeOpen();
                    }
                }
                return curves;
            }
        }

        /// <summary>
        /// Converts the fitting's 3D body to a Dynamo solid on every access and caches the latest
        /// result in _solid.
        /// </summary>
        public Autodesk.DesignScript.Geometry.Solid Solid
        {
            get
            {
                Autodesk.Civil.DatabaseServices.PressureFitting fitting = Internal;
                Database db = fitting.Database;
                {
                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {
                        fitting.UpgradeOpen();
                        _solid = AutoCADToDynamo.ToSolid(fitting.Get3dBody());
                        fitting.DowngradeOpen();
                    }
                }

                return _solid;
            }
        }


        /// <summary>
        /// Casts the base object to a pressure fitting. The as cast yields null if the wrapped
        /// object is of another type.
        /// </summary>
        internal Autodesk.Civil.DatabaseServices.PressureFitting Internal
        {
            get
            {
                return AcObject as Autodesk.Civil.DatabaseServices.PressureFitting;
            }
        }

        /// <summary>
        /// Each property is read in its own try block, so a failure on one read leaves only that
        /// field null and the remaining reads still run.
        /// </summary>
        internal PressureFitting(Autodesk.Civil.DatabaseServices.PressureFitting fitting, bool isDynamoOwned)
            : base(fitting, isDynamoOwned)
        {
            // start point
            try
            {
                // If the fitting is not a Curve, the as cast gives null and the dereference
                // throws. The catch then leaves _startPoint null.
                _startPoint = ((fitting as Autodesk.AutoCAD.DatabaseServices.Entity) as Autodesk.AutoCAD.DatabaseServices.Curve).StartPoint.ToPoint();
            }
            catch
            {
            }

            // end point
            try
            {
                _endPoint = ((fitting as Autodesk.AutoCAD.DatabaseServices.Entity) as Autodesk.AutoCAD.DatabaseServices.Curve).EndPoint.ToPoint();
            }
            catch
            {
            }

            // name
            try
            {
                _name = fitting.Name;
            }
            catch
            {
            }

            // network name
            try
            {
                _networkName = fitting.NetworkName;
            }
            catch
            {
            }
            // part description
            try
            {
                _partDescription = fitting.PartDescription;
            }
            catch
            {
            }

            // material
            try
            {
                _material = fitting.Material;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens a document context on the fitting's database and sets Location while the object is
        /// upgraded to write. Any exception is logged and rethrown as a new exception whose message
        /// begins with "SetLocation Failed".
        /// </summary>
        public PressureFitting SetLocation(Autodesk.DesignScript.Geometry.Point point)
        {
            try
            {
                using (var dc = new Autodesk.AutoCAD.DynamoApp.Services.DocumentContext(this.InternalDBObject.Database))
                {
                    this.InternalDBObject.UpgradeOpen();

                    this.Internal.Location = point.ToPoint3d();

                    this.InternalDBObject.DowngradeOpen();
                }
            }
            catch(System.Exception ex)
            {
                Autodesk.Consulting.Log.Instance.Exception(ex);
                throw new System.Exception(String.Format("SetLocation Failed: {0}", ex.Message));
            }

            // A new wrapper is returned instead of this one, so its constructor re-reads the moved
            // fitting. This instance keeps its old cached points. The new wrapper is created with
            // isDynamoOwned set to false.
            return new PressureFitting(Internal, false);
        }

        public override string ToString()
        {
            return $"PressureFitting(Name={this.Name})";
        }
    }

    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
    public class PressurePartsList
    {
        int _count;
        public int Count
        {
            get { return _count; }
        }
    }

    /// <summary>
    /// Keeps a part family object. The size count is cached at construction, while Name is read
    /// from the family on each access.
    /// </summary>
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
    public class PressurePartFamily
    {
        int _count;
        public int Count
        {
            get { return _count; }
        }

        public String Name
        {
            get
            {
                return Internal.Name;
            }
        }

        Autodesk.Civil.DatabaseServices.Styles.PartFamily _internal;

        internal Autodesk.Civil.DatabaseServices.Styles.PartFamily Internal
        {
            get { return _internal; }
        }

        internal PressurePartFamily(Autodesk.Civil.DatabaseServices.Styles.PartFamily partFamily, bool isDynamoOwned)
        {
            _internal = partFamily;
            // PartSizeCount is read once here, so Count does not change if sizes are later added
            // to or removed from the family.
            _count = partFamily.PartSizeCount;
        }

        public override string ToString()
        {
            return $"PressurePartsList(Name={this.Name}, Count={this.Count})";
        }
    }

    /// <summary>
    /// Keeps a part size together with the family it was taken from. The size name is copied once
    /// at construction.
    /// </summary>
    [Autodesk.DesignScript.Runtime.IsVisibleInDynamoLibrary(false)]
    public class PressurePartSize
    {
        private String _name;

        Autodesk.Civil.DatabaseServices.Styles.PartSize _internal;
        Autodesk.Civil.DatabaseServices.Styles.PartFamily _partFamily;

        public String Name
        {
            get { return _name; }
        }

        internal Autodesk.Civil.DatabaseServices.Styles.PartSize Internal
        {
            get { return _internal; }
        }

        /// <summary>
        /// Returns the family that was passed to the constructor alongside the size.
        /// </summary>
        internal Autodesk.Civil.DatabaseServices.Styles.PartFamily AeccPartFamily
        {
            get { return _partFamily; }
        }

        internal PressurePartSize(Autodesk.Civil.DatabaseServices.Styles.PartSize partSize, Autodesk.Civil.DatabaseServices.Styles.PartFamily partFamily, bool isDynamoOwned)
        {
            _internal = partSize;
            _name = partSize.Name;
            _partFamily = partFamily;
        }

        public override string ToString()
        {
            return $"PartSize(Name={this.Name})";
        }
    }
}
