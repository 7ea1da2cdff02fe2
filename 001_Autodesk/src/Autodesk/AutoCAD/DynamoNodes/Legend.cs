/*
 * Builds a drawing legend that pairs a short sample line with a text label for each layer,
 * linetype and linetype scale, and draws it into AutoCAD. A legend comes either from Auto, which
 * walks model space inside one DocumentContext transaction and keeps each distinct (layer,
 * linetype, scale) triple, or from ByItems, which takes a list of LegendItem values from the
 * caller. ToAutoCAD then lays out a title and one row per item, going downward from a given point,
 * and creates a line and an MText for each row in the target block. Both factories replace a blank
 * title with "Legend".
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Geometry;
using Autodesk.DesignScript.Runtime;

using DynamoServices;
using Autodesk.Consulting;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.DynamoNodes.Temp;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [RegisterForTrace]
    public class Legend
    {
        #region PRIVATE FIELDS
        string _title;

        private string Title
        {
            get => _title;
        }

        private IList<LegendItem> _legendItems = new List<LegendItem>();

        public IList<LegendItem> Items
        {
            get
            {
                return _legendItems;
            }

            private set
            {
                _legendItems = value;
            }
        }
        #endregion

        #region CONSTRUCTOR
        internal Legend(
             string title)
        {
            _title = title;
        }
        #endregion

        #region PUBLIC CONSTRUCTOR METHODS
        public static Legend Auto([DefaultArgument("\"Legend\"")] string title)
        {
            // A null, empty or whitespace-only title becomes "Legend".
            if (string.IsNullOrEmpty(title) || string.IsNullOrWhiteSpace(title))
            {
                title = "Legend";
            }

            var legend = new Legend(title);
            IList<Tuple<string, string, double>> legendItems = new List<Tuple<string, string, double>>();

            using (var documentContext = new DocumentContext(Document.Current.AcDocument))
            {
                Database database = Document.Current.AcDocument.Database;
                BlockTable blockTable = documentContext.Transaction.GetObject(database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord modelSpace = documentContext.Transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

                foreach (ObjectId id in modelSpace)
                {
                    var dbObj = documentContext.Transaction.GetObject(id, OpenMode.ForRead);

                    // If an object in model space is not an Entity, the cast leaves entity null
                    // and reading its Layer throws. The empty catch then skips that object, and it
                    // also skips any other object whose properties fail to read.
                    try
                    {
                        Entity entity = dbObj as Entity;
                        string layer = entity.Layer;
                        string linetypeName = entity.Linetype;
                        // If the entity gives no linetype name, the name is taken from its
                        // LinetypeId record. If that record cannot be read as a
                        // LinetypeTableRecord, the linetype stays null.
                        if (linetypeName == null)
                        {
                            LinetypeTableRecord linetypeRecord = documentContext.Transaction.GetObject(entity.LinetypeId, OpenMode.ForRead) as LinetypeTableRecord;
                            if (linetypeRecord != null)
                            {
                                linetypeName = linetypeRecord.Name;
                            }
                        }
                        double linetypeScale = entity.LinetypeScale;
                        Tuple<string, string, double> legendItem = new Tuple<string, string, double>(layer, linetypeName, linetypeScale);
                        // Tuple compares its items by value, so duplicates collapse. For example,
                        // two entities on "Walls" with "DASHED" at scale 1.0 give one item, while
                        // a third one on "Walls" at scale 2.0 adds a second item.
                        if (!legendItems.Contains(legendItem))
                        {
                            legendItems.Add(legendItem);
                        }

                    }
                    catch
                    {
                    }
                }

                foreach (Tuple<string, string, double> tuple in legendItems)
                {
                    // The label text is set to the layer name, so each row in the drawn legend is
                    // labelled by its layer.
                    legend._legendItems.Add(
                        new LegendItem(tuple.Item1,
                                       tuple.Item1, // text equals layer
                                       tuple.Item2,
                                       tuple.Item3));
                }
            }

            // Order legend items by layer name
            legend._legendItems = legend._legendItems.OrderBy(x => x.Layer).ToList();

            return legend;
        }

        public static Legend ByItems([DefaultArgument("\"Legend\"")] string title, IList<LegendItem> items)
        {
            if (string.IsNullOrEmpty(title) || string.IsNullOrWhiteSpace(title))
            {
                title = "Legend";
            }

            var legend = new Legend(title);
            // The list passed in is stored as the legend's own list and is not copied, so later
            // changes the caller makes to that list show up in the legend.
            legend.Items = items;
            return legend;
        }
        #endregion

        #region PUBLIC INSTANCE METHODS

        /// <summary>
        /// Layout example with point (0,0), spacing 2, sampleLength 4 and textHeight 1. The title
        /// goes at (0,0). The first sample line runs from (0,-4) to (4,-4) and its label sits at
        /// (6,-3.5). The next row starts at y = -6. The method returns true whenever it gets
        /// through without an exception.
        /// </summary>
        public bool ToAutoCAD(Point point,
                              [DefaultArgument("\"Dynamo Legend\"")] string layer,
                              [DefaultArgument("1")] double textHeight,
                              [DefaultArgument("4")] double sampleLength,
                              [DefaultArgument("2")] double spacing,
                              [DefaultArgument("null")] Block block)
        {
            // A null block means the legend is drawn into model space.
            if (block == null)
            {
                block = Document.Current.ModelSpace;
            }

            using (var documentContext = new DocumentContext(Document.Current.AcDocument))
            {
                // The legend layer is made sure to exist before the title and labels are placed on
                // it.
                AutoCADUtility.EnsureLayer(documentContext, Consulting.Utilities.GetLayer(layer));

                Database database = Document.Current.AcDocument.Database;
                BlockTable blockTable = documentContext.Transaction.GetObject(database.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord modelSpace = documentContext.Transaction.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;


                // Create title MText
                Temp.MText title = Temp.MText.ByPointTextRotation(point, Title, layer, textHeight, 0, block);
                point = point.Add(Vector.ByCoordinates(0, -2 * spacing, 0));

                // Create legend items
                foreach (LegendItem item in Items)
                {
                    Autodesk.DesignScript.Geometry.Line line = Autodesk.DesignScript.Geometry.Line.ByStartPointEndPoint(point, point.Add(Vector.ByCoordinates(sampleLength, 0, 0)));

                    // The sample line goes on the item's own layer, so it shows that layer's
                    // appearance. The title and labels use the legend layer instead.
                    Autodesk.AutoCAD.DynamoNodes.Line geometry = Autodesk.AutoCAD.DynamoNodes.Line.ByGeometry(line, item.Layer, block);

                    Entity entity = geometry.InternalDBObject as Entity;
                    // The entity is upgraded to write so its linetype settings can be changed,
                    // then downgraded back to read afterward. A null linetype leaves the line's
                    // current linetype unchanged.
                    entity.UpgradeOpen();
                    entity.LinetypeScale = item.LinetypeScale;
                    if (item.Linetype != null)
                    {
                        entity.Linetype = item.Linetype;
                    }
                    entity.DowngradeOpen();

                    // The label starts one spacing to the right of the sample line's end and is
                    // raised by half the text height relative to the line.
                    Temp.MText mText = Temp.MText.ByPointTextRotation(point.Add(Vector.ByCoordinates(sampleLength + spacing, textHeight / 2, 0)), item.Text, layer, textHeight, 0, block);

                    // Each row after the first sits one spacing lower; the gap between the title
                    // and the first row is two spacings.
                    point = point.Add(Vector.ByCoordinates(0, -spacing, 0));
                }
            }

            return true;
        }
        #endregion

        public override string ToString()
        {
            return $"Legend(Items={Items.Count})";
        }
    }
}
