// Stand-in for ChartFX (ChartFX.WinForms): the chart model types the code sets (axes, series, panes, titles, bars,
// printer, data fields). Chart.cs draws them through ZedGraph.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Windows.Forms;

namespace ChartFX.WinForms
{
	public enum FileFormat { Bmp, Bmp24 }
	public enum PageOrientation { Portrait, Landscape }
	public enum AxisFormat { Number, Date, DateTime, Time }
	public enum AxisPosition { Near, Far }
	public enum Gallery { Lines, Bar, Scatter, Area, Step }
	public enum FillMode { Solid, Line }
	public enum FieldUsage { NotUsed, XValue, Value, Label }
	public enum MarkerShape
	{
		None, Dot, Rect, Circle, Square, Diamond, Pentagon, Hexagon, Triangle, UpTriangle, DownTriangle,
		LeftTriangle, RightTriangle, UpPyramid, Cube, Dodecahedron, Disk, Sphere, TruncatedCone, Marble, Many, Cross, X
	}

	public delegate void CustomPaintEventHandler(object sender, CustomPaintEventArgs e);

	public partial class CustomPaintEventArgs : EventArgs
	{
		public CustomPaintEventArgs(Graphics graphics, Rectangle bounds) { Graphics = graphics; Bounds = bounds; }
		public Graphics Graphics { get; private set; }
		public Rectangle Bounds { get; private set; }
	}

	/// <summary>A tool bar or panel that can be shown or hidden.</summary>
	public partial class DockableBar
	{
		internal Chart Owner;
		private bool _visible;
		public bool Visible
		{
			get { return _visible; }
			// Nothing draws a tool bar or data grid, so for those two bars Visible only triggers a
			// repaint, whereas ChartFX shows or hides the bar; only the legend box's flag changes
			// the drawing.
			set { _visible = value; if (Owner != null) Owner.Invalidate(); }
		}
	}

	public partial class RandomDataSettings
	{
		public int Series { get; set; }
		public int Points { get; set; }
	}

	public partial class Title
	{
		internal Chart Owner;
		private string _text = "";
		public string Text
		{
			get { return _text; }
			set { _text = value ?? ""; if (Owner != null) Owner.Invalidate(); }
		}
		public StringAlignment Alignment { get; set; }
		public Font Font { get; set; }
		public Color TextColor { get; set; } = Color.Black;
	}

	public partial class TitleDockable : Title
	{
	}

	public partial class TitleCollection : List<TitleDockable>
	{
		internal Chart Owner;
		public new TitleDockable this[int index]
		{
			get
			{
				while (Count <= index) Add(new TitleDockable { Owner = Owner });
				return base[index];
			}
		}
		public new void AddRange(IEnumerable<TitleDockable> titles)
		{
			foreach (TitleDockable t in titles) { t.Owner = Owner; Add(t); }
		}
	}

	public partial class LabelsFormat
	{
		public AxisFormat Format { get; set; }
		public string CustomFormat { get; set; }
		public int Decimals { get; set; } = -1;
	}

	public partial class AxisGrids
	{
		public bool Interlaced { get; set; }
		public Color InterlacedColor { get; set; } = Color.FromArgb(240, 240, 250);
		public bool Major { get; set; } = true;
	}

	public partial class Axis
	{
		internal Chart Owner;
		internal bool IsX;
		private double _min = double.NaN, _max = double.NaN, _step = double.NaN;
		internal double ShownMin = double.NaN, ShownMax = double.NaN;
		internal ZedGraph.Scale ShownScale;

		public Axis() { }
		internal Axis(Chart owner, bool isx) { Owner = owner; IsX = isx; }

		public Title Title { get; } = new Title();
		public LabelsFormat LabelsFormat { get; } = new LabelsFormat();
		public LabelsFormat DataFormat { get; } = new LabelsFormat();
		public AxisGrids Grids { get; } = new AxisGrids();
		public Font Font { get; set; }
		public bool ForceZero { get; set; }
		public bool Staggered { get; set; }
		public bool Visible { get; set; } = true;
		public AxisPosition Position { get; set; }
		/// <summary>
		/// AutoScale is stored but never read, so the scale is computed from the data whatever its
		/// value; Staggered and the DataFormat and Decimals settings of a label format are likewise
		/// only stored.
		/// </summary>
		public bool AutoScale { get; set; } = true;

		/// <summary>The lowest value shown: the one set, else the one last drawn, else the data's.</summary>
		public double Min
		{
			get { return !double.IsNaN(_min) ? _min : !double.IsNaN(ShownMin) ? ShownMin : DataRange(true); }
			set { _min = value; Changed(); }
		}
		public double Max
		{
			get { return !double.IsNaN(_max) ? _max : !double.IsNaN(ShownMax) ? ShownMax : DataRange(false); }
			set { _max = value; Changed(); }
		}
		public double Step
		{
			get { return _step; }
			set { _step = value; Changed(); }
		}
		internal bool MinSet { get { return !double.IsNaN(_min); } }
		internal bool MaxSet { get { return !double.IsNaN(_max); } }
		internal double MinValue { get { return _min; } }
		internal double MaxValue { get { return _max; } }

		/// <summary>Drops any scale set by hand, so the next drawing scales from the data.</summary>
		public void AdjustScale()
		{
			_min = _max = double.NaN;
			ShownMin = ShownMax = double.NaN;
			Changed();
		}

		/// <summary>Turns a pixel position on the control into a value of this axis, by the scale last drawn.</summary>
		public double PixelToValue(int pixel)
		{
			if (ShownScale == null)
				return double.NaN;
			return ShownScale.ReverseTransform(pixel);
		}

		private double DataRange(bool min)
		{
			if (Owner == null) return 0;
			double lo, hi;
			Owner.DataRange(this, out lo, out hi);
			return min ? lo : hi;
		}

		private void Changed()
		{
			if (Owner != null) Owner.Invalidate();
		}
	}

	public partial class AxisCollection : List<Axis>
	{
		internal Chart Owner;
		public new Axis this[int index]
		{
			get
			{
				while (Count <= index) Add(new Axis(Owner, false));
				return base[index];
			}
		}
	}

	public partial class LineAttributes
	{
		public short Width { get; set; } = 1;
		public DashStyle Style { get; set; } = DashStyle.Solid;
	}

	public partial class Pane
	{
		internal Chart Owner;
		private Axis _axisy;
		public Title Title { get; } = new Title();
		public double Proportion { get; set; } = 1.0;
		public int Separation { get; set; }
		/// <summary>The Y axis of this pane (the chart's primary one for the first pane).</summary>
		public Axis AxisY
		{
			get
			{
				if (Owner != null && Owner.Panes.IndexOf(this) == 0) return Owner.AxisY;
				if (_axisy == null) _axisy = new Axis(Owner, false);
				return _axisy;
			}
		}
	}

	public partial class PaneCollection : List<Pane>
	{
		internal Chart Owner;
		public new void Add(Pane pane)
		{
			pane.Owner = Owner;
			base.Add(pane);
			Owner.Invalidate();
		}
	}

	public partial class SeriesAttributes
	{
		internal Chart Owner;
		internal List<double> Values = new List<double>();
		internal List<double> XValues;
		private Axis _axisy;
		private Color _color = Color.Empty;

		public LineAttributes Line { get; } = new LineAttributes();
		public FillMode FillMode { get; set; }
		public MarkerShape MarkerShape { get; set; } = MarkerShape.Rect;
		public short MarkerSize { get; set; } = 3;
		public string Text { get; set; }
		public Color AlternateColor { get; set; }
		public Gallery? Gallery { get; set; }
		public bool Visible { get; set; } = true;
		public bool Border { get; set; }
		public Pane Pane { get; set; }
		public Color Color
		{
			get { return _color.IsEmpty && Owner != null ? Owner.PaletteColor(Owner.Series.IndexOf(this)) : _color; }
			set { _color = value; }
		}
		/// <summary>The Y axis the series is drawn against: the one set, else its pane's.</summary>
		public Axis AxisY
		{
			get
			{
				if (_axisy != null) return _axisy;
				if (Pane != null) return Pane.AxisY;
				return Owner != null ? Owner.AxisY : null;
			}
			set { _axisy = value; }
		}
	}

	public partial class SeriesCollection : List<SeriesAttributes>
	{
		internal Chart Owner;
		public new SeriesAttributes this[int index]
		{
			get
			{
				while (Count <= index) Add(new SeriesAttributes { Owner = Owner });
				return base[index];
			}
		}
		public new void AddRange(IEnumerable<SeriesAttributes> series)
		{
			foreach (SeriesAttributes s in series) { s.Owner = Owner; Add(s); }
		}
	}

	public partial class FieldMap
	{
		public FieldMap() { }
		public FieldMap(string name, FieldUsage usage) { Name = name; Usage = usage; }
		public string Name { get; set; }
		public FieldUsage Usage { get; set; }
	}

	public partial class DataSourceSettings
	{
		public List<FieldMap> Fields { get; } = new List<FieldMap>();
	}

	/// <summary>Prints the chart through the framework's print, preview and page setup dialogs.</summary>
	public partial class Printer
	{
		private readonly Chart _chart;
		internal Printer(Chart chart) { _chart = chart; }

		public Margins Margins { get; set; } = new Margins(100, 100, 100, 100);
		public PageOrientation Orientation { get; set; }
		/// <summary>
		/// ForceColors is stored but printing never reads it; the page is rendered the same way
		/// whatever its value.
		/// </summary>
		public bool ForceColors { get; set; }

		internal PrintDocument Document()
		{
			PrintDocument doc = new PrintDocument();
			doc.DefaultPageSettings.Margins = Margins;
			doc.DefaultPageSettings.Landscape = Orientation == PageOrientation.Landscape;
			doc.PrintPage += delegate(object s, PrintPageEventArgs e)
			{
				_chart.Render(e.Graphics, e.MarginBounds, false);
				e.HasMorePages = false;
			};
			return doc;
		}

		public DialogResult PrintDialog()
		{
			using (PrintDocument doc = Document())
			using (PrintDialog dlg = new PrintDialog())
			{
				dlg.Document = doc;
				DialogResult res = dlg.ShowDialog();
				if (res == DialogResult.OK)
					doc.Print();
				return res;
			}
		}

		public void PrintPreview()
		{
			using (PrintDocument doc = Document())
			using (PrintPreviewDialog dlg = new PrintPreviewDialog())
			{
				dlg.Document = doc;
				dlg.ShowDialog();
			}
		}

		public DialogResult PageSetup()
		{
			using (PrintDocument doc = Document())
			using (PageSetupDialog dlg = new PageSetupDialog())
			{
				dlg.Document = doc;
				DialogResult res = dlg.ShowDialog();
				if (res == DialogResult.OK)
				{
					Margins = doc.DefaultPageSettings.Margins;
					Orientation = doc.DefaultPageSettings.Landscape ? PageOrientation.Landscape : PageOrientation.Portrait;
				}
				return res;
			}
		}
	}
}
