// Stand-in for the table entity of Autodesk.AutoCAD.DatabaseServices: a grid of text cells with
// column widths, row heights, merged ranges, a style and an insertion point. Nothing is drawn.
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
        public string TextString { get; set; } = "";
        public string Style { get; set; }
        public CellAlignment Alignment { get; set; }
    }

    public class Column
    {
        public double Width { get; set; } = 10;
    }

    public class Row
    {
        public double Height { get; set; } = 3;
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

    public class Table : Entity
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
        public void MergeCells(CellRange range) => Merged.Add(range);
        public void GenerateLayout() { }
        public void RecomputeTableBlock(bool forceUpdate) { }
    }
}
