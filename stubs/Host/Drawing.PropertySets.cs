// The drawing file's property sets (see Drawing.cs for the rest): "listDefinitions" (name -> item -> its
// description); "propertySets" (definition name -> its properties, each a name, of type Text, or
// {"name", "type": Integer, Real, Text, TrueOrFalse or List, "list": the list definition's name}) and
// "propertyValues" (the set attached to an object, named by its "object" name or its "handle": the set's
// name and its "values", property -> value).
using System.Globalization;
using System.Linq;
using Autodesk.Aec.DatabaseServices;
using Autodesk.Aec.PropertyData;
using Autodesk.Aec.PropertyData.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Newtonsoft.Json.Linq;
using CivilEntity = Autodesk.Civil.DatabaseServices.Entity;
using DataType = Autodesk.Aec.PropertyData.DataType;

namespace Host
{
    internal static class DrawingPropertySets
    {
        public static void Load(JObject file, Database db)
        {
            // Only a drawing that has them gets the dictionaries that hold them, so that the others keep their handles.
            DictionaryListDefinition lists = file["listDefinitions"] == null ? null : new DictionaryListDefinition(db);
            foreach (JProperty list in ((JObject)file["listDefinitions"] ?? new JObject()).Properties())
            {
                var definition = new ListDefinition { AlternateName = list.Name };
                lists.AddNewRecord(list.Name, definition);
                foreach (JProperty item in ((JObject)list.Value).Properties())
                    ((ListItem)definition.AddListItem(item.Name).GetObject(OpenMode.ForWrite)).Description = (string)item.Value;
            }
            if (file["propertySets"] == null)
                return;
            var definitions = new DictionaryPropertySetDefinitions(db);
            foreach (JProperty set in ((JObject)file["propertySets"]).Properties())
            {
                var definition = new PropertySetDefinition();
                foreach (JToken property in set.Value)
                    definition.Definitions.Add(property is JObject p
                        ? new PropertyDefinition { Name = (string)p["name"], DataType = (DataType)System.Enum.Parse(typeof(DataType), (string)p["type"] ?? "Text"),
                            ListDefinitionId = p["list"] == null ? ObjectId.Null : lists.GetAt((string)p["list"]) }
                        : new PropertyDefinition { Name = (string)property });
                definitions.AddNewRecord(set.Name, definition);
            }
            foreach (JObject v in file["propertyValues"] ?? new JArray())
            {
                DBObject owner = v["handle"] != null ? db.GetObjectId(false, new Handle(long.Parse((string)v["handle"], NumberStyles.HexNumber)), 0).GetObject(OpenMode.ForRead)
                    : db.Objects.OfType<CivilEntity>().First(e => e.Name == (string)v["object"]);
                ObjectId definitionId = definitions.GetAt((string)v["set"]);
                PropertyDataServices.AddPropertySet(owner, definitionId);
                var set = (PropertySet)PropertyDataServices.GetPropertySet(owner, definitionId).GetObject(OpenMode.ForRead);
                foreach (JProperty value in ((JObject)v["values"]).Properties())
                {
                    int id = set.PropertyNameToId(value.Name);
                    DataType type = set.PropertySetData.First(d => d.Id == id).DataType;
                    set.SetAt(id, type == DataType.Integer ? (int)value.Value : type == DataType.Real ? (double)value.Value : type == DataType.TrueOrFalse ? (bool)value.Value : (object)(string)value.Value);
                }
            }
        }
    }
}
