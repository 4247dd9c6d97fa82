// Stand-in for C1FlexGrid (C1.Win.C1FlexGrid): the grid members RENTALIX (017) calls on top of C1FlexGrid.cs: binding
// to a DataTable, owner-drawn cell text, edit validation, cell-range selection and copy, sorting by a column.
using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
	public enum DrawModeEnum { Normal, OwnerDraw }
	[Flags]
	public enum DrawCellFlags { Background = 1, Border = 2, Content = 4, All = 7 }
	[Flags]
	public enum SortFlags { None = 0, Ascending = 1, Descending = 2 }
	[Flags]
	public enum EditFlags { None = 0, AutoSearch = 1, CycleOnDoubleClick = 2, ExitOnLeftRightKeys = 4 }
	public enum KeyActionEnum { None, MoveDown, MoveAcross, MoveAcrossOut }
	public enum TextAlignEnum
	{
		LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom, RightTop, RightCenter, RightBottom,
		GeneralTop, GeneralCenter, GeneralBottom
	}

	public delegate void OwnerDrawCellEventHandler(object sender, OwnerDrawCellEventArgs e);
	public delegate void ValidateEditEventHandler(object sender, ValidateEditEventArgs e);

	/// <summary>Raised before a cell's text is shown; the handler may change Text.</summary>
	public class OwnerDrawCellEventArgs : EventArgs
	{
		public OwnerDrawCellEventArgs(int row, int col, string text) { Row = row; Col = col; Text = text; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public string Text { get; set; }
		public bool Handled { get; set; }
		public void DrawCell() { DrawCell(DrawCellFlags.All); }
		public void DrawCell(DrawCellFlags flags) { Handled = true; }
	}

	/// <summary>Raised before an edit is committed; Cancel keeps the editor open.</summary>
	public class ValidateEditEventArgs : EventArgs
	{
		public ValidateEditEventArgs(int row, int col) { Row = row; Col = col; }
		public int Row { get; private set; }
		public int Col { get; private set; }
		public bool Cancel { get; set; }
	}

	public partial struct CellRange
	{
		public bool IsValid { get { return r1 >= 0 && c1 >= 0 && r2 >= 0 && c2 >= 0; } }
	}

	public partial class Column
	{
		public TextAlignEnum TextAlign { get; set; } = TextAlignEnum.GeneralCenter;
	}

	public partial class C1FlexGrid
	{
		private bool _formatting;
		private object _datasource;
		private OwnerDrawCellEventHandler _ownerdraw;
		private ValidateEditEventHandler _validateedit;
		private EventHandler _selchange, _entercell, _doubleclick;

		public string StyleInfo { get; set; }
		public bool ShowSort { get; set; }
		public bool AutoClipboard { get; set; }
		public bool ShowCursor { get; set; }
		public DrawModeEnum DrawMode { get; set; }
		public EditFlags EditOptions { get; set; }
		public KeyActionEnum KeyActionTab { get; set; }

		/// <summary>A DataTable's columns and rows copied into the grid: the first fixed row holds the
		/// column names, the data columns follow the fixed ones.</summary>
		public object DataSource
		{
			get { return _datasource; }
			set
			{
				_datasource = value;
				HookFormatting();
				DataTable table = value as DataTable;
				if (table == null) return;
				_building = true;
				try
				{
					int fc = Cols.Fixed, fr = Rows.Fixed;
					Cols.Count = fc + table.Columns.Count;
					for (int c = 0; c < table.Columns.Count; c++)
					{
						Cols[fc + c].Name = table.Columns[c].ColumnName;
						Cols[fc + c].DataType = table.Columns[c].DataType;
					}
					Rows.Count = fr + table.Rows.Count;
					for (int c = 0; c < table.Columns.Count && fr > 0; c++)
						SetCell(Rows[0], fc + c, table.Columns[c].ColumnName);
					for (int r = 0; r < table.Rows.Count; r++)
					{
						object[] items = table.Rows[r].ItemArray;
						Row row = Rows[fr + r];
						for (int c = 0; c < items.Length; c++)
							SetCell(row, fc + c, items[c] is DBNull ? null : items[c]);
					}
				}
				finally { _building = false; }
				Rebuild();
			}
		}

		private static void SetCell(Row row, int col, object value)
		{
			while (row.Cells.Count <= col) row.Cells.Add(null);
			row.Cells[col] = value;
		}

		public object this[int row, int col]
		{
			get { return Rows[row][col]; }
			set { Rows[row][col] = value; }
		}

		public int Col
		{
			get { return Selection.c1; }
			set { if (value < 0) _view.ClearSelection(); else Select(Row, value); }
		}

		public CellRange GetCellRange(int row1, int col1, int row2, int col2)
		{
			return new CellRange(row1, col1, row2, col2);
		}

		/// <summary>Selects every cell of the range (in grid rows and columns).</summary>
		public void Select(CellRange range)
		{
			_view.ClearSelection();
			for (int r = Math.Max(range.TopRow - Rows.Fixed, 0); r <= range.BottomRow - Rows.Fixed && r < _view.RowCount; r++)
				for (int c = Math.Max(range.LeftCol, 0); c <= range.RightCol && c < _view.ColumnCount; c++)
					_view[c, r].Selected = true;
		}

		/// <summary>The selected cells as text: tabs between columns, a line break after each row.</summary>
		public string Clip
		{
			get
			{
				CellRange s = Selection;
				StringBuilder b = new StringBuilder();
				for (int r = s.TopRow; r >= 0 && r <= s.BottomRow; r++)
				{
					for (int c = s.LeftCol; c <= s.RightCol; c++)
					{
						if (c > s.LeftCol) b.Append('\t');
						b.Append(Convert.ToString(Rows[r][c]));
					}
					b.Append("\r\n");
				}
				return b.ToString();
			}
		}

		/// <summary>Widens each column to its header and the text of its first rows.</summary>
		public void AutoSizeCols()
		{
			for (int c = 0; c < Cols.Count; c++)
			{
				int w = 20;
				for (int r = 0; r < Rows.Count && r < 200; r++)
				{
					string s = Convert.ToString(Rows[r][c]);
					foreach (string line in s.Split('\n'))
						w = Math.Max(w, TextRenderer.MeasureText(line, Font).Width + 10);
				}
				Cols[c].Width = w;
			}
		}

		/// <summary>Sorts the rows below the fixed ones by the values of one column.</summary>
		public void Sort(SortFlags flags, int col)
		{
			Sort(new ColumnComparer(col, (flags & SortFlags.Descending) != 0));
		}

		private class ColumnComparer : IComparer
		{
			private readonly int _col;
			private readonly bool _descending;
			public ColumnComparer(int col, bool descending) { _col = col; _descending = descending; }
			public int Compare(object x, object y)
			{
				object a = ((Row)x)[_col], b = ((Row)y)[_col];
				int res = a == null ? (b == null ? 0 : -1) : b == null ? 1 : Comparer.Default.Compare(a, b);
				return _descending ? -res : res;
			}
		}

		public Control Editor
		{
			get { return _view.EditingControl ?? new TextBox(); }
		}

		public void StartEditing()
		{
			_view.BeginEdit(true);
		}

		public event OwnerDrawCellEventHandler OwnerDrawCell
		{
			add
			{
				HookFormatting();
				_ownerdraw += value;
			}
			remove { _ownerdraw -= value; }
		}

		private void HookFormatting()
		{
			if (_formatting) return;
			_formatting = true;
			_view.CellFormatting += View_CellFormatting;
		}

		/// <summary>Shows a cell's value in its column's Format and alignment, then lets OwnerDrawCell change the text.</summary>
		private void View_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
		{
			if (e.RowIndex < 0 || e.ColumnIndex >= Cols.Count) return;
			Column col = Cols[e.ColumnIndex];
			object v = e.Value;
			string text = v is IFormattable && !string.IsNullOrEmpty(col.Format) ? ((IFormattable)v).ToString(col.Format, null) : Convert.ToString(v);
			if (_ownerdraw != null && DrawMode == DrawModeEnum.OwnerDraw)
			{
				OwnerDrawCellEventArgs a = new OwnerDrawCellEventArgs(e.RowIndex + Rows.Fixed, e.ColumnIndex, text);
				_ownerdraw(this, a);
				text = a.Text;
			}
			string align = col.TextAlign.ToString();
			if (align.StartsWith("Right")) e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
			else if (align.StartsWith("Center")) e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
			e.Value = text;
			e.FormattingApplied = true;
		}

		public event ValidateEditEventHandler ValidateEdit
		{
			add
			{
				if (_validateedit == null)
					_view.CellValidating += delegate(object s, DataGridViewCellValidatingEventArgs e)
					{
						if (_validateedit == null || !_view.IsCurrentCellInEditMode) return;
						ValidateEditEventArgs a = new ValidateEditEventArgs(e.RowIndex + Rows.Fixed, e.ColumnIndex);
						_validateedit(this, a);
						e.Cancel = a.Cancel;
					};
				_validateedit += value;
			}
			remove { _validateedit -= value; }
		}

		public event EventHandler SelChange
		{
			add
			{
				if (_selchange == null)
					_view.SelectionChanged += delegate { if (!_building && _selchange != null) _selchange(this, EventArgs.Empty); };
				_selchange += value;
			}
			remove { _selchange -= value; }
		}

		public event EventHandler EnterCell
		{
			add
			{
				if (_entercell == null)
					_view.CellEnter += delegate { if (!_building && _entercell != null) _entercell(this, EventArgs.Empty); };
				_entercell += value;
			}
			remove { _entercell -= value; }
		}

		/// <summary>A double click on the cells.</summary>
		public new event EventHandler DoubleClick
		{
			add
			{
				if (_doubleclick == null)
					_view.DoubleClick += delegate { if (_doubleclick != null) _doubleclick(this, EventArgs.Empty); };
				_doubleclick += value;
			}
			remove { _doubleclick -= value; }
		}
	}
}
