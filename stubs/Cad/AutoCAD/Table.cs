// Stand-in for the table entity of Autodesk.AutoCAD.DatabaseServices: a grid of text cells with
// column widths, row heights, merged ranges, a style and an insertion point. Nothing is drawn.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum CellAlignment { TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }

    public class TableStyle : DBObject
    {
        public string Name { get; set; }
    }

    public class Cell
    {
        private string text = "";

        /// <summary>The cell's text; a cell that held no value holds a string from then on.</summary>
        public string TextString { get => text; set { text = value; DataType = DataType ?? new DataTypeParameter(DatabaseServices.DataType.String, UnitType.Unitless); } }
        public string Style { get; set; }
        public CellAlignment Alignment { get; set; }
        public DataTypeParameter? DataType { get; set; }
        public ObjectId BlockTableRecordId { get; set; }
        public double TextHeight { get; set; } = 2.5;
        public Colors.Color ContentColor { get; set; }
        public Colors.Color BackgroundColor { get; set; }
        public CellBorders Borders { get; } = new CellBorders();

        private object value;

        /// <summary>The value set on the cell (an object's id as the number of its pointer), else its text.</summary>
        public object Value => value is ObjectId id ? id.OldIdPtr.ToInt64() : value ?? text;

        /// <summary>The value as the cell's text, its data type from the value's type.</summary>
        public void SetValue(object value, ParseOption nOption)
        {
            this.value = value;
            TextString = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) ?? "";
            DataType = new DataTypeParameter(value is long || value is int ? DatabaseServices.DataType.Long : value is double || value is float ? DatabaseServices.DataType.Double
                : value is DateTime ? DatabaseServices.DataType.Date : value is ObjectId ? DatabaseServices.DataType.ObjectId : DatabaseServices.DataType.String, UnitType.Unitless);
        }
    }

    public class Column
    {
        public double Width { get; set; } = 10;
        public double MinimumWidth { get; set; } = 10;
    }

    public class Row
    {
        public double Height { get; set; } = 3;
        public double MinimumHeight { get; set; } = 3;
    }

    public class CellRange
    {
        private CellRange(int topRow, int leftColumn, int bottomRow, int rightColumn)
        {
            TopRow = topRow; LeftColumn = leftColumn; BottomRow = bottomRow; RightColumn = rightColumn;
        }
        public int TopRow { get; }
        public int LeftColumn { get; }
        public int BottomRow { get; }
        public int RightColumn { get; }
        public static CellRange Create(Table table, int topRow, int leftColumn, int bottomRow, int rightColumn) => new CellRange(topRow, leftColumn, bottomRow, rightColumn);
    }

    public partial class Table : Entity
    {
        internal readonly List<CellRange> Merged = new List<CellRange>();
        internal Cell[,] Grid = new Cell[0, 0];

        public ObjectId TableStyle { get; set; }
        public Point3d Position { get; set; }
        public List<Column> Columns { get; } = new List<Column>();
        public List<Row> Rows { get; } = new List<Row>();
        public Cell this[int row, int column] => Grid[row, column];
        public Table Cells => this;
        public double Width => Columns.Sum(c => c.Width);
        public double Height => Rows.Sum(r => r.Height);

        /// <summary>Resizes the grid; the text already in it stays where it fits.</summary>
        public void SetSize(int rows, int columns)
        {
            var grid = new Cell[rows, columns];
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < columns; c++)
                    grid[r, c] = r < Grid.GetLength(0) && c < Grid.GetLength(1) ? Grid[r, c] : new Cell();
            Grid = grid;
            while (Rows.Count < rows) Rows.Add(new Row());
            while (Columns.Count < columns) Columns.Add(new Column());
            Rows.RemoveRange(rows, Rows.Count - rows);
            Columns.RemoveRange(columns, Columns.Count - columns);
        }

        public void SetRowHeight(double height) => Rows.ForEach(r => r.Height = height);
        public void SetColumnWidth(double width) => Columns.ForEach(c => c.Width = width);
        public bool BreakEnabled { get; set; }
        public string TableStyleName => (TableStyle.Object as TableStyle)?.Name;

        /// <summary>The grid with each cell taken from the old grid's cell the maps give (-1: a new cell).</summary>
        private void Reshape(int rows, int columns, Func<int, int> oldRow, Func<int, int> oldColumn)
        {
            var grid = new Cell[rows, columns];
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < columns; c++)
                    grid[r, c] = oldRow(r) >= 0 && oldColumn(c) >= 0 ? Grid[oldRow(r), oldColumn(c)] : new Cell();
            Grid = grid;
        }

        public void InsertRows(int row, double height, int rows)
        {
            Reshape(Rows.Count + rows, Columns.Count, r => r < row ? r : r < row + rows ? -1 : r - rows, c => c);
            Rows.InsertRange(row, Enumerable.Range(0, rows).Select(i => new Row { Height = height }));
        }

        public void InsertColumns(int col, double width, int columns)
        {
            Reshape(Rows.Count, Columns.Count + columns, r => r, c => c < col ? c : c < col + columns ? -1 : c - columns);
            Columns.InsertRange(col, Enumerable.Range(0, columns).Select(i => new Column { Width = width }));
        }

        public void DeleteRows(int row, int rows)
        {
            Reshape(Rows.Count - rows, Columns.Count, r => r < row ? r : r + rows, c => c);
            Rows.RemoveRange(row, rows);
        }

        public void DeleteColumns(int col, int columns)
        {
            Reshape(Rows.Count, Columns.Count - columns, r => r, c => c < col ? c : c + columns);
            Columns.RemoveRange(col, columns);
        }
        /// <summary>
        /// MergeCells here only records the range and leaves every cell's text and size as it was,
        /// unlike AutoCAD, where the range is shown and treated as one merged cell.
        /// </summary>
        public void MergeCells(CellRange range) => Merged.Add(range);
        /// <summary>
        /// GenerateLayout does nothing in this stub, unlike AutoCAD, where it recomputes the
        /// table's layout from its contents and style.
        /// </summary>
        public void GenerateLayout() { }
        /// <summary>
        /// RecomputeTableBlock does nothing here, and forceUpdate is ignored, unlike AutoCAD, where
        /// it regenerates the table's graphics.
        /// </summary>
        public void RecomputeTableBlock(bool forceUpdate) { }
    }
}
