// Stand-in for C1FlexGrid (C1.Win.C1FlexGrid): rows, columns, cell ranges, styles, events and enums of the grid.
// The cells live here; C1FlexGrid.cs shows them in a DataGridView.
using System;
using System.Collections.Generic;

namespace C1.Win.C1FlexGrid
{
	public enum AllowDraggingEnum { None, Columns, Rows, Both }
	public enum AllowResizingEnum { None, Columns, Rows, Both }
	public enum AllowSortingEnum { None, SingleColumn, MultiColumn }
	public enum FocusRectEnum { None, Light, Heavy, Solid, Inset, Raised }
	public enum SelectionModeEnum { Default, Cell, CellRange, Row, RowRange, Column, ColumnRange, ListBox }
	[Flags]
	public enum FileFlags { None = 0, IncludeFixedCells = 1, AsDisplayed = 2, VisibleOnly = 4, SelectedRowsOnly = 8, SaveMergedRanges = 16 }
	[Flags]
	public enum PrintGridFlags
	{
		None = 0, ActualSize = 1, FitToPageWidth = 2, FitToPage = 4, ShowPageSetupDialog = 8, ShowPreviewDialog = 16,
		ShowPrintDialog = 32, ExtendLastCol = 64
	}

	public delegate void RangeEventHandler(object sender, RangeEventArgs e);
	public delegate void RowColEventHandler(object sender, RowColEventArgs e);

	public partial class RangeEventArgs : EventArgs
	{
		public RangeEventArgs(CellRange oldRange, CellRange newRange) { OldRange = oldRange; NewRange = newRange; }
		public CellRange OldRange { get; private set; }
		public CellRange NewRange { get; private set; }
	}

	public partial class RowColEventArgs : EventArgs
	{
		public RowColEventArgs(int row, int col) { Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public bool Cancel { get; set; }
	}

	/// <summary>A block of cells from (r1, c1) to (r2, c2); -1 when nothing is selected.</summary>
	public partial struct CellRange
	{
		public int r1, c1, r2, c2;
		public CellRange(int row1, int col1, int row2, int col2) { r1 = row1; c1 = col1; r2 = row2; c2 = col2; }
		public int TopRow { get { return Math.Min(r1, r2); } }
		public int BottomRow { get { return Math.Max(r1, r2); } }
		public int LeftCol { get { return Math.Min(c1, c2); } }
		public int RightCol { get { return Math.Max(c1, c2); } }
	}

	/// <summary>Named cell styles; the stand-in keeps the style text the designer gives.</summary>
	public partial class CellStyleCollection
	{
		public CellStyleCollection() { }
		public CellStyleCollection(string definition) { Definition = definition; }
		public string Definition { get; set; }
	}

	public partial class Row
	{
		internal readonly C1FlexGrid Grid;
		internal readonly List<object> Cells = new List<object>();
		internal Row(C1FlexGrid grid) { Grid = grid; }
		public int Index { get { return Grid.Rows.IndexOf(this); } }
		public object this[int col]
		{
			get { return col < Cells.Count ? Cells[col] : null; }
			set
			{
				while (Cells.Count <= col) Cells.Add(null);
				Cells[col] = value;
				Grid.CellChanged(Index, col);
			}
		}
		/// <summary>
		/// Visible and Height are kept, but nothing that shows, prints or saves rows reads them,
		/// unlike C1FlexGrid, which hides a row whose Visible is false and sizes it by Height.
		/// </summary>
		public bool Visible { get; set; } = true;
		public int Height { get; set; } = -1;
	}

	public partial class Column
	{
		internal readonly C1FlexGrid Grid;
		private string _combolist, _caption;
		private int _width = -1;
		internal Column(C1FlexGrid grid) { Grid = grid; }
		public int Index { get { return Grid.Cols.IndexOf(this); } }
		public string Name { get; set; }
		public Type DataType { get; set; }
		public bool Visible { get; set; } = true;
		public bool AllowEditing { get; set; } = true;
		/// <summary>
		/// Format is kept but not applied to what the cells show, unlike C1FlexGrid, which formats
		/// cell values with it.
		/// </summary>
		public string Format { get; set; }
		public int Width { get { return _width; } set { _width = value; Grid.Rebuild(); } }
		/// <summary>Choices for the cell editor, split by '|'.</summary>
		public string ComboList { get { return _combolist; } set { _combolist = value; Grid.Rebuild(); } }
		/// <summary>The text of the column's first fixed row.</summary>
		public string Caption
		{
			get { return Grid.Rows.Fixed > 0 && Grid.Rows.Count > 0 ? Convert.ToString(Grid.Rows[0][Index]) : _caption; }
			set { _caption = value; if (Grid.Rows.Fixed > 0) Grid.Rows[0][Index] = value; else Grid.Rebuild(); }
		}
		internal string HeaderText { get { return Caption ?? Name ?? ""; } }
	}

	public partial class RowCollection : List<Row>
	{
		private readonly C1FlexGrid _grid;
		private int _fixed = 1;
		internal RowCollection(C1FlexGrid grid) { _grid = grid; }
		public new int Count
		{
			get { return base.Count; }
			set
			{
				while (base.Count < value) Add(new Row(_grid));
				if (base.Count > value) base.RemoveRange(value, base.Count - value);
				_grid.Rebuild();
			}
		}
		public int Fixed
		{
			get { return _fixed; }
			set { _fixed = value; Count = Math.Max(Count, value); }
		}
		public int DefaultSize { get; set; } = 17;
		public new void RemoveRange(int index, int count)
		{
			base.RemoveRange(index, Math.Min(count, base.Count - index));
			_grid.Rebuild();
		}
	}

	public partial class ColumnCollection : List<Column>
	{
		private readonly C1FlexGrid _grid;
		private int _fixed = 1;
		internal ColumnCollection(C1FlexGrid grid) { _grid = grid; }
		public new int Count
		{
			get { return base.Count; }
			set
			{
				while (base.Count < value) Add(new Column(_grid));
				if (base.Count > value) base.RemoveRange(value, base.Count - value);
				_grid.Rebuild();
			}
		}
		public int Fixed
		{
			get { return _fixed; }
			set { _fixed = value; _grid.Rebuild(); }
		}
		public int DefaultSize { get; set; } = 75;
		public Column this[string name] { get { return Find(c => c.Name == name); } }
	}
}
