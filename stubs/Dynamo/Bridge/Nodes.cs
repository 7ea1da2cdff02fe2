// Stand-in for Dynamo for Civil 3D's AutoCAD nodes (Autodesk.AutoCAD.DynamoNodes): the node
// wrappers of the open drawing, its blocks, layers and objects, selection by handle, and the
// helpers that the node libraries build on. A wrapper holds the CAD host stand-in's object.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Runtime;
using BoundingBox = Autodesk.DesignScript.Geometry.BoundingBox;
using Point = Autodesk.DesignScript.Geometry.Point;
using AcDocument = Autodesk.AutoCAD.ApplicationServices.Document;

namespace Autodesk.AutoCAD.DynamoNodes
{
    public class Document
    {
        internal Document(AcDocument document) { AcDocument = document; }

        /// <summary>The drawing open in the host.</summary>
        public static Document Current => new Document(ApplicationServices.Application.DocumentManager.MdiActiveDocument);

        [SupressImportIntoVM]
        public AcDocument AcDocument { get; }

        public Block ModelSpace => BlockByName(BlockTableRecord.ModelSpace);

        /// <summary>The name of the drawing's current layer.</summary>
        public string CurrentLayer
        {
            get
            {
                using (var ctx = new DocumentContext(AcDocument))
                    return ((LayerTableRecord)ctx.Transaction.GetObject(AcDocument.Database.Clayer, OpenMode.ForRead)).Name;
            }
        }

        public Layer LayerByName(string name)
        {
            using (var ctx = new DocumentContext(AcDocument))
                return ((LayerTable)ctx.Transaction.GetObject(AcDocument.Database.LayerTableId, OpenMode.ForRead)).Has(name) ? new Layer(name) : null;
        }

        /// <summary>The object of this drawing with the hex handle, as its registered wrapper.</summary>
        public Object ObjectByHandle(string handle) => SelectionByQuery.Wrap(AcDocument.Database.GetObjectId(false, new Handle(Convert.ToInt64(handle, 16)), 0));

        /// <summary>The drawing's property set definition of that name; null when there is none.</summary>
        public PropertySetDefinition PropertySetDefinitionByName(string name)
        {
            var dictionary = new Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(AcDocument.Database);
            using (var ctx = new DocumentContext(AcDocument))
                return dictionary.Has(name, ctx.Transaction) ? new PropertySetDefinition((Aec.PropertyData.DatabaseServices.PropertySetDefinition)ctx.Transaction.GetObject(dictionary.GetAt(name), OpenMode.ForRead)) : null;
        }

        /// <summary>The drawing's geographic coordinate system code (system variable CGEOCS).</summary>
        public string GetCoordinateSystemCode() => (string)ApplicationServices.Application.GetSystemVariable("CGEOCS");

        public Block BlockByName(string name)
        {
            using (var ctx = new DocumentContext(AcDocument))
            {
                var table = (BlockTable)ctx.Transaction.GetObject(AcDocument.Database.BlockTableId, OpenMode.ForRead);
                return table.Has(name) ? new Block(table[name]) : null;
            }
        }

        public override string ToString() => "Document(" + AcDocument.Name + ")";
    }

    public class Block
    {
        private readonly ObjectId id;
        internal Block(ObjectId id) { this.id = id; }

        [SupressImportIntoVM]
        public ObjectId GetObjectId() => id;

        public string Name => Record(r => r.Name);

        /// <summary>The objects in the block, each as its registered wrapper.</summary>
        public IList<Object> Objects => Record(r => r.Cast<ObjectId>().ToList()).Select(SelectionByQuery.Wrap).ToList();

        private T Record<T>(Func<BlockTableRecord, T> read)
        {
            using (var tr = id.Database.TransactionManager.StartTransaction())
                return read((BlockTableRecord)tr.GetObject(id, OpenMode.ForRead));
        }

        public override string ToString() => "Block(Name = " + Name + ")";
    }

    public class Layer
    {
        internal Layer(string name) { Name = name; }
        public string Name { get; }
        public override string ToString() => "Layer(Name = " + Name + ")";
    }

    /// <summary>The wrapper of any drawing object.</summary>
    public abstract class ObjectBase
    {
        protected ObjectBase(DBObject obj, bool isDynamoOwned)
        {
            AcObject = obj;
            IsDynamoOwned = isDynamoOwned;
        }

        internal bool IsDynamoOwned { get; }

        protected DBObject AcObject { get; }

        [SupressImportIntoVM]
        public DBObject InternalDBObject => AcObject;

        [SupressImportIntoVM]
        public ObjectId InternalObjectId => AcObject.ObjectId;

        public string Handle => AcObject.Handle.ToString();

        public override string ToString() => GetType().Name + "(Handle = " + Handle + ")";
    }

    /// <summary>The wrapper of an entity (or of a site or a layout, which SelectionByQuery gives as an object too).</summary>
    public class Object : ObjectBase
    {
        protected Object(DBObject entity, bool isDynamoOwned) : base(entity, isDynamoOwned) { }

        public string Layer => ((Entity)AcObject).Layer;

        /// <summary>The box around the entity.</summary>
        public BoundingBox Extents
        {
            get
            {
                Extents3d e = ((Entity)AcObject).GeometricExtents;
                return BoundingBox.ByCorners(Point.ByCoordinates(e.MinPoint.X, e.MinPoint.Y, e.MinPoint.Z), Point.ByCoordinates(e.MaxPoint.X, e.MaxPoint.Y, e.MaxPoint.Z));
            }
        }

        [SupressImportIntoVM]
        public Database AcDatabase => AcObject.Database;

        /// <summary>The property set of that definition's name attached to the entity; null when there is none.</summary>
        public PropertySet PropertySetByName(string propertySetName)
        {
            using (var tr = AcObject.Database.TransactionManager.StartTransaction())
                return Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(AcObject).Cast<ObjectId>()
                    .Select(id => (Aec.PropertyData.DatabaseServices.PropertySet)tr.GetObject(id, OpenMode.ForRead))
                    .Where(s => s.PropertySetDefinitionName == propertySetName).Select(s => new PropertySet(s)).FirstOrDefault();
        }

        /// <summary>Erases the entity from the drawing.</summary>
        public void Delete()
        {
            using (var ctx = new DocumentContext(AcObject.Database))
                ctx.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite).Erase();
        }

        /// <summary>Moves the entity from the world into the coordinate system (its origin and axes); the same object.</summary>
        public Object Transform(DesignScript.Geometry.CoordinateSystem coordinateSystem)
        {
            DesignScript.Geometry.Vector x = coordinateSystem.XAxis, y = coordinateSystem.YAxis, z = coordinateSystem.ZAxis;
            using (var ctx = new DocumentContext(AcObject.Database))
                ((Entity)ctx.Transaction.GetObject(InternalObjectId, OpenMode.ForWrite)).TransformBy(Geometry.Matrix3d.AlignCoordinateSystem(Geometry.Point3d.Origin, Geometry.Vector3d.XAxis, Geometry.Vector3d.YAxis, Geometry.Vector3d.ZAxis,
                    new Geometry.Point3d(coordinateSystem.Origin.X, coordinateSystem.Origin.Y, coordinateSystem.Origin.Z), new Geometry.Vector3d(x.X, x.Y, x.Z), new Geometry.Vector3d(y.X, y.Y, y.Z), new Geometry.Vector3d(z.X, z.Y, z.Z)));
            return this;
        }

        /// <summary>The plain wrapper of an entity or a layout.</summary>
        [SupressImportIntoVM]
        public static Object InternalMakeObject(DBObject obj, bool isDynamoOwned = false)
        {
            switch (obj)
            {
                case DatabaseServices.Line l: return new Line(l, isDynamoOwned);
                case DatabaseServices.Polyline p: return new Polyline(p, isDynamoOwned);
                case Polyline3d p: return new Polyline3D(p, isDynamoOwned);
                case DBText t: return new Text(t, isDynamoOwned);
                case Solid3d s: return new Solid(s, isDynamoOwned);
                case Entity e: return new Object(e, isDynamoOwned);
                case DatabaseServices.Layout l: return new Object(l, isDynamoOwned);
                default: return null;
            }
        }

        /// <summary>
        /// Creates an entity, appends it to the block, sets it up inside an open document context
        /// and returns its wrapper, made by the wrapper's (entity, isDynamoOwned) constructor. The
        /// set-up is told whether the entity existed before (never: no trace is kept); when it
        /// answers false the entity is erased and no wrapper is made.
        /// </summary>
        [SupressImportIntoVM]
        public static TW CommonConstruct<TW, TAc>(string layer, Block block, Func<DocumentContext, TAc> createAcObject, Func<DocumentContext, TAc, bool, bool> setAcObjectProperties)
            where TW : Object where TAc : Entity
        {
            ObjectId blockId = (block ?? Document.Current.ModelSpace).GetObjectId();
            using (var ctx = new DocumentContext(blockId.Database))
            {
                TAc entity = createAcObject(ctx);
                entity.Layer = layer ?? "0";
                ((BlockTableRecord)ctx.Transaction.GetObject(blockId, OpenMode.ForWrite)).AppendEntity(entity);
                ctx.Transaction.AddNewlyCreatedDBObject(entity, true);
                if (!setAcObjectProperties(ctx, entity, false))
                {
                    entity.Erase();
                    return null;
                }
                return (TW)Activator.CreateInstance(typeof(TW), BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { entity, true }, null);
            }
        }
    }

    public class Line : Object
    {
        internal Line(DatabaseServices.Line line, bool isDynamoOwned) : base(line, isDynamoOwned) { }

        /// <summary>A drawing line on the layer in the block (model space when none) along a geometry line.</summary>
        public static Line ByGeometry(DesignScript.Geometry.Line line, string layer = "0", Block block = null) =>
            CommonConstruct<Line, DatabaseServices.Line>(layer, block, ctx => new DatabaseServices.Line(), (ctx, l, existing) =>
            {
                l.StartPoint = new Geometry.Point3d(line.StartPoint.X, line.StartPoint.Y, line.StartPoint.Z);
                l.EndPoint = new Geometry.Point3d(line.EndPoint.X, line.EndPoint.Y, line.EndPoint.Z);
                return true;
            });
    }

    public class Polyline : Object
    {
        internal Polyline(DatabaseServices.Polyline polyline, bool isDynamoOwned) : base(polyline, isDynamoOwned) { }
    }

    public class Polyline3D : Object
    {
        internal Polyline3D(Polyline3d polyline, bool isDynamoOwned) : base(polyline, isDynamoOwned) { }
    }

    public class Solid : Object
    {
        internal Solid(Solid3d solid, bool isDynamoOwned) : base(solid, isDynamoOwned) { }
    }

    public class Text : Object
    {
        internal Text(DBText text, bool isDynamoOwned) : base(text, isDynamoOwned) { }
    }

    public static class SelectionByQuery
    {
        /// <summary>The object of the current drawing with this hex handle, as its registered wrapper.</summary>
        public static Object GetObjectByObjectHandle(string objectHandle)
        {
            Database db = Document.Current.AcDocument.Database;
            return Wrap(db.GetObjectId(false, new Handle(Convert.ToInt64(objectHandle, 16)), 0));
        }

        internal static Object Wrap(ObjectId id)
        {
            using (var tr = id.Database.TransactionManager.StartTransaction())
                return ObjectDescriptors.GetDescriptorById(id).DynamoCreator(tr.GetObject(id, OpenMode.ForRead), false) as Object;
        }
    }
}
