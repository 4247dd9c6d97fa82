// Stand-in for ChartFX (ChartFX.WinForms.Chart): a chart control that keeps series, axes, panes, titles, constant
// lines and stripes, and draws them on screen, into bitmaps and on paper through ZedGraph.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using ZedGraph;
using WrapperLine = SoftwareFX.ChartFX.Wrapper.ConstantLine;
using WrapperStripe = SoftwareFX.ChartFX.Wrapper.Stripe;

namespace ChartFX.WinForms
{
	public partial class Chart : Control, ISupportInitialize
	{
		private object _datasource;
		private bool _painting;
		private Gallery _gallery = Gallery.Lines;

		static Chart()
		{
			// Axes start at zero only when ForceZero asks for it.
			ZedGraph.Scale.Default.ZeroLever = 0;
		}

		public Chart()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint |
				ControlStyles.ResizeRedraw, true);
			BackColor = Color.White;
			Series = new SeriesCollection { Owner = this };
			AxesY = new AxisCollection { Owner = this };
			AxesY.Add(new Axis(this, false));
			AxisX = new Axis(this, true);
			Panes = new PaneCollection { Owner = this };
			Panes.Add(new Pane());
			Titles = new TitleCollection { Owner = this };
			ToolBar = new DockableBar { Owner = this };
			DataGrid = new DockableBar { Owner = this };
			LegendBox = new DockableBar { Owner = this };
			Printer = new Printer(this);
		}

		public SeriesCollection Series { get; private set; }
		public AxisCollection AxesY { get; private set; }
		public Axis AxisX { get; private set; }
		public Axis AxisY { get { return AxesY[0]; } }
		public PaneCollection Panes { get; private set; }
		public TitleCollection Titles { get; private set; }
		public DockableBar ToolBar { get; private set; }
		public DockableBar DataGrid { get; private set; }
		public DockableBar LegendBox { get; private set; }
		public Printer Printer { get; private set; }
		public DataSourceSettings DataSourceSettings { get; } = new DataSourceSettings();
		public RandomDataSettings RandomData { get; } = new RandomDataSettings();
		public List<object> Extensions { get; } = new List<object>();
		public bool ContextMenus { get; set; }
		public string Palette { get; set; }
		/// <summary>
		/// Chart3D is stored but never read when drawing, so the chart always comes out flat,
		/// whereas ChartFX draws in 3D when it is set.
		/// </summary>
		public bool Chart3D { get; set; }
		/// <summary>Where the legend sits: Left, Right, Top, Bottom, or inside the plot when Interior.</summary>
		internal LegendPos LegendPosition = LegendPos.Right;
		internal readonly List<WrapperLine> ConstantLines = new List<WrapperLine>();
		internal readonly List<WrapperStripe> Stripes = new List<WrapperStripe>();

		public event CustomPaintEventHandler PostPaint;

		public Gallery Gallery
		{
			get { return _gallery; }
			set { _gallery = value; Invalidate(); }
		}

		/// <summary>Takes a DataTable: mapped fields when DataSourceSettings lists them, else a date or number
		/// first column as the X values and every other number column as a series.</summary>
		public object DataSource
		{
			get { return _datasource; }
			set { _datasource = value; LoadData(value as DataTable); Invalidate(); }
		}

		public void BeginInit() { }
		public void EndInit() { Invalidate(); }

		private static double ToDouble(object o)
		{
			if (o == null || o is DBNull) return PointPair.Missing;
			if (o is DateTime) return ((DateTime)o).ToOADate();
			try
			{
				double d = Convert.ToDouble(o, System.Globalization.CultureInfo.InvariantCulture);
				return double.IsNaN(d) || double.IsInfinity(d) ? PointPair.Missing : d;
			}
			catch { return PointPair.Missing; }
		}

		private static bool IsNumeric(Type t)
		{
			return t == typeof(double) || t == typeof(float) || t == typeof(decimal) || t == typeof(int) ||
				t == typeof(long) || t == typeof(short) || t == typeof(byte) || t == typeof(uint) || t == typeof(ushort);
		}

		private void LoadData(DataTable table)
		{
			if (table == null) return;
			string xcol = null;
			List<string> ycols = new List<string>();
			if (DataSourceSettings.Fields.Count > 0)
			{
				foreach (FieldMap f in DataSourceSettings.Fields)
				{
					if (!table.Columns.Contains(f.Name)) continue;
					// A field marked Label is skipped here, so no axis labels come from the data,
					// whereas ChartFX uses such a field for the X axis labels.
					if (f.Usage == FieldUsage.XValue) xcol = f.Name;
					if (f.Usage == FieldUsage.Value) ycols.Add(f.Name);
				}
			}
			else
			{
				for (int c = 0; c < table.Columns.Count; c++)
				{
					Type t = table.Columns[c].DataType;
					if (c == 0 && (t == typeof(DateTime) || !IsNumeric(t)))
					{
						// A text first column is dropped without being used, whereas ChartFX takes
						// it as the labels of the points.
						if (t == typeof(DateTime)) xcol = table.Columns[c].ColumnName;
						continue;
					}
					ycols.Add(table.Columns[c].ColumnName);
				}
			}
			List<double> x = null;
			if (xcol != null)
			{
				x = new List<double>();
				foreach (DataRow r in table.Rows) x.Add(ToDouble(r[xcol]));
				if (table.Columns[xcol].DataType == typeof(DateTime) && AxisX.LabelsFormat.Format == AxisFormat.Number)
					AxisX.LabelsFormat.Format = AxisFormat.DateTime;
			}
			for (int s = 0; s < ycols.Count; s++)
			{
				SeriesAttributes sa = Series[s];
				sa.Values = new List<double>();
				foreach (DataRow r in table.Rows) sa.Values.Add(ToDouble(r[ycols[s]]));
				sa.XValues = x;
				if (string.IsNullOrEmpty(sa.Text)) sa.Text = ycols[s];
			}
		}

		/// <summary>Lowest and highest value of the shown series on an axis.</summary>
		internal void DataRange(Axis axis, out double lo, out double hi)
		{
			lo = double.MaxValue; hi = double.MinValue;
			foreach (SeriesAttributes s in Series)
			{
				if (!s.Visible) continue;
				List<double> vals;
				if (axis == AxisX) vals = s.XValues ?? Indexes(s.Values.Count);
				else if (s.AxisY == axis) vals = s.Values;
				else continue;
				foreach (double v in vals)
				{
					if (v == PointPair.Missing) continue;
					if (v < lo) lo = v;
					if (v > hi) hi = v;
				}
			}
			if (lo > hi) { lo = 0; hi = 0; }
		}

		private static List<double> Indexes(int n)
		{
			List<double> l = new List<double>(n);
			for (int i = 1; i <= n; i++) l.Add(i);
			return l;
		}

		private static readonly Dictionary<string, Color[]> Palettes = new Dictionary<string, Color[]>
		{
			{ "earth", new[] { Color.SaddleBrown, Color.OliveDrab, Color.Peru, Color.DarkKhaki, Color.Sienna, Color.DarkOliveGreen, Color.Tan, Color.Maroon } },
			{ "pastel", new[] { Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Orchid, Color.Goldenrod, Color.CadetBlue, Color.RosyBrown, Color.SlateGray } },
			{ "contrast", new[] { Color.Blue, Color.Red, Color.Green, Color.Black, Color.Magenta, Color.DarkOrange, Color.Cyan, Color.Brown } },
			{ "", new[] { Color.RoyalBlue, Color.Crimson, Color.ForestGreen, Color.DarkOrange, Color.Purple, Color.Teal, Color.Goldenrod, Color.DimGray } },
		};

		internal Color PaletteColor(int index)
		{
			string name = (Palette ?? "").ToLowerInvariant();
			Color[] colors = Palettes[""];
			foreach (KeyValuePair<string, Color[]> p in Palettes)
				if (p.Key.Length > 0 && name.Contains(p.Key)) colors = p.Value;
			return colors[Math.Max(index, 0) % colors.Length];
		}

		/// <summary>Lets the user drag across the plot to zoom the X axis; turning it off restores the scale.</summary>
		internal bool ZoomEnabled
		{
			get { return _zoomenabled; }
			set
			{
				_zoomenabled = value;
				if (!value) { ZoomMin = ZoomMax = double.NaN; Invalidate(); }
			}
		}
		private bool _zoomenabled;
		internal double ZoomMin = double.NaN, ZoomMax = double.NaN;
		private int _dragstart = -1, _dragnow = -1;

		protected override void OnMouseDown(MouseEventArgs e)
		{
			if (_zoomenabled && e.Button == MouseButtons.Left) _dragstart = _dragnow = e.X;
			base.OnMouseDown(e);
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			if (_dragstart >= 0) { _dragnow = e.X; Invalidate(); }
			base.OnMouseMove(e);
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			if (_dragstart >= 0 && Math.Abs(e.X - _dragstart) > 5 && AxisX.ShownScale != null)
			{
				ZoomMin = AxisX.PixelToValue(Math.Min(_dragstart, e.X));
				ZoomMax = AxisX.PixelToValue(Math.Max(_dragstart, e.X));
			}
			_dragstart = -1;
			Invalidate();
			base.OnMouseUp(e);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			bool outer = !_painting;
			_painting = true;
			try
			{
				Render(e.Graphics, ClientRectangle, true);
				if (_dragstart >= 0)
					using (Pen pen = new Pen(Color.Gray) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash })
						e.Graphics.DrawRectangle(pen, Math.Min(_dragstart, _dragnow), 0, Math.Abs(_dragnow - _dragstart), Height - 1);
				if (outer && PostPaint != null)
					PostPaint(this, new CustomPaintEventArgs(e.Graphics, ClientRectangle));
			}
			finally
			{
				if (outer) _painting = false;
			}
		}

		/// <summary>Writes the chart as a bitmap of the control's size (640x480 when it has none).</summary>
		public void Export(FileFormat format, Stream stream)
		{
			// The format argument is ignored and every export is a BMP file, whereas ChartFX
			// writes the format that is asked for.
			using (Bitmap bmp = ToBitmap())
				bmp.Save(stream, ImageFormat.Bmp);
		}

		public void Export(FileFormat format, string path)
		{
			using (FileStream fs = new FileStream(path, FileMode.Create, FileAccess.Write))
				Export(format, fs);
		}

		internal Bitmap ToBitmap()
		{
			int w = Width > 20 ? Width : 640, h = Height > 20 ? Height : 480;
			Bitmap bmp = new Bitmap(w, h, PixelFormat.Format24bppRgb);
			using (Graphics g = Graphics.FromImage(bmp))
			{
				g.Clear(Color.White);
				Render(g, new Rectangle(0, 0, w, h), false);
			}
			return bmp;
		}
	}
}
