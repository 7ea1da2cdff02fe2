// The drawing file's Civil 3D styles (see Drawing.cs for the rest): "civilStyles" maps each style
// collection, by its path under the drawing's styles ("AlignmentStyles",
// "LabelStyles.AlignmentLabelStyles.CurveLabelStyles", ...), to the names of its styles; a Civil
// object's "style" names a style of its kind's collection ("AlignmentStyles" for an alignment).
// Both are saved back as they stand.
using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Newtonsoft.Json.Linq;
using CivilEntity = Autodesk.Civil.DatabaseServices.Entity;

namespace Host
{
    internal static class DrawingStyles
    {
        public static void Load(JObject file, Database db)
        {
            foreach (JProperty collection in ((JObject)file["civilStyles"] ?? new JObject()).Properties())
                foreach (string name in collection.Value.Values<string>())
                    Collection(db, collection.Name).Add(name);
        }

        /// <summary>Sets the style of an object of the drawing from its kind's collection.</summary>
        public static void SetStyle(CivilEntity entity, string style) => entity.StyleId = Collection(entity.Database, entity.GetType().Name + "Styles")[style];

        /// <summary>The collection at the path, followed from the styles root through properties and methods without arguments.</summary>
        private static StyleCollectionBase Collection(Database db, string path)
        {
            object at = CivilDocument.GetCivilDocument(db).Styles;
            foreach (string part in path.Split('.'))
                at = at.GetType().GetProperty(part)?.GetValue(at) ?? at.GetType().GetMethod(part, Type.EmptyTypes)?.Invoke(at, null)
                    ?? throw new InvalidDataException("No style collection " + path);
            return (StyleCollectionBase)at;
        }

        /// <summary>The collections that hold styles, with the names of their styles.</summary>
        public static JObject Save(Database db) => new JObject(db.Objects.OfType<StyleHolder>()
            .Select(h => (h.Path, Names: db.OwnedBy(h).OfType<StyleBase>().Select(s => s.Name).ToList())).Where(h => h.Names.Count > 0)
            .Select(h => new JProperty(h.Path.Substring("Styles.".Length), new JArray(h.Names))));
    }
}
