/*
 * Wraps an AutoCAD database table as a Dynamo node. It reads the table's size, style, position and
 * typed cell contents, wraps an existing table or builds one from nested lists, and edits style,
 * cell values, colors, borders, row heights, column widths and row or column counts. All access
 * goes through Internal, which casts the wrapped AcObject to a database Table. Editing methods
 * open a DocumentContext on the current document, upgrade the table for write, make the change,
 * downgrade it, and log rather than rethrow exceptions raised inside that block. They return the
 * same wrapper, so calls can be chained.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DynamoNodes.GeometryConversion;
using Autodesk.AutoCAD.DynamoApp.Services;
using Autodesk.DesignScript.Runtime;
using DynamoServices;
using DSCore;
using Color = DSCore.Color;
using Autodesk.Consulting;

namespace Autodesk.AutoCAD.DynamoNodes
{
    [RegisterForTrace]
    public class Table : Object
    {
        #region Public Properties
        /// <summary>
        /// Rows and Columns are read from the wrapped table on every call, so they reflect inserts
        /// and deletes made by the methods below, whose index checks compare against them.
        /// </summary>
        public int Rows { get { return Internal.Rows.Count; } }
        public int Columns { get { return Internal.Columns.Count; } }
        /// <summary>
        /// Width and Height are taken from the wrapped table at the moment they are read; nothing
        /// is cached in this wrapper.
        /// </summary>
        public double Width { get { return Internal.Width; } }
        public double Height { get { return Internal.Height; } }
        public bool BreakEnabled { get { return Internal.BreakEnabled; } }
        public string Style { get { return Internal.TableStyleName; } }

        public DesignScript.Geometry.Point Position
        {
            get
            {
                // The table's insertion point is an AutoCAD Point3d and is converted to a Dynamo
                // point on each read.
                return AutoCADToDynamo.ToPoint(Internal.Position);
            }
        }
        /// <summary>
        /// Builds one list per table row by converting each cell's text according to its declared
        /// data type, so numbers and dates come back typed rather than as strings.
        /// </summary>
        public List<List<object>> Data
        {
            get
            {
                List<List<object>> dataCollection = new List<List<object>>();
                for (int i = 0; i < Rows; i++)
                {
                    List<object> rowData = new List<object>();
                    for (int j = 0; j < Columns; j++)
                    {
                        Autodesk.AutoCAD.DatabaseServices.Cell cell = Internal.Cells[i, j];
                        // Cells with no data type add nothing, so a row list can be shorter than
                        // Columns and later values shift left; with 3 columns and an untyped
                        // middle cell, the row holds 2 items.
                        if (cell.DataType.HasValue)
                        {
                            Autodesk.AutoCAD.DatabaseServices.DataTypeParameter cellDataType = cell.DataType.Value;
                            string textString = cell.TextString;
                            if (cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Long)
                            {
                                rowData.Add(Convert.ToInt64(textString));
                            }
                            else if (cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Double)
                            {
                                rowData.Add(Convert.ToDouble(textString));
                            }
                            else if (cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Date)
                            {
                                rowData.Add(Convert.ToDateTime(textString));
                            }
                            else if (cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.ObjectId)
                            {
                                // For object cells the cell Value, not its text, is turned into a
                                // 64-bit integer, wrapped as an ObjectId, and its handle string is
                                // passed to SelectionByQuery to get the matching wrapper object.
                                rowData.Add(SelectionByQuery.GetObjectByObjectHandle(new ObjectId(new IntPtr(Convert.ToInt64(cell.Value))).Handle.ToString()));
                            }
                            else if (cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.String || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Buffer || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.General || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Point || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Point3d || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.ResultBuffer || cellDataType.DataType == Autodesk.AutoCAD.DatabaseServices.DataType.Unknown)
                            {
                                // These types are returned as their raw text string; a data type
                                // not named in any branch adds nothing for that cell.
                                rowData.Add(textString);
                            }
                        }
                    }
                    // Every row is added even when empty, so the outer list always has exactly
                    // Rows entries.
                    dataCollection.Add(rowData);
                }
                return dataCollection;
            }
        }
        #endregion

        #region Internal Properties
        /// <summary>
        /// Uses an "as" cast, so it yields null when the wrapped object is not a database Table;
        /// the members above would then fail on first access.
        /// </summary>
        internal Autodesk.AutoCAD.DatabaseServices.Table Internal
        {
            get { return this.AcObject as Autodesk.AutoCAD.DatabaseServices.Table; }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// ByObject passes false for isDynamoOwned when wrapping a table that already exists in the
        /// drawing.
        /// </summary>
        internal Table(Autodesk.AutoCAD.DatabaseServices.Table table, bool isDynamoOwned) : base(table, isDynamoOwned) { }
        #endregion

        #region Static Constructors
        /// <summary>
        /// Returns null rather than throwing when the given object's database object is not a
        /// table, so callers must check the result.
        /// </summary>
        public static Table ByObject(Object obj)
        {
            if (obj.InternalDBObject is Autodesk.AutoCAD.DatabaseServices.Table)
            {
                return new Table(obj.InternalDBObject as Autodesk.AutoCAD.DatabaseServices.Table, false);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Construct a table from a list of list of data. The left upper corner is starting point.\n
        /// Data in Row is packaged together to build a table.
        /// </summary>
        /// <param name="point">Table's left upper corner's position point</param>
        /// <param name="data">Table's content data</param>
        /// <param name="rowHeight">Uniform row height</param>
        /// <param name="columnWidth">Uniform column width</param>
        /// <param name="textHeight">Text height</param>
        /// <param name="cellAlignment">Cell's alignment</param>
        /// <param name="layer">layer this entity belongs to</param>
        /// <param name="block">Model/Paper space or user block to generate table</param>
        /// <returns>Table</returns>
        public static Table ByPointData(DesignScript.Geometry.Point point, List<List<object>> data, [DefaultArgument("0.05")]double rowHeight, [DefaultArgument("0.25")]double columnWidth, [DefaultArgument("0.04")]double textHeight, [DefaultArgument("\"MiddleCenter\"")]string cellAlignment, [DefaultArgument("\"0\"")]string layer, [DefaultArgument("null")]Block block)
        {
            // With no block given, the table goes into the current document's model space.
            if (block == null)
            {
                block = Document.Current.ModelSpace;
            }
            // The first delegate makes a new empty database table; the second sizes and fills tb
            // from data and returns true. The table's existing row and column counts are handled,
            // so it works whatever size tb already has.
            var table = CommonConstruct<Table, Autodesk.AutoCAD.DatabaseServices.Table>(
                layer, block,
                ctx => {
                    // GenerateLayout is run on the empty table before any rows or columns exist;
                    // the fill delegate calls it again after the content is written.
                    Autodesk.AutoCAD.DatabaseServices.Table tb = new Autodesk.AutoCAD.DatabaseServices.Table();
                    tb.GenerateLayout();
                    return tb;
                },
                (ctx, tb, existing) => {
                    // Runs before tb.Layer is assigned further down, so the layer work it does
                    // comes first.
                    AutoCADUtility.EnsureLayer(ctx, Consulting.Utilities.GetLayer(layer));

                    // Get block table
                    var bt = ctx.Transaction.GetObject(ctx.Database.BlockTableId, OpenMode.ForRead) as BlockTable;

                    // Construct
                    int newRows = data.Count;
                    // The column count is the longest row. For data rows of 3, 5 and 2 items it
                    // becomes 5, and the shorter rows leave their trailing cells without content.
                    int newColumns = 0;
                    for (int i = 0; i < newRows; i++)
                    {
                        List<object> row = data[i];
                        int thisRow = row.Count;
                        if (thisRow > newColumns)
                        {
                            newColumns = thisRow;
                        }
                    }

                    // Resizes tb to exactly newRows rows. rowHeight is used only when tb has no
                    // rows yet; otherwise added rows copy the height of the current last row. For
                    // example, 2 existing rows and 4 data rows insert 2 rows at index 2.
                    int oldRows = tb.Rows.Count;
                    if (newRows > tb.Rows.Count)
                    {
                        if (oldRows == 0)
                        {
                            tb.InsertRows(0, rowHeight, newRows);
                        }
                        else
                        {
                            tb.InsertRows(oldRows, tb.Rows[oldRows - 1].Height, newRows - oldRows);
                        }
                    }
                    else if (newRows < tb.Rows.Count)
                    {
                        // Surplus rows are removed from the end, starting at index newRows, so
                        // leading rows keep their formatting.
                        tb.DeleteRows(newRows, oldRows - newRows);
                    }
                    // Columns follow the same rule as rows: columnWidth applies only to an empty
                    // table, and added columns otherwise copy the last column's width.
                    int oldColumns = tb.Columns.Count;
                    if (newColumns > tb.Columns.Count)
                    {
                        if (oldColumns == 0)
                        {
                            tb.InsertColumns(0, columnWidth, newColumns);
                        }
                        else
                        {
                            tb.InsertColumns(oldColumns, tb.Columns[oldColumns - 1].Width, newColumns - oldColumns);
                        }
                    }
                    else if (newColumns < tb.Columns.Count)
                    {
                        tb.DeleteColumns(newColumns, oldColumns - newColumns);
                    }
                    // Position and layer are set after resizing. Position is the table's
                    // upper-left corner, as the summary states.
                    tb.Position = DynamoToAutoCAD.ToPoint3d(point);
                    tb.Layer = layer;
                    CellAlignment cell;
                    // The alignment name is parsed case-insensitively, so "topleft" gives TopLeft.
                    // A name that does not parse falls back to MiddleCenter.
                    if (!Enum.TryParse(cellAlignment, true, out cell)) cell = CellAlignment.MiddleCenter;
                    for (int i = 0; i < newRows; i++)
                    {
                        List<object> row = data[i];

                        // Loops to newColumns, not row.Count, so every cell of every row gets the
                        // text height, even padding cells beyond a short row.
                        for (int j = 0; j < newColumns; j++)
                        {
                            try
                            {
                                Autodesk.AutoCAD.DatabaseServices.Cell cell0 = tb.Cells[i, j];
                                cell0.TextHeight = textHeight;
                                if (j < row.Count)
                                {
                                    if (row[j] is Block)
                                    {
                                        // A Block value fills the cell with that block, found in
                                        // the block table by its Name. Text alignment is not
                                        // applied to such cells.
                                        cell0.BlockTableRecordId = bt[(row[j] as Block).Name];
                                    }
                                    else
                                    {
                                        // Any other value is stored as its Convert.ToString text,
                                        // so numbers and dates become plain strings here, unlike
                                        // SetValueByRowColumn.
                                        cell0.TextString = Convert.ToString(row[j]);
                                        cell0.Alignment = cell;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure in one cell is logged and the loops move on to the
                                // next cell, so one bad value does not stop the table from being
                                // built.
                                Autodesk.Consulting.Log.Instance.Exception(ex, null);
                            }
                        }
                    }
                    // Auto update size
                    tb.GenerateLayout();
                    // Returning true is what this delegate gives back to CommonConstruct after the
                    // final GenerateLayout has recomputed the table size.
                    return true;
                }
                );
            return table;
        }

        #endregion

        #region Public methods
        /// <summary>
        /// Change table's style. If style name is empty or input is invalid, do nothing.
        /// </summary>
        /// <param name="style">Style name</param>
        /// <returns>Table</returns>
        public Table SetStyle(string style)
        {
            // Null, empty or whitespace-only names return the wrapper at once, without opening a
            // document context.
            if (String.IsNullOrEmpty(style) || String.IsNullOrWhiteSpace(style))
            {
                return this;
            }
            else
            {
                using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
                {
                    try
                    {
                        Internal.UpgradeOpen();
                        // Styles are looked up in the database's table-style dictionary; a name
                        // not found there leaves the current style unchanged, with no error.
                        DBDictionary styles = ctx.Transaction.GetObject(ctx.Database.TableStyleDictionaryId, OpenMode.ForRead) as DBDictionary;
                        if (styles.Contains(style))
                        {
                            Internal.TableStyle = styles.GetAt(style);
                        }
                        Internal.DowngradeOpen();
                    }
                    catch (Exception ex)
                    {
                        Autodesk.Consulting.Log.Instance.Exception(ex, null);
                    }
                }
                return this;
            }
        }
        /// <summary>
        /// Set value of a cell with row and column indices. Number or text is acceptable.
        /// </summary>
        /// <param name="row">Index of row</param>
        /// <param name="column">Index of column</param>
        /// <param name="value">Value input</param>
        /// <returns></returns>
        public Table SetValueByRowColumn(int row, int column, object value)
        {
            // Only indices at or beyond the current counts are rejected here, and those are logged
            // and thrown. Failures inside the context below are only logged.
            if (row >= Rows || column >= Columns)
            {
                string errMsg = String.Format("One of the indices is out of bound: {0}, {1}", row, column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                var bt = ctx.Transaction.GetObject(ctx.Database.BlockTableId, OpenMode.ForRead) as BlockTable;
                try
                {
                    Internal.UpgradeOpen();
                    if (value is Block)
                    {
                        // A Block value places that block in the cell, looked up by Name in the
                        // block table opened just above.
                        Internal.Cells[row, column].BlockTableRecordId = bt[(value as Block).Name];
                    }
                    else
                    {
                        // Other values go through SetValue with PreserveMtextFormat. Unlike
                        // ByPointData, they are not converted to a string first.
                        Internal.Cells[row, column].SetValue(value, ParseOption.PreserveMtextFormat);
                    }
                    Internal.DowngradeOpen();

                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        /// <summary>
        /// Change specific row's height or overall height with input.\n
        /// Height related to settings in dimension, text or style etc.\n
        /// If input value is not positive, will set to minimum.\n
        /// If row is -1, all rows are changed.
        /// </summary>
        /// <param name="row">Row index</param>
        /// <param name="height">Value of input height</param>
        /// <returns>Table</returns>
        public Table SetRowHeight(int row = -1, double height = 0.0)
        {
            // An index of -1 selects every row, so only indices at or beyond Rows are refused
            // here.
            if (row >= Rows)
            {
                string errMsg = String.Format("Index is out of bound: {0}", row);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();

                    // Any index other than -1 changes just that row.
                    if (row != -1)
                    {
                        if (height > 0)
                        {
                            Internal.Rows[row].Height = height;
                        }
                        else
                        {
                            // A non-positive height uses row 0's MinimumHeight, even when a
                            // different row is being set.
                            Internal.Rows[row].Height = Internal.Rows[0].MinimumHeight;
                        }
                    }
                    else
                    {
                        if (height > 0)
                        {
                            // For -1 the table-wide SetRowHeight applies one height to all rows. A
                            // non-positive value again uses row 0's minimum.
                            Internal.SetRowHeight(height);
                        }
                        else
                        {
                            Internal.SetRowHeight(Internal.Rows[0].MinimumHeight);

                        }
                    }

                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }

            return this;
        }
        /// <summary>
        /// Change specific column's width or overall width with input.\n
        /// Width related to settings in dimension, text or style etc.\n
        /// If input value is not positive, will set to minimum.\n
        /// If column is -1, all columns are changed.
        /// </summary>
        /// <param name="column">Column index</param>
        /// <param name="width">Value of input width</param>
        /// <returns>Table</returns>
        public Table SetColumnWidth(int column = -1, double width = 0.0)
        {
            // This mirrors SetRowHeight for columns: -1 selects all columns, and a non-positive
            // width falls back to column 0's MinimumWidth.
            if (column >= Columns)
            {
                string errMsg = String.Format("Index is out of bound: {0}", column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();

                    if (column != -1)
                    {
                        if (width > 0)
                        {
                            Internal.Columns[column].Width = width;
                        }
                        else
                        {
                            // The fallback width comes from column 0, whichever column index was
                            // given.
                            Internal.Columns[column].Width = Internal.Columns[0].MinimumWidth;
                        }
                    }
                    else
                    {
                        if (width > 0)
                        {
                            Internal.SetColumnWidth(width);
                        }
                        else
                        {
                            Internal.SetColumnWidth(Internal.Columns[0].MinimumWidth);
                        }
                    }

                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }

            return this;
        }
        /// <summary>
        /// Change text color of the cell.
        /// </summary>
        /// <param name="row">Row index</param>
        /// <param name="column">Column index</param>
        /// <param name="color">Color of text</param>
        /// <returns>Table</returns>
        public Table SetContentColorByRowColumn(int row, int column, Color color)
        {
            // Only indices at or beyond the counts are checked; the color conversion and
            // assignment run under the logging catch below.
            if (row >= Rows || column >= Columns)
            {
                string errMsg = String.Format("One of the indices is out of bound: {0}, {1}", row, column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();
                    // The Dynamo color is converted by D2AColor and set as the cell's content
                    // color, which is the color of its text.
                    Internal.Cells[row, column].ContentColor = Consulting.Utilities.D2AColor(color);
                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        /// <summary>
        /// Change background color of the cell.
        /// </summary>
        /// <param name="row">Row index</param>
        /// <param name="column">Column index</param>
        /// <param name="color">Input color</param>
        /// <returns></returns>
        public Table SetBackgroundColorByRowColumn(int row, int column, Color color)
        {
            // This follows the same checks and write sequence as SetContentColorByRowColumn, but
            // sets the cell's background color.
            if (row >= Rows || column >= Columns)
            {
                string errMsg = String.Format("One of the indices is out of bound: {0}, {1}", row, column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();
                    // The color converted by D2AColor fills the cell background.
                    Internal.Cells[row, column].BackgroundColor = Consulting.Utilities.D2AColor(color);
                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        /// <summary>
        /// Change cell border's linestyle by row and column.\n
        /// Borders are top, bottom, left, right, each can be modified independently.
        /// </summary>
        /// <param name="row">Row index</param>
        /// <param name="column">Column index</param>
        /// <param name="border">{"Horizontal", "Vertical", "All", "Top", "Bottom", "Left", "Right"}</param>
        /// <param name="color">Border line color</param>
        /// <param name="visible">Visibility</param>
        /// <param name="lineSpacing">Spacing distance between 2 lines in case of double lines. Value <0 means no change. For DoubleLine only.</param>
        /// <param name="margin">Margin between lines. Value <0 means no change. For DoubleLine only.</param>
        /// <param name="lineWeight">{"ByLayer", "ByBlock", "LineWeight000",..."LineWeight211"}</param>
        /// <param name="lineStyle">{"Single", "DoubleLine"}</param>
        /// <param name="linetype">{"ByLayer", "ByBlock", "Solid"} or other customized linetype.</param>
        /// <returns>Table</returns>
        public Table SetBorderByRowColumn(int row, int column, string border = "All", [DefaultArgument("null")] Color color = null, bool visible = true, double lineSpacing = -1, double margin = -1, string lineWeight = "ByBlock", string lineStyle = "Single", string linetype = "")
        {
            // Leaf names (Top, Bottom, Left, Right) pick one border. Composite names recurse, so
            // "All" ends in four leaf calls: Top, Bottom, Left and Right. Names are matched
            // case-sensitively, and an unknown name changes nothing.
            if (row >= Rows || column >= Columns)
            {
                String errMsg = String.Format("One of the indices is out of bound: {0}, {1}", row, column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                // The linetype is resolved once, before the border is chosen. A name not in the
                // linetype table leaves loty as Null, and the border's linetype is then not
                // touched.
                LinetypeTable lt = ctx.Transaction.GetObject(ctx.Database.LinetypeTableId, OpenMode.ForRead) as LinetypeTable;
                ObjectId loty = ObjectId.Null;
                if (lt.Has(linetype))
                {
                    loty = lt[linetype];
                }
                try
                {
                    Internal.UpgradeOpen();
                    CellBorders borders = Internal.Cells[row, column].Borders;
                    CellBorder border0 = null;
                    // Each leaf name selects one CellBorder object, which the block after the
                    // chain edits.
                    if (border == "Bottom")
                    {
                        border0 = borders.Bottom;
                    }
                    else if (border == "Top")
                    {
                        border0 = borders.Top;
                    }
                    else if (border == "Left")
                    {
                        border0 = borders.Left;
                    }
                    else if (border == "Right")
                    {
                        border0 = borders.Right;
                    }
                    else if (border == "Horizontal")
                    {
                        // Composite branches call this method again for each side. border0 stays
                        // null in this call, so the edit block after the chain is skipped and only
                        // the nested calls change borders.
                        SetBorderByRowColumn(row, column, border = "Top", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);
                        SetBorderByRowColumn(row, column, border = "Bottom", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);
                    }
                    else if (border == "Vertical")
                    {
                        SetBorderByRowColumn(row, column, border = "Left", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);
                        SetBorderByRowColumn(row, column, border = "Right", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);

                    }
                    else if (border == "All")
                    {
                        // "All" expands to Horizontal and Vertical, which expand again. Each
                        // nested call repeats the bound check and opens its own document context.
                        SetBorderByRowColumn(row, column, border = "Horizontal", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);
                        SetBorderByRowColumn(row, column, border = "Vertical", color, visible, lineSpacing, margin, lineWeight, lineStyle, linetype);
                    }
                    // Optional settings keep their current values when left at their defaults: a
                    // null color, or a negative spacing or margin, is not applied.
                    if (border0 != null)
                    {
                        if (color != null)
                        {
                            border0.Color = Consulting.Utilities.D2AColor(color);
                        }
                        // Visibility is always written, so the default of true makes a border
                        // visible even when only other settings were meant to change.
                        border0.IsVisible = visible;
                        if (lineSpacing >= 0)
                        {
                            border0.DoubleLineSpacing = lineSpacing;
                        }
                        if (margin >= 0)
                        {
                            border0.Margin = margin;
                        }
                        LineWeight lw;
                        // Line weight and line style names are parsed case-insensitively; a name
                        // that does not parse gives ByBlock and Single.
                        if (!Enum.TryParse(lineWeight, true, out lw)) lw = LineWeight.ByBlock;
                        // Line weight and line style are always written, so leaving the defaults
                        // resets a border to ByBlock and Single.
                        border0.LineWeight = lw;
                        GridLineStyle ls;
                        if (!Enum.TryParse(lineStyle, true, out ls)) ls = GridLineStyle.Single;
                        border0.LineStyle = ls;
                        // Linetype is only assigned when the earlier lookup found the name.
                        if (loty != ObjectId.Null)
                        {
                            border0.Linetype = loty;
                        }

                    }

                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        /// <summary>
        /// Inserts amount columns of the given width at index column. The index must be below
        /// Columns, so an index equal to Columns is refused.
        /// </summary>
        public Table AddColumns(int column, double width, int amount = 1)
        {
            if (column >= Columns)
            {
                String errMsg = String.Format("Index is out of bound: {0}", column);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();
                    // Errors raised by InsertColumns, such as a bad amount or width, are logged by
                    // the catch and the wrapper is still returned.
                    Internal.InsertColumns(column, width, amount);
                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        /// <summary>
        /// Inserts amount rows of the given height at index row. The same bound rule as AddColumns
        /// applies, so the index must be below Rows.
        /// </summary>
        public Table AddRows(int row, double height, int amount = 1)
        {
            if (row >= Rows)
            {
                String errMsg = String.Format("Index is out of bound: {0}", row);
                Autodesk.Consulting.Log.Instance.Error(errMsg);
                throw new System.Exception(errMsg);
            }
            using (DocumentContext ctx = new DocumentContext(Document.Current.AcDocument))
            {
                try
                {
                    Internal.UpgradeOpen();
                    Internal.InsertRows(row, height, amount);
                    Internal.DowngradeOpen();
                }
                catch (Exception ex)
                {
                    Autodesk.Consulting.Log.Instance.Exception(ex, null);
                }
            }
            return this;
        }
        #endregion
        /// <summary>
        /// The format string has no placeholder, so the extra argument is ignored and the result is
        /// always the text "Table".
        /// </summary>
        public override string ToString()
        {
            return string.Format("Table", "");
        }
    }
}
