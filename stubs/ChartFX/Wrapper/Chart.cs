// Stand-in for ChartFX (SoftwareFX.ChartFX.ChartCore and SoftwareFX.ChartFX.Wrapper.Chart): the older chart API,
// handed on to a ChartFX.WinForms.Chart of the stand-in, either one given (the wrapper then only steers it) or its
// own, shown inside the wrapper control.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using SoftwareFX.ChartFX.Wrapper;
using Core = global::ChartFX.WinForms;

namespace SoftwareFX.ChartFX
{
	public partial class ChartCore : Control
	{
		protected Core.Chart _core;

		public Core.Chart ChartFX7Object { get { return _core; } }
		public Wrapper.Printer Printer { get { return new Wrapper.Printer(_core.Printer); } }

		public void Export(Core.FileFormat format, Stream stream)
		{
			_core.Export(format, stream);
		}

		/// <summary>Every format, GWX included, is written as a bitmap.</summary>
		public void Export(Wrapper.FileFormat format, string path)
		{
			_core.Export(Core.FileFormat.Bmp, path);
		}
	}
}

namespace SoftwareFX.ChartFX.Wrapper
{
	public partial class Chart : ChartCore
	{
		private readonly Dictionary<Core.Title, TitleDockable> _titles = new Dictionary<Core.Title, TitleDockable>();

		public Chart() : this(new Core.Chart(), false)
		{
			_core.Dock = DockStyle.Fill;
			Controls.Add(_core);
		}

		public Chart(Core.Chart chart, bool wrap)
		{
			_core = chart;
			ConstantLines = new GrowingList<ConstantLine>(_core.ConstantLines, _core);
			Stripes = new GrowingList<Stripe>(_core.Stripes, _core);
			SerLegBoxObj = new LegendBox(_core);
			ToolBarObj = new ToolBarCommands();
			Value = new ValueAccess(this, false);
			XValue = new ValueAccess(this, true);
			_core.PostPaint += delegate(object s, Core.CustomPaintEventArgs e)
			{
				if (PostPaint != null) PostPaint(this, new WHEventArgs(e.Graphics));
			};
			_core.MouseDown += delegate(object s, MouseEventArgs e)
			{
				if (MouseDown != null) MouseDown(this, new MouseEventArgsX(e));
			};
		}

		public event WHEventHandler PostPaint;
		public new event MouseEventHandlerX MouseDown;

		public GrowingList<ConstantLine> ConstantLines { get; private set; }
		public GrowingList<Stripe> Stripes { get; private set; }
		public LegendBox SerLegBoxObj { get; private set; }
		public ToolBarCommands ToolBarObj { get; private set; }
		public ValueAccess Value { get; private set; }
		public ValueAccess XValue { get; private set; }
		public bool Zoom { get { return _core.ZoomEnabled; } set { _core.ZoomEnabled = value; } }
		public string DesignTimeData { get; set; }
		/// <summary>
		/// The chart-wide MarkerSize is only stored, so series keep their own marker size, whereas
		/// ChartFX applies it to every series.
		/// </summary>
		public short MarkerSize { get; set; }
		public int NValues { get; set; }

		public bool ToolBar { get { return _core.ToolBar.Visible; } set { _core.ToolBar.Visible = value; } }
		public bool SerLegBox { get { return _core.LegendBox.Visible; } set { _core.LegendBox.Visible = value; } }
		public bool ContextMenus { get { return _core.ContextMenus; } set { _core.ContextMenus = value; } }
		public bool Chart3D { get { return _core.Chart3D; } set { _core.Chart3D = value; } }
		public string Palette { get { return _core.Palette; } set { _core.Palette = value; } }
		public object DataSource { get { return _core.DataSource; } set { _core.DataSource = value; } }
		public List<object> Extensions { get { return _core.Extensions; } }
		public Gallery Gallery { get { return (Gallery)_core.Gallery; } set { _core.Gallery = (Core.Gallery)value; } }

		public Indexed<Title> Titles
		{
			get
			{
				return new Indexed<Title>(i =>
				{
					Core.Title t = _core.Titles[i];
					if (!_titles.ContainsKey(t)) _titles[t] = new TitleDockable(t);
					return _titles[t];
				});
			}
		}

		public Indexed<SeriesAttributes> Series
		{
			get { return new Indexed<SeriesAttributes>(i => new SeriesAttributes(this, _core.Series[i])); }
		}

		/// <summary>Axis 0 is the primary Y axis, 1 the secondary, 2 the X axis, 3 and on the further Y axes.</summary>
		public Indexed<Axis> Axis
		{
			get { return new Indexed<Axis>(i => new Axis(i == 2 ? _core.AxisX : _core.AxesY[i > 2 ? i - 1 : i])); }
		}
		public Axis AxisX { get { return new Axis(_core.AxisX); } }
		public Axis AxisY { get { return new Axis(_core.AxisY); } }

		public override Cursor Cursor { get { return _core.Cursor; } set { _core.Cursor = value; } }
		public override void Refresh() { _core.Invalidate(); }

		/// <summary>Makes room for n series of p points (values, or X values) set through Value / XValue.</summary>
		public void OpenData(COD what, int series, int points)
		{
			for (int s = 0; s < series; s++)
			{
				Core.SeriesAttributes sa = _core.Series[s];
				List<double> list = new List<double>();
				for (int p = 0; p < points; p++) list.Add(what == COD.XValues ? p + 1 : ZedGraph.PointPair.Missing);
				if (what == COD.XValues) sa.XValues = list; else sa.Values = list;
			}
		}

		public void CloseData(COD what)
		{
			// The data was already written straight into the series lists, so closing only
			// repaints and the what argument is ignored.
			_core.Invalidate();
		}

		public void RecalcScale()
		{
			_core.Invalidate();
		}

		public partial class ValueAccess
		{
			private readonly Chart _chart;
			private readonly bool _x;
			internal ValueAccess(Chart chart, bool x) { _chart = chart; _x = x; }
			public double this[int series, int point]
			{
				get
				{
					Core.SeriesAttributes sa = _chart._core.Series[series];
					return _x ? sa.XValues[point] : sa.Values[point];
				}
				set
				{
					Core.SeriesAttributes sa = _chart._core.Series[series];
					if (_x) sa.XValues[point] = value; else sa.Values[point] = value;
				}
			}
		}
	}

	public partial class Indexed<T>
	{
		private readonly Func<int, T> _get;
		internal Indexed(Func<int, T> get) { _get = get; }
		public T this[int index] { get { return _get(index); } }
	}
}
