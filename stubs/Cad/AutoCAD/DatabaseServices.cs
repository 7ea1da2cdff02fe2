// Stand-in for Autodesk.AutoCAD.DatabaseServices: the drawing database as a plain list of objects
// that know their owner, object ids that point at them, transactions (nested; an aborted one
// erases the objects it made and puts back those it opened for write as they were, with what they
// hold; the TopTransaction is the open transaction itself, so disposing it ends it), XData kept per registered
// application, symbol tables, dictionaries and the view record.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    /// <summary>
    /// Only two of the library's DXF group codes are defined here, with the same values (1000 and
    /// 1001) as in AutoCAD.
    /// </summary>
    public enum DxfCode { ExtendedDataAsciiString = 1000, ExtendedDataRegAppName = 1001 }

    public struct Handle
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
    }

    public struct ObjectId : IEquatable<ObjectId>
    {
        internal ObjectId(DBObject obj) { Object = obj; }
        /// <summary>The id behind a pointer that OldIdPtr gave.</summary>
        public ObjectId(IntPtr oldId) { Object = (DBObject)System.Runtime.InteropServices.GCHandle.FromIntPtr(oldId).Target; }
        public IntPtr OldIdPtr => System.Runtime.InteropServices.GCHandle.ToIntPtr(System.Runtime.InteropServices.GCHandle.Alloc(Object, System.Runtime.InteropServices.GCHandleType.Weak));
        internal DBObject Object { get; }
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => Object == null;
        public bool IsErased => Object != null && Object.IsErased;
        public bool IsValid => Object != null && !Object.IsErased;
        public Handle Handle => Object?.Handle ?? default(Handle);
        public Database Database => Object?.Database;
        public DBObject GetObject(OpenMode mode)
        {
            if (IsErased)
                throw new Runtime.Exception(ErrorStatus.WasErased, "eWasErased");
            if (mode == OpenMode.ForWrite)
                Object.UpgradeOpen();
            return Object;
        }
        public bool Equals(ObjectId other) => ReferenceEquals(Object, other.Object);
        public override bool Equals(object obj) => obj is ObjectId id && Equals(id);
        public override int GetHashCode() => Object == null ? 0 : Object.GetHashCode();
        public static bool operator ==(ObjectId a, ObjectId b) => a.Equals(b);
        public static bool operator !=(ObjectId a, ObjectId b) => !a.Equals(b);
        public override string ToString() => "(" + Handle + ")";
    }

    public class ObjectIdCollection : IEnumerable<ObjectId>
    {
        private readonly List<ObjectId> ids = new List<ObjectId>();
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) { this.ids.AddRange(ids); }
        public int Count => ids.Count;
        public ObjectId this[int index] { get => ids[index]; set => ids[index] = value; }
        public int Add(ObjectId id) { ids.Add(id); return ids.Count - 1; }
        public bool Contains(ObjectId id) => ids.Contains(id);
        public IEnumerator<ObjectId> GetEnumerator() => ids.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public struct TypedValue
    {
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public short TypeCode { get; }
        public object Value { get; }
        public override string ToString() => "(" + TypeCode + "," + Value + ")";
    }

    public class ResultBuffer : IEnumerable<TypedValue>, IDisposable
    {
        private readonly List<TypedValue> values = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { this.values.AddRange(values); }
        public void Add(TypedValue value) => values.Add(value);
        public TypedValue[] AsArray() => values.ToArray();
        public ResultBufferEnumerator GetEnumerator() => new ResultBufferEnumerator(values.GetEnumerator());
        IEnumerator<TypedValue> IEnumerable<TypedValue>.GetEnumerator() => GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        /// <summary>
        /// Does nothing in this stub. In AutoCAD, disposing a result buffer frees the native memory
        /// behind it.
        /// </summary>
        public void Dispose() { }
    }

    /// <summary>An object of the drawing. Reads and writes go straight to it, open or not.</summary>
    public abstract class DBObject : IDisposable
    {
        // XData by application name, in the order the groups were attached.
        internal readonly List<KeyValuePair<string, List<TypedValue>>> XDataGroups = new List<KeyValuePair<string, List<TypedValue>>>();

        public Database Database { get; internal set; }
        public Handle Handle { get; internal set; }
        public ObjectId ObjectId => Database == null ? ObjectId.Null : new ObjectId(this);
        public ObjectId Id => ObjectId;
        public ObjectId OwnerId { get; internal set; }
        public bool IsErased { get; internal set; }

        public void Erase() => IsErased = true;
        public void Erase(bool erasing) => IsErased = erasing;
        public void UpgradeOpen() => Database?.TransactionManager.Changing(this);
        /// <summary>
        /// Does nothing in this stub, so the object is not returned to read mode. In AutoCAD, this
        /// call changes an object opened for write to open for read.
        /// </summary>
        public void DowngradeOpen() { }
        public RXClass GetRXClass() => RXClass.GetClass(GetType());

        /// <summary>A copy outside any database: it holds what the object holds, lists copied too.</summary>
        public object Clone()
        {
            var copy = (DBObject)MemberwiseClone();
            for (Type t = GetType(); t != typeof(object); t = t.BaseType)
                foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly).Where(f => f.GetValue(copy) is IList))
                    f.SetValue(copy, Activator.CreateInstance(f.FieldType, f.GetValue(copy)));
            copy.Database = null;
            return copy;
        }

        /// <summary>Every group: 1001 application name, then its values; Nothing when there is none.</summary>
        public ResultBuffer XData
        {
            get
            {
                if (XDataGroups.Count == 0)
                    return null;
                var rb = new ResultBuffer();
                foreach (var group in XDataGroups)
                {
                    rb.Add(new TypedValue((int)DxfCode.ExtendedDataRegAppName, group.Key));
                    group.Value.ForEach(rb.Add);
                }
                return rb;
            }
            set
            {
                // Each group named in the buffer replaces that application's group; a name alone removes it.
                string app = null;
                var groups = new List<KeyValuePair<string, List<TypedValue>>>();
                foreach (TypedValue tv in value ?? new ResultBuffer())
                {
                    if (tv.TypeCode == (int)DxfCode.ExtendedDataRegAppName)
                    {
                        app = tv.Value.ToString();
                        if (Database != null && !Database.RegAppTable.Has(app))
                            throw new Runtime.Exception(ErrorStatus.RegisteredApplicationIdNotFound, "eRegisteredApplicationIdNotFound: " + app);
                        groups.Add(new KeyValuePair<string, List<TypedValue>>(app, new List<TypedValue>()));
                    }
                    else if (app == null)
                        throw new Runtime.Exception(ErrorStatus.InvalidInput, "XData must begin with an application name");
                    else
                        groups[groups.Count - 1].Value.Add(tv);
                }
                foreach (var group in groups)
                {
                    int at = XDataGroups.FindIndex(g => g.Key == group.Key);
                    if (at >= 0)
                        XDataGroups.RemoveAt(at);
                    if (group.Value.Count > 0)
                        XDataGroups.Insert(at >= 0 ? at : XDataGroups.Count, group);
                }
            }
        }

        public ResultBuffer GetXDataForApplication(string applicationName)
        {
            var group = XDataGroups.FirstOrDefault(g => g.Key == applicationName);
            if (group.Key == null)
                return null;
            var rb = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, group.Key));
            group.Value.ForEach(rb.Add);
            return rb;
        }

        /// <summary>What the object holds now (its fields, the items of its lists, and so on down the stand-in
        /// objects these hold, other database objects and the database aside), as a way to put it back.</summary>
        internal Action State() => State(this, new HashSet<object>());

        private static Action State(object obj, HashSet<object> seen)
        {
            var restore = new List<Action>();
            for (Type type = obj.GetType(); type != null && type.Assembly != typeof(object).Assembly; type = type.BaseType)
                foreach (FieldInfo field in type.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    object value = field.GetValue(obj);
                    var list = value as IList;
                    object[] items = list != null && !list.IsFixedSize ? list.Cast<object>().ToArray() : null;
                    restore.Add(() =>
                    {
                        field.SetValue(obj, value);
                        if (items != null)
                        {
                            list.Clear();
                            Array.ForEach(items, item => list.Add(item));
                        }
                    });
                    foreach (object held in items ?? new[] { value })
                        if (held != null && held.GetType().IsClass && held.GetType().Assembly == typeof(DBObject).Assembly && !(held is DBObject) && !(held is Database) && seen.Add(held))
                            restore.Add(State(held, seen));
                }
            return () => restore.ForEach(r => r());
        }

        public void Dispose() { }

        public static bool operator ==(DBObject a, DBObject b) => ReferenceEquals(a, b);
        public static bool operator !=(DBObject a, DBObject b) => !ReferenceEquals(a, b);
        public override bool Equals(object obj) => ReferenceEquals(this, obj);
        public override int GetHashCode() => base.GetHashCode();
    }

    public class Entity : DBObject
    {
        /// <summary>The entity's layer; one never set takes the drawing's current layer when it is appended.</summary>
        public string Layer { get => layer ?? "0"; set => layer = value; }
        internal string layer;
        public Colors.Color Color { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByLayer, 256);
        public virtual void Explode(DBObjectCollection entitySet) => throw new Runtime.Exception(ErrorStatus.NotApplicable, "eNotApplicable");
        public string Linetype { get; set; } = "ByLayer";
        public double LinetypeScale { get; set; } = 1;
        public ObjectId LinetypeId { get; set; }
        public virtual Extents3d GeometricExtents => throw new Runtime.Exception(ErrorStatus.InvalidExtents, "eInvalidExtents");
        public virtual void TransformBy(Matrix3d transform) => throw new Runtime.Exception(ErrorStatus.NotApplicable, "eNotApplicable");
    }

    public abstract class SymbolTableRecord : DBObject
    {
        public string Name { get; set; }
    }

    public class RegAppTableRecord : SymbolTableRecord { }

    public class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>
    {
        public const string ModelSpace = "*Model_Space";

        public ObjectId AppendEntity(Entity entity)
        {
            if (entity.layer == null && Database.Clayer.Object is LayerTableRecord current)
                entity.layer = current.Name;
            Database.Add(entity, this);
            (entity as Polyline3d)?.Own();
            return entity.ObjectId;
        }

        public IEnumerator<ObjectId> GetEnumerator() => Database.OwnedBy(this).Select(o => o.ObjectId).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A named table of records: the records are the database objects it owns.</summary>
    public abstract class SymbolTable : DBObject, IEnumerable<ObjectId>
    {
        private IEnumerable<SymbolTableRecord> Records => Database.OwnedBy(this).OfType<SymbolTableRecord>();
        public bool Has(string key) => Records.Any(r => string.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase));
        public ObjectId this[string key] => Records.FirstOrDefault(r => string.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))?.ObjectId
            ?? throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound: " + key);

        public ObjectId Add(SymbolTableRecord record)
        {
            if (Has(record.Name))
                throw new Runtime.Exception(ErrorStatus.DuplicateRecordName, "eDuplicateRecordName: " + record.Name);
            Database.Add(record, this);
            return record.ObjectId;
        }

        public IEnumerator<ObjectId> GetEnumerator() => Records.Select(r => r.ObjectId).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class RegAppTable : SymbolTable { }

    public class BlockTable : SymbolTable { }

    /// <summary>A dictionary of named objects (the drawing's table styles, layouts, named plot styles).</summary>
    public class DBDictionary : DBObject, IEnumerable<KeyValuePair<string, ObjectId>>
    {
        /// <summary>
        /// Only table styles, placeholders and layouts owned by this dictionary appear as entries,
        /// each keyed by its own name. In AutoCAD, a dictionary can hold any object under any key.
        /// </summary>
        private IEnumerable<(string Name, ObjectId ObjectId)> Entries => Database.OwnedBy(this).Select(o => (o is TableStyle t ? t.Name : o is PlaceHolder h ? h.Name : (o as Layout)?.LayoutName, o.ObjectId)).Where(e => e.Item1 != null);
        /// <summary>
        /// Names are compared case-sensitively here, whereas AutoCAD looks up dictionary keys
        /// without regard to case.
        /// </summary>
        public bool Contains(string entryName) => Entries.Any(e => e.Name == entryName);
        public ObjectId GetAt(string entryName) => Contains(entryName) ? Entries.First(e => e.Name == entryName).ObjectId
            : throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eKeyNotFound: " + entryName);
        public int Count => Entries.Count();
        public IEnumerator<KeyValuePair<string, ObjectId>> GetEnumerator() => Entries.Select(e => new KeyValuePair<string, ObjectId>(e.Name, e.ObjectId)).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ViewTableRecord : SymbolTableRecord
    {
        public Point3d Target { get; set; }
        public Point2d CenterPoint { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
    }

    public enum FindFileHint { Default = 0 }

    public class HostApplicationServices
    {
        private HostApplicationServices() { }
        public static HostApplicationServices Current { get; } = new HostApplicationServices();

        /// <summary>The full path of an existing file; eFileNotFound otherwise.</summary>
        public string FindFile(string fileName, Database database, FindFileHint hint) =>
            System.IO.File.Exists(fileName) ? System.IO.Path.GetFullPath(fileName) : throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eFileNotFound: " + fileName);

        /// <summary>The database of the active document.</summary>
        public static Database WorkingDatabase => ApplicationServices.Application.DocumentManager.MdiActiveDocument?.Database;
    }

    /// <summary>The drawing: its objects, the tables every drawing has, and its transactions.</summary>
    public partial class Database : IDisposable
    {
        private readonly List<DBObject> objects = new List<DBObject>();
        private long nextHandle = 1;

        public Database()
        {
            TransactionManager = new TransactionManager(this);
            RegAppTableId = Add(new RegAppTable(), null).ObjectId;
            BlockTableId = Add(new BlockTable(), null).ObjectId;
            TableStyleDictionaryId = Add(new DBDictionary(), null).ObjectId;
            var modelSpace = new BlockTableRecord { Name = BlockTableRecord.ModelSpace };
            CurrentSpaceId = Add(modelSpace, BlockTableId.Object).ObjectId;
            Add(new TableStyle { Name = "Standard" }, TableStyleDictionaryId.Object);
        }

        public TransactionManager TransactionManager { get; }
        public ObjectId RegAppTableId { get; }
        public ObjectId BlockTableId { get; }
        public ObjectId TableStyleDictionaryId { get; }
        public ObjectId CurrentSpaceId { get; }
        internal RegAppTable RegAppTable => (RegAppTable)RegAppTableId.Object;
        internal BlockTableRecord ModelSpace => (BlockTableRecord)CurrentSpaceId.Object;

        /// <summary>The objects of the drawing that are not erased, in the order they were added.</summary>
        internal IEnumerable<DBObject> Objects => objects.Where(o => !o.IsErased);
        internal IEnumerable<DBObject> OwnedBy(DBObject owner) => Objects.Where(o => o.OwnerId.Object == owner);

        private ObjectId layerTableId, clayer, plotStyleNames, linetypeTableId, layouts;

        /// <summary>The dictionary of layouts, made with the model space's layout "Model" when first asked for.</summary>
        public ObjectId LayoutDictionaryId
        {
            get
            {
                if (!layouts.IsValid)
                {
                    layouts = Add(new DBDictionary(), null).ObjectId;
                    Add(new Layout { LayoutName = "Model", BlockTableRecordId = CurrentSpaceId }, layouts.Object);
                }
                return layouts;
            }
        }

        /// <summary>The linetype table, made with the linetypes every drawing has when first asked for.</summary>
        public ObjectId LinetypeTableId
        {
            get
            {
                if (!linetypeTableId.IsValid)
                {
                    linetypeTableId = Add(new LinetypeTable(), null).ObjectId;
                    foreach (string name in new[] { "ByBlock", "ByLayer", "Continuous" })
                        Add(new LinetypeTableRecord { Name = name }, linetypeTableId.Object);
                }
                return linetypeTableId;
            }
        }

        /// <summary>Whether plot styles go by colour (a colour-dependent drawing) rather than by name.</summary>
        public bool PlotStyleMode { get; set; } = true;

        /// <summary>The dictionary of named plot styles, made when first asked for.</summary>
        public ObjectId PlotStyleNameDictionaryId => plotStyleNames.IsValid ? plotStyleNames : (plotStyleNames = Add(new DBDictionary(), null).ObjectId);

        /// <summary>The current layer: layer "0" until another is set.</summary>
        public ObjectId Clayer { get => clayer.IsValid ? clayer : ((LayerTable)LayerTableId.Object)["0"]; set => clayer = value; }

        /// <summary>The layer table, made with its layer "0" when first asked for.</summary>
        public ObjectId LayerTableId
        {
            get
            {
                if (!layerTableId.IsValid)
                {
                    layerTableId = Add(new LayerTable(), null).ObjectId;
                    Add(new LayerTableRecord { Name = "0" }, layerTableId.Object);
                }
                return layerTableId;
            }
        }

        /// <summary>The id of the object with this handle; eUnknownHandle when there is none.</summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier) =>
            Objects.FirstOrDefault(o => o.Handle.Value == objHandle.Value)?.ObjectId ?? throw new Runtime.Exception(ErrorStatus.KeyNotFound, "eUnknownHandle: " + objHandle);

        /// <summary>Adds an object under its owner; the transaction on top remembers it as made.</summary>
        internal DBObject Add(DBObject obj, DBObject owner, long handle = 0)
        {
            if (obj.Database == this && !obj.IsErased)
                return obj;
            obj.Database = this;
            obj.IsErased = false;
            if (handle == 0)
                handle = nextHandle;
            nextHandle = Math.Max(nextHandle, handle + 1);
            obj.Handle = new Handle(handle);
            obj.OwnerId = owner == null ? ObjectId.Null : owner.ObjectId;
            objects.Add(obj);
            TransactionManager.Made(obj);
            return obj;
        }

        public void Dispose() { }
    }

    public class TransactionManager
    {
        private readonly Database database;
        private readonly List<Transaction> active = new List<Transaction>();

        internal TransactionManager(Database database) { this.database = database; }

        public Transaction StartTransaction()
        {
            var transaction = new Transaction(this);
            active.Add(transaction);
            return transaction;
        }

        public int NumberOfActiveTransactions => active.Count;

        public Transaction TopTransaction => active.Count == 0 ? null : active[active.Count - 1];

        internal void Made(DBObject obj)
        {
            if (active.Count > 0)
                active[active.Count - 1].made.Add(obj);
        }

        /// <summary>The transaction on top remembers an object opened for write as it was before.</summary>
        internal void Changing(DBObject obj)
        {
            if (active.Count > 0)
                active[active.Count - 1].Remember(obj, obj.State);
        }

        internal void End(Transaction transaction, bool commit)
        {
            int at = active.IndexOf(transaction);
            if (at < 0)
                return;
            // Transactions opened inside this one end with it.
            for (int i = active.Count - 1; i > at; i--)
                End(active[i], commit);
            active.RemoveAt(at);
            if (!commit)
            {
                foreach (Action restore in transaction.before.Values)
                    restore();
                transaction.made.ForEach(o => o.IsErased = true);
            }
            else if (at > 0)
            {
                active[at - 1].made.AddRange(transaction.made);
                foreach (var change in transaction.before)
                    active[at - 1].Remember(change.Key, () => change.Value);
            }
        }
    }

    public class Transaction : IDisposable
    {
        private readonly TransactionManager manager;
        internal readonly List<DBObject> made = new List<DBObject>();
        // How to put back each object that was there before and that this transaction opened for write.
        internal readonly Dictionary<DBObject, Action> before = new Dictionary<DBObject, Action>();
        private readonly List<DBObject> opened = new List<DBObject>();

        internal Transaction(TransactionManager manager) { this.manager = manager; }

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            if (id.IsNull)
                throw new Runtime.Exception(ErrorStatus.NullObjectId, "eNullObjectId");
            if (id.IsErased && !openErased)
                throw new Runtime.Exception(ErrorStatus.WasErased, "eWasErased");
            if (!opened.Contains(id.Object))
                opened.Add(id.Object);
            if (mode == OpenMode.ForWrite)
                Remember(id.Object, id.Object.State);
            return id.Object;
        }

        /// <summary>Keeps the first state of an object that this transaction did not make.</summary>
        internal void Remember(DBObject obj, Func<Action> state)
        {
            if (!before.ContainsKey(obj) && !made.Contains(obj))
                before.Add(obj, state());
        }

        /// <summary>The objects opened or made in this transaction.</summary>
        public DBObjectCollection GetAllObjects()
        {
            var all = new DBObjectCollection();
            foreach (DBObject obj in opened.Concat(made).Distinct())
                all.Add(obj);
            return all;
        }

        /// <summary>
        /// With add true this does nothing, because Database.Add has already recorded the new
        /// object with the top transaction. With add false the object is only marked erased.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (!add)
                obj.IsErased = true;
        }

        public void Commit() => manager.End(this, true);
        public void Abort() => manager.End(this, false);

        /// <summary>Ends a transaction that was neither committed nor aborted as aborted.</summary>
        public void Dispose() => manager.End(this, false);
    }
}
