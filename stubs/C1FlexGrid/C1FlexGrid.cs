// Stand-in for C1FlexGrid (C1.Win.C1FlexGrid.C1FlexGrid): a grid control on a DataGridView in virtual mode. The
// cells are kept in Rows (fixed rows first: the first one is the column headers); editing writes back into them and
// raises AfterEdit; selection raises AfterSelChange; SaveExcel writes a CSV file; PrintGrid prints the cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
	public partial class C1FlexGrid : Control, ISupportInitialize
	{
		/// <summary>
		/// AllowDragging, FocusRect, AllowSorting, AllowAddNew and AllowDelete are only stored and
		/// nothing here reads them, so this grid never sorts on a header click and never offers a
		/// new row, unlike C1FlexGrid, where these settings change that behaviour.
		/// </summary>
		private readonly DataGridView _view = new DataGridView();
		private bool _building, _extendlastcol, _allowediting = true;
		private SelectionModeEnum _selectionmode;
		private CellRange _lastselection = new CellRange(-1, -1, -1, -1);

		public C1FlexGrid()
		{
			Rows = new RowCollection(this);
			Cols = new ColumnCollection(this);
			_view.Dock = DockStyle.Fill;
			_view.VirtualMode = true;
			_view.AllowUserToAddRows = false;
			_view.AllowUserToDeleteRows = false;
			_view.RowHeadersVisible = false;
			_view.CellValueNeeded += delegate(object s, DataGridViewCellValueEventArgs e)
			{
				e.Value = Rows[e.RowIndex + Rows.Fixed][e.ColumnIndex];
			};
			_view.CellValuePushed += delegate(object s, DataGridViewCellValueEventArgs e)
			{
				SetFromEditor(e.RowIndex + Rows.Fixed, e.ColumnIndex, e.Value);
			};
			_view.DataError += delegate(object s, DataGridViewDataErrorEventArgs e) { e.ThrowException = false; };
			_view.SelectionChanged += delegate
			{
				if (_building) return;
				CellRange old = _lastselection;
				_lastselection = Selection;
				if (AfterSelChange != null) AfterSelChange(this, new RangeEventArgs(old, _lastselection));
			};
			Controls.Add(_view);
			Rows.Count = 50;
			Cols.Count = 10;
		}

		public RowCollection Rows { get; private set; }
		public ColumnCollection Cols { get; private set; }
		public CellStyleCollection Styles { get; set; } = new CellStyleCollection();
		public AllowDraggingEnum AllowDragging { get; set; }
		public FocusRectEnum FocusRect { get; set; }
		public AllowSortingEnum AllowSorting { get; set; }
		public bool AllowAddNew { get; set; }
		public bool AllowDelete { get; set; }

		public event RangeEventHandler AfterSelChange;
		public event RowColEventHandler AfterEdit;

		public void BeginInit() { }
		public void EndInit() { Rebuild(); }

		public bool AllowEditing
		{
			get { return _allowediting; }
			set { _allowediting = value; _view.ReadOnly = !value; Rebuild(); }
		}

		public AllowResizingEnum AllowResizing
		{
			// The getter gives Columns when Both was set and None when only Rows was set, unlike
			// C1FlexGrid, which gives back the value that was set.
			get { return _view.AllowUserToResizeColumns ? AllowResizingEnum.Columns : AllowResizingEnum.None; }
			set
			{
				_view.AllowUserToResizeColumns = value == AllowResizingEnum.Columns || value == AllowResizingEnum.Both;
				_view.AllowUserToResizeRows = value == AllowResizingEnum.Rows || value == AllowResizingEnum.Both;
			}
		}

		public bool ExtendLastCol
		{
			get { return _extendlastcol; }
			set { _extendlastcol = value; Rebuild(); }
		}

		public SelectionModeEnum SelectionMode
		{
			get { return _selectionmode; }
			set
			{
				_selectionmode = value;
				switch (value)
				{
					case SelectionModeEnum.Row: case SelectionModeEnum.RowRange: case SelectionModeEnum.ListBox:
						_view.SelectionMode = DataGridViewSelectionMode.FullRowSelect; break;
					default:
						_view.SelectionMode = DataGridViewSelectionMode.CellSelect; break;
				}
				_view.MultiSelect = value != SelectionModeEnum.Cell && value != SelectionModeEnum.Row;
			}
		}

		/// <summary>The selected block, in grid rows and columns (fixed ones counted).</summary>
		public CellRange Selection
		{
			get
			{
				int r1 = int.MaxValue, r2 = -1, c1 = int.MaxValue, c2 = -1;
				foreach (DataGridViewCell c in _view.SelectedCells)
				{
					r1 = Math.Min(r1, c.RowIndex); r2 = Math.Max(r2, c.RowIndex);
					c1 = Math.Min(c1, c.ColumnIndex); c2 = Math.Max(c2, c.ColumnIndex);
				}
				if (r2 < 0)
				{
					DataGridViewCell cur = _view.CurrentCell;
					if (cur == null) return new CellRange(-1, -1, -1, -1);
					r1 = r2 = cur.RowIndex; c1 = c2 = cur.ColumnIndex;
				}
				return new CellRange(r1 + Rows.Fixed, c1, r2 + Rows.Fixed, c2);
			}
		}

		public int Row
		{
			// This gives the top row of the selected block, and setting it also moves the cursor
			// to column 0, whereas in C1FlexGrid Row is the cursor row and setting it keeps the
			// current column.
			get { return Selection.r1; }
			set { Select(value, 0); }
		}

		public void Select(int row, int col)
		{
			int r = row - Rows.Fixed;
			if (r >= 0 && r < _view.RowCount && col >= 0 && col < _view.ColumnCount)
				_view.CurrentCell = _view[col, r];
		}

		/// <summary>The column layout as text: "count,fixed,0,0,0,rowheight,Columns:" then index{Width:..;Caption:"..";Name:"..";}.</summary>
		public string ColumnInfo
		{
			get
			{
				StringBuilder b = new StringBuilder();
				b.Append(Cols.Count + "," + Cols.Fixed + ",0,0,0," + Rows.DefaultSize + ",Columns:");
				for (int i = 0; i < Cols.Count; i++)
				{
					Column c = Cols[i];
					b.Append(i + "{");
					if (c.Width >= 0) b.Append("Width:" + c.Width + ";");
					if (c.Name != null) b.Append("Name:\"" + c.Name + "\";");
					if (c.HeaderText.Length > 0) b.Append("Caption:\"" + c.HeaderText + "\";");
					b.Append("}\t");
				}
				return b.ToString();
			}
			set
			{
				if (string.IsNullOrEmpty(value)) return;
				string[] head = value.Split(new[] { "Columns:" }, StringSplitOptions.None);
				string[] nums = head[0].Split(',');
				int n;
				if (nums.Length > 0 && int.TryParse(nums[0], out n)) Cols.Count = n;
				if (nums.Length > 1 && int.TryParse(nums[1], out n)) Cols.Fixed = n;
				if (head.Length < 2) return;
				foreach (Match m in Regex.Matches(head[1], @"(\d+)\{([^}]*)\}"))
				{
					int idx = int.Parse(m.Groups[1].Value);
					if (idx >= Cols.Count) continue;
					foreach (string part in m.Groups[2].Value.Split(';'))
					{
						int colon = part.IndexOf(':');
						if (colon < 0) continue;
						string key = part.Substring(0, colon).Trim(), val = part.Substring(colon + 1).Trim().Trim('"');
						if (key == "Width" && int.TryParse(val, out n)) Cols[idx].Width = n;
						else if (key == "Name") Cols[idx].Name = val;
						else if (key == "Caption") Cols[idx].Caption = val;
						else if (key == "Visible") Cols[idx].Visible = val != "False";
						else if (key == "AllowEditing") Cols[idx].AllowEditing = val != "False";
					}
				}
			}
		}

		/// <summary>Sorts the rows below the fixed ones with a comparer that gets Row objects.</summary>
		public void Sort(IComparer comparer)
		{
			List<Row> rows = Rows.GetRange(Rows.Fixed, Math.Max(0, Rows.Count - Rows.Fixed));
			Row[] sorted = rows.ToArray();
			Array.Sort(sorted, comparer);
			for (int i = 0; i < sorted.Length; i++) Rows[Rows.Fixed + i] = sorted[i];
			Rebuild();
		}

		internal void CellChanged(int row, int col)
		{
			if (_building) return;
			if (row < Rows.Fixed || col >= _view.ColumnCount) { Rebuild(); return; }
			if (row - Rows.Fixed < _view.RowCount) _view.InvalidateCell(col, row - Rows.Fixed);
		}

		private void SetFromEditor(int row, int col, object value)
		{
			Type t = col < Cols.Count ? Cols[col].DataType : null;
			object v = value;
			if (t != null && v != null && !(v is DBNull) && t != typeof(string))
			{
				try { v = Convert.ChangeType(v, t, CultureInfo.CurrentCulture); }
				catch { v = null; }
			}
			if (v is string && ((string)v).Length == 0) v = null;
			_building = true;
			Rows[row][col] = v;
			_building = false;
			if (AfterEdit != null) AfterEdit(this, new RowColEventArgs(row, col));
		}

		/// <summary>Shows the rows and columns again after their number or layout changed.</summary>
		internal void Rebuild()
		{
			if (Rows == null || Cols == null) return;
			_building = true;
			try
			{
				_view.RowCount = 0;
				_view.Columns.Clear();
				for (int i = 0; i < Cols.Count; i++)
				{
					Column c = Cols[i];
					DataGridViewColumn dc;
					if (!string.IsNullOrEmpty(c.ComboList))
					{
						DataGridViewComboBoxColumn cb = new DataGridViewComboBoxColumn();
						cb.Items.AddRange(c.ComboList.Split('|'));
						cb.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing;
						dc = cb;
					}
					else
						dc = new DataGridViewTextBoxColumn();
					dc.HeaderText = c.HeaderText;
					dc.SortMode = DataGridViewColumnSortMode.NotSortable;
					dc.Visible = c.Visible;
					dc.ReadOnly = i < Cols.Fixed || !c.AllowEditing || !_allowediting;
					if (i < Cols.Fixed) dc.DefaultCellStyle.BackColor = SystemColors.Control;
					if (c.Width >= 0) dc.Width = Math.Max(c.Width, 5);
					if (_extendlastcol && i == Cols.Count - 1) dc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
					_view.Columns.Add(dc);
				}
				_view.ColumnHeadersVisible = Rows.Fixed > 0;
				if (_view.ColumnCount > 0) _view.RowCount = Math.Max(0, Rows.Count - Rows.Fixed);
				_view.ClearSelection();
			}
			finally { _building = false; }
		}

		private static string CsvField(object o)
		{
			string s = o == null ? "" : Convert.ToString(o, CultureInfo.InvariantCulture);
			if (s.IndexOfAny(new[] { ',', '"', '\n', '\r' }) >= 0) s = "\"" + s.Replace("\"", "\"\"") + "\"";
			return s;
		}

		/// <summary>Writes the cells as comma-separated text, which Excel and CSV readers open.</summary>
		public void SaveExcel(string fileName, string sheetName, FileFlags flags)
		{
			// sheetName is ignored, and the file is CSV text rather than the Excel workbook that
			// C1FlexGrid writes; of the flags, only IncludeFixedCells is read here.
			SaveExcel(fileName, flags);
		}

		public void SaveExcel(string fileName, FileFlags flags)
		{
			bool fixedcells = (flags & FileFlags.IncludeFixedCells) != 0;
			using (StreamWriter w = new StreamWriter(fileName, false, Encoding.UTF8))
			{
				for (int r = fixedcells ? 0 : Rows.Fixed; r < Rows.Count; r++)
				{
					List<string> line = new List<string>();
					for (int c = fixedcells ? 0 : Cols.Fixed; c < Cols.Count; c++)
						if (Cols[c].Visible) line.Add(CsvField(Rows[r][c]));
					w.WriteLine(string.Join(",", line.ToArray()));
				}
			}
		}

		/// <summary>Prints the cells as a table, with the header above and the footer below it, through the
		/// page setup, preview and print dialogs the flags ask for.</summary>
		public bool PrintGrid(string docName, PrintGridFlags flags, string header, string footer)
		{
			using (PrintDocument doc = new PrintDocument())
			{
				doc.DocumentName = docName;
				int next = 0;
				doc.BeginPrint += delegate { next = 0; };
				doc.PrintPage += delegate(object s, PrintPageEventArgs e) { next = PrintPage(e, next, flags, header, footer); };
				if ((flags & PrintGridFlags.ShowPageSetupDialog) != 0)
					using (PageSetupDialog d = new PageSetupDialog { Document = doc })
						if (d.ShowDialog() != DialogResult.OK) return false;
				if ((flags & PrintGridFlags.ShowPreviewDialog) != 0)
				{
					using (PrintPreviewDialog d = new PrintPreviewDialog { Document = doc })
						d.ShowDialog();
					return true;
				}
				if ((flags & PrintGridFlags.ShowPrintDialog) != 0)
					using (PrintDialog d = new PrintDialog { Document = doc })
						if (d.ShowDialog() != DialogResult.OK) return false;
				doc.Print();
				return true;
			}
		}

		private int PrintPage(PrintPageEventArgs e, int row, PrintGridFlags flags, string header, string footer)
		{
			Graphics g = e.Graphics;
			Rectangle m = e.MarginBounds;
			Font font = Font;
			float lh = font.GetHeight(g) + 4;
			List<int> cols = new List<int>();
			float total = 0;
			for (int c = 0; c < Cols.Count; c++)
				if (Cols[c].Visible) { cols.Add(c); total += Cols[c].Width > 0 ? Cols[c].Width : Cols.DefaultSize; }
			// Only FitToPageWidth, or a grid wider than the margins, changes the scale;
			// ActualSize, FitToPage and ExtendLastCol are not read, whereas in C1FlexGrid
			// FitToPage shrinks the grid to fit on the page.
			float scale = (flags & PrintGridFlags.FitToPageWidth) != 0 || total > m.Width ? m.Width / Math.Max(total, 1) : 1;
			float y = m.Top;
			if (!string.IsNullOrEmpty(header)) { g.DrawString(header, font, Brushes.Black, m.Left, y); y += lh * 1.5f; }
			while (row < Rows.Count && y + lh < m.Bottom - lh)
			{
				float x = m.Left;
				foreach (int c in cols)
				{
					float w = (Cols[c].Width > 0 ? Cols[c].Width : Cols.DefaultSize) * scale;
					RectangleF cell = new RectangleF(x, y, w, lh);
					if (row < Rows.Fixed) g.FillRectangle(Brushes.Gainsboro, cell);
					g.DrawRectangle(Pens.Gray, x, y, w, lh);
					g.DrawString(Convert.ToString(Rows[row][c]), font, Brushes.Black, cell);
					x += w;
				}
				y += lh;
				row++;
			}
			if (!string.IsNullOrEmpty(footer)) g.DrawString(footer, font, Brushes.Black, m.Left, m.Bottom - lh);
			e.HasMorePages = row < Rows.Count;
			return row;
		}
	}
}
