// Stand-in for the assembly part of Autodesk.Civil.DatabaseServices and for the subassembly
// parameters of Autodesk.Civil.Runtime: the drawing's assemblies with their groups of
// subassemblies and offset assemblies, the subassemblies with their points, links, shapes and
// parameters (by name, each with its display name, description and value), the targets of a
// subassembly, a catalogue item imported with its parameters. Objects hold what is set on them; attaching a
// subassembly records its group.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        public AssemblyCollection AssemblyCollection => new AssemblyCollection(database);
        public SubassemblyCollection SubassemblyCollection => new SubassemblyCollection(database);
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public enum AssemblyType { kGenericLeft, kGenericRight, kMedLeft, kMedRight, kOneLaneLeft, kOneLaneRight }

    /// <summary>The drawing's assemblies.</summary>
    public class AssemblyCollection : IEnumerable<ObjectId>
    {
        private readonly Database database;
        internal AssemblyCollection(Database database) { this.database = database; }

        /// <summary>Makes an empty assembly at the location, in model space.</summary>
        public ObjectId Add(string name, AssemblyType type, Point3d location) =>
            database.ModelSpace.AppendEntity(new Assembly { Name = name, Type = type, Location = location });

        public IEnumerator<ObjectId> GetEnumerator() => database.Objects.OfType<Assembly>().Select(a => a.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>An assembly: its groups of subassemblies, each group hooked where the assembly's subassemblies are added.</summary>
    public class Assembly : Entity
    {
        public override string Name { get; set; }
        public AssemblyType Type { get; set; }
        public Point3d Location { get; set; }
        public bool IsUsed { get; set; }
        public List<AssemblyGroup> Groups { get; } = new List<AssemblyGroup>();
        public List<OffsetAssembly> OffsetAssemblies { get; } = new List<OffsetAssembly>();
        public void RecordGraphicsModified(bool setModified) { }

        /// <summary>Starts a new group with the subassembly.</summary>
        public AssemblyGroup AddSubassembly(ObjectId subassemblyId)
        {
            var group = new AssemblyGroup { Name = "Group - (" + (Groups.Count + 1) + ")" };
            Groups.Add(group);
            Attach(group, subassemblyId);
            return group;
        }

        /// <summary>Adds the subassembly to the group of the subassembly that owns the hook point, its origin moved there.</summary>
        public void AddSubassembly(ObjectId subassemblyId, Point hookPoint)
        {
            AssemblyGroup group = Groups.FirstOrDefault(g => g.Subassemblies.Any(id => ((Subassembly)id.Object).Points.Contains(hookPoint)))
                ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: the hook point is on no subassembly of the assembly");
            Attach(group, subassemblyId);
            ((Subassembly)subassemblyId.Object).Origin = hookPoint.Location;
        }

        private void Attach(AssemblyGroup group, ObjectId subassemblyId)
        {
            group.Subassemblies.Add(subassemblyId);
            ((Subassembly)subassemblyId.Object).ParentAssemblyId = ObjectId;
        }
    }

    public class AssemblyGroup
    {
        internal readonly List<ObjectId> Subassemblies = new List<ObjectId>();
        public string Name { get; set; }
        public ObjectIdCollection GetSubassemblyIds() => new ObjectIdCollection(Subassemblies.ToArray());
    }

    /// <summary>An assembly placed at an offset from its main assembly, with its own groups.</summary>
    public class OffsetAssembly
    {
        public string Name { get; set; }
        public Vector3d Offset { get; set; }
        public ObjectId AssemblyId { get; set; }
        public List<AssemblyGroup> Groups { get; } = new List<AssemblyGroup>();
    }

    /// <summary>The drawing's subassemblies.</summary>
    public class SubassemblyCollection : IEnumerable<ObjectId>
    {
        private readonly Database database;
        internal SubassemblyCollection(Database database) { this.database = database; }
        private IEnumerable<Subassembly> All => database.Objects.OfType<Subassembly>();
        public ObjectIdCollection GetSubassemblyIdsByName(string name) => new ObjectIdCollection(All.Where(s => s.Name == name).Select(s => s.ObjectId).ToArray());

        /// <summary>Makes a subassembly of a stock class at the location; it has no points or parameters until they are set.</summary>
        public ObjectId ImportStockSubassembly(string subassemblyName, string macroName, Point3d location) =>
            database.ModelSpace.AppendEntity(new Subassembly { Name = subassemblyName, MacroName = macroName, Origin = location });

        /// <summary>Makes a subassembly of a catalogue item (its tool catalogue file and item id) at the location, with the
        /// parameters that the item lists: each element's name, data type, display name, description and default value.</summary>
        public ObjectId ImportSubassembly(string subassemblyName, string catalogFile, string itemId, Point3d location)
        {
            var sub = new Subassembly { Name = subassemblyName, MacroName = itemId, Origin = location };
            XElement tool = XDocument.Load(catalogFile).Descendants("Tool").FirstOrDefault(t => t.Descendants("ItemID").Any(i => ((string)i.Attribute("idValue")).Trim('{', '}') == itemId))
                ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.InvalidInput, "eInvalidInput: no item " + itemId + " in " + catalogFile);
            foreach (XElement p in tool.Element("Params")?.Elements() ?? Enumerable.Empty<XElement>())
            {
                string type = ((string)p.Attribute("DataType") ?? "").ToLowerInvariant(), name = p.Name.LocalName, text = p.Nodes().OfType<XText>().FirstOrDefault()?.Value.Trim() ?? "";
                IParam param;
                if (type.Contains("double"))
                {
                    ParamDouble value = sub.ParamsDouble.Add(name, double.Parse(text, CultureInfo.InvariantCulture));
                    value.TypeInfo = Enum.TryParse((string)p.Attribute("TypeInfo"), out TypeInfoDouble info) ? info : TypeInfoDouble.Double;
                    param = value;
                }
                else if (type.Contains("long"))
                {
                    ParamLong value = sub.ParamsLong.Add(name, int.Parse(text, CultureInfo.InvariantCulture));
                    foreach (XElement item in p.Elements("Enum").Elements())
                        value.AddEnumData(item.Name.LocalName, (string)item.Attribute("DisplayName"), int.Parse(item.Value, CultureInfo.InvariantCulture));
                    param = value;
                }
                else if (type.Contains("bo"))
                    param = sub.ParamsBool.Add(name, bool.Parse(text));
                else
                    param = sub.ParamsString.Add(name, text);
                param.DisplayName = (string)p.Attribute("DisplayName") ?? name;
                param.Description = (string)p.Attribute("Description");
            }
            return database.ModelSpace.AppendEntity(sub);
        }

        public IEnumerator<ObjectId> GetEnumerator() => All.Select(s => s.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class Subassembly
    {
        internal ObjectId ParentAssemblyId { get; set; }
        public string MacroName { get; set; }
        public Point3d Origin { get; set; }
        public bool HasSide { get; set; } = true;
        public bool HasParentAssembly => !ParentAssemblyId.IsNull;
        public bool IsWriteEnabled => true;
        public List<Point> Points { get; } = new List<Point>();
        public List<Link> Links { get; } = new List<Link>();
        public List<Shape> Shapes { get; } = new List<Shape>();
        public ParamCollection<ParamBool, bool> ParamsBool { get; } = new ParamCollection<ParamBool, bool>();
        public ParamCollection<ParamDouble, double> ParamsDouble { get; } = new ParamCollection<ParamDouble, double>();
        public ParamCollection<ParamLong, int> ParamsLong { get; } = new ParamCollection<ParamLong, int>();
        public ParamCollection<ParamString, string> ParamsString { get; } = new ParamCollection<ParamString, string>();
        public void SetDatabaseDefaults(Database database) { }
        public void RecordGraphicsModified(bool setModified) { }
    }

    public enum SubassemblyLogicalNameType { Surface, Alignment, Profile, Offset, Elevation, OffsetPipe, ElevationPipe }

    public enum SubassemblyTargetToOption { Nearest, Lowest, Flattest, Largest }

    /// <summary>A target of a subassembly: its logical name, what it may target and the objects it targets.</summary>
    public class SubassemblyTargetInfo
    {
        public SubassemblyLogicalNameType TargetType { get; set; }
        public string DisplayName { get; set; }
        public string LogicalName { get; set; }
        public string SubassemblyName { get; set; }
        public string AssemblyGroupName { get; set; }
        public ObjectIdCollection TargetIds { get; set; } = new ObjectIdCollection();
        public SubassemblyTargetToOption TargetToOption { get; set; }
    }
}

namespace Autodesk.Civil.Runtime
{
    public enum ParamAccessType { Input, Output }
    public enum TypeInfoBool { Bool }
    public enum TypeInfoDouble { Double, Distance, Slope, Angle }
    public enum TypeInfoLong { Long, Enum }

    public interface IParam
    {
        string DisplayName { get; set; }
        string Description { get; set; }
        string Comment { get; set; }
        ushort DisplayOrder { get; }
        ParamAccessType Access { get; }
        bool IsReadOnly { get; }
        object Value { get; }
    }

    /// <summary>A parameter of a subassembly: its name (key) and value.</summary>
    public abstract class Param<T> : IParam
    {
        public string Key { get; internal set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string Comment { get; set; }
        public ushort DisplayOrder { get; internal set; }
        public ParamAccessType Access { get; set; }
        public bool IsReadOnly { get; set; }
        public T Value { get; set; }
        object IParam.Value => Value;
    }

    public class ParamBool : Param<bool> { public TypeInfoBool TypeInfo { get; set; } }
    public class ParamDouble : Param<double> { public TypeInfoDouble TypeInfo { get; set; } }
    public class ParamString : Param<string> { }

    public class ParamLong : Param<int>
    {
        internal readonly List<(string Name, string DisplayName, int Value)> EnumData = new List<(string, string, int)>();
        public TypeInfoLong TypeInfo { get; set; }
        public void AddEnumData(string name, string displayName, int value) { EnumData.Add((name, displayName, value)); TypeInfo = TypeInfoLong.Enum; }
    }

    /// <summary>A subassembly's parameters of one type, by key, in the order they were added.</summary>
    public class ParamCollection<TParam, TValue> : IEnumerable<TParam> where TParam : Param<TValue>, new()
    {
        private readonly List<TParam> items = new List<TParam>();
        public int Count => items.Count;
        public TParam this[string key] => items.FirstOrDefault(p => p.Key == key) ?? throw new ArgumentException("No parameter " + key);

        public TParam Add(string key, TValue value)
        {
            if (items.Any(p => p.Key == key))
                throw new ArgumentException("The parameter " + key + " already exists");
            var param = new TParam { Key = key, DisplayName = key, Value = value, DisplayOrder = (ushort)items.Count };
            items.Add(param);
            return param;
        }

        public IEnumerator<TParam> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
