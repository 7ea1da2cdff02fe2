// Stand-in for Dynamo for Civil 3D's AutoCADUtility (Autodesk.AutoCAD.DynamoNodes): layers made
// on demand and the unit scale of a SAT file.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;

namespace Autodesk.AutoCAD.DynamoNodes
{
    public static class AutoCADUtility
    {
        /// <summary>Adds the layer to the context's drawing when it has none of that name.</summary>
        public static void EnsureLayer(DocumentContext context, string name)
        {
            var layers = (LayerTable)context.Transaction.GetObject(context.Database.LayerTableId, OpenMode.ForRead);
            if (!layers.Has(name))
            {
                var record = new LayerTableRecord { Name = name };
                layers.Add(record);
                context.Transaction.AddNewlyCreatedDBObject(record, true);
            }
        }

        /// <summary>The scale the SAT header gives (its third line begins with the size of a unit); 1 when it gives none.</summary>
        public static double GetConverionFactor(string satPath)
        {
            string line = File.ReadLines(satPath).Skip(2).FirstOrDefault() ?? "";
            string first = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault();
            return double.TryParse(first, NumberStyles.Float, CultureInfo.InvariantCulture, out double v) && v > 0 ? v : 1;
        }
    }
}
