// Stand-in for Dynamo for Civil 3D's property set nodes (Autodesk.AutoCAD.DynamoNodes): the
// wrappers of property set definitions with their property definitions, and of the property
// sets attached to objects with their properties.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using AecData = Autodesk.Aec.PropertyData.DatabaseServices;

namespace Autodesk.AutoCAD.DynamoNodes
{
    public class PropertySetDefinition : ObjectBase
    {
        internal PropertySetDefinition(AecData.PropertySetDefinition definition) : base(definition, false) { }
        private AecData.PropertySetDefinition Definition => (AecData.PropertySetDefinition)AcObject;
        public string Name => Definition.Name;

        public PropertyDefinition PropertyDefinitionByName(string name)
        {
            int at = Definition.Definitions.IndexOf(name);
            return at < 0 ? null : new PropertyDefinition(Definition.Definitions[at]);
        }

        public override string ToString() => "PropertySetDefinition(Name = " + Name + ")";
    }

    public class PropertyDefinition
    {
        internal PropertyDefinition(AecData.PropertyDefinition definition) { Internal = definition; }
        internal AecData.PropertyDefinition Internal { get; }
        public string Name => Internal.Name;
        public string Description => Internal.Description;
        public override string ToString() => "PropertyDefinition(Name = " + Name + ")";
    }

    public class PropertySet : ObjectBase
    {
        internal PropertySet(AecData.PropertySet set) : base(set, false) { }
        private AecData.PropertySet Set => (AecData.PropertySet)AcObject;
        public string Name => Set.PropertySetDefinitionName;

        public Property PropertyByName(string name)
        {
            AecData.PropertySetData data = Set.PropertySetData.FirstOrDefault(d => d.FieldBucketId == name);
            return data == null ? null : new Property(this, name);
        }

        public override string ToString() => "PropertySet(Name = " + Name + ")";
    }

    public class Property
    {
        internal Property(PropertySet set, string name) { PropertySet = set; Name = name; }
        public PropertySet PropertySet { get; }
        public string Name { get; }
        public object Value
        {
            get
            {
                var set = (AecData.PropertySet)PropertySet.InternalDBObject;
                return set.GetAt(set.PropertyNameToId(Name));
            }
        }
        public override string ToString() => "Property(Name = " + Name + ", Value = " + Value + ")";
    }
}
