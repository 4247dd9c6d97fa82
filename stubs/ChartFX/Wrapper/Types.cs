// Stand-in for ChartFX (SoftwareFX.ChartFX.Wrapper): the older object model the graphs use, as views over the
// ChartFX.WinForms model of the stand-in (axes, series, titles, constant lines, stripes, printer, enums).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using Core = global::ChartFX.WinForms;

namespace SoftwareFX.ChartFX.Wrapper
{
	public enum FileFormat { Bmp, Bitmap, BMP, Bmp24, GWX }
	/// <summary>
	/// The stub's Gallery has only five chart types, fewer than the ChartFX enum, which also has
	/// others such as Pie.
	/// </summary>
	public enum Gallery { Lines, Bar, Scatter, Area, Step }
	public enum COD { Values, XValues }
	public enum AxisItem { AxisY, Y, Primary, AxisX, X }
	[Flags]
	public enum ConstantFlag { None = 0, WithText = 1, YAtValue = 2 }
	[Flags]
	public enum Docked { Top = 1, Bottom = 2, Left = 4, Right = 8, Interior = 16 }
	public enum ToolAlignment { Near, Center, Far }
	public enum AxisFormat { Number, DateTime, Time }
	public enum AxisPosition { Near, Right }
	public enum YAxis { Primary = 0, PrimaryY = 0, Secondary = 1 }
	public enum MarkerShape
	{
		None, Dot, Rect, Circle, Square, Diamond, Pentagon, Hexagon, Triangle, UpTriangle, DownTriangle,
		LeftTriangle, RightTriangle, UpPyramid, Cube, Dodecahedron, Disk, Sphere, TruncatedCone, Marble, Many, Cross, X
	}

	public delegate void WHEventHandler(object sender, WHEventArgs e);
	public partial class WHEventArgs : EventArgs
	{
		public WHEventArgs(Graphics graphics) { Graphics = graphics; }
		public Graphics Graphics { get; private set; }
	}

	public delegate void MouseEventHandlerX(object sender, MouseEventArgsX e);
	public partial class MouseEventArgsX : MouseEventArgs
	{
		public MouseEventArgsX(MouseEventArgs e) : base(e.Button, e.Clicks, e.X, e.Y, e.Delta) { }
	}

	public partial class Title
	{
		internal readonly Core.Title Core;
		internal Title(Core.Title core) { Core = core; }
		public string Text { get { return Core.Text; } set { Core.Text = value; } }
	}

	public partial class TitleDockable : Title
	{
		internal TitleDockable(Core.Title core) : base(core) { }
	}

	public partial class LabelsFormat
	{
		private readonly Core.LabelsFormat _core;
		internal LabelsFormat(Core.LabelsFormat core) { _core = core; }
		public AxisFormat Format
		{
			get { return _core.Format == Core.AxisFormat.Number ? AxisFormat.Number : _core.Format == Core.AxisFormat.Time ? AxisFormat.Time : AxisFormat.DateTime; }
			set { _core.Format = value == AxisFormat.Number ? Core.AxisFormat.Number : value == AxisFormat.Time ? Core.AxisFormat.Time : Core.AxisFormat.DateTime; }
		}
		public string CustomFormat { get { return _core.CustomFormat; } set { _core.CustomFormat = value; } }
	}

	public partial class Axis
	{
		internal readonly Core.Axis Core;
		internal Axis(Core.Axis core) { Core = core; }
		public Core.Title Title { get { return Core.Title; } }
		public LabelsFormat LabelsFormat { get { return new LabelsFormat(Core.LabelsFormat); } }
		public LabelsFormat DataFormat { get { return new LabelsFormat(Core.DataFormat); } }
		public double Min { get { return Core.Min; } set { Core.Min = value; } }
		public double Max { get { return Core.Max; } set { Core.Max = value; } }
		public double Step { get { return Core.Step; } set { Core.Step = value; } }
		public bool Staggered { get { return Core.Staggered; } set { Core.Staggered = value; } }
		public bool Gridlines { get { return Core.Grids.Major; } set { Core.Grids.Major = value; } }
		public bool ForceZero { get { return Core.ForceZero; } set { Core.ForceZero = value; } }
		public bool Visible { get { return Core.Visible; } set { Core.Visible = value; } }
		public AxisPosition Position
		{
			get { return Core.Position == global::ChartFX.WinForms.AxisPosition.Far ? AxisPosition.Right : AxisPosition.Near; }
			set { Core.Position = value == AxisPosition.Right ? global::ChartFX.WinForms.AxisPosition.Far : global::ChartFX.WinForms.AxisPosition.Near; }
		}
		public void AdjustScale() { Core.AdjustScale(); }
		public double PixelToValue(int pixel) { return Core.PixelToValue(pixel); }
		public override bool Equals(object obj) { Axis a = obj as Axis; return a != null && a.Core == Core; }
		public override int GetHashCode() { return Core.GetHashCode(); }
	}

	public partial class SeriesAttributes
	{
		private readonly Chart _chart;
		internal SeriesAttributes(Chart chart, Core.SeriesAttributes core) { _chart = chart; ChartFX7Object = core; }
		public Core.SeriesAttributes ChartFX7Object { get; private set; }
		public Gallery Gallery
		{
			get { return (Gallery)(ChartFX7Object.Gallery ?? _chart.ChartFX7Object.Gallery); }
			set { ChartFX7Object.Gallery = (Core.Gallery)value; _chart.ChartFX7Object.Invalidate(); }
		}
		public string Legend { get { return ChartFX7Object.Text; } set { ChartFX7Object.Text = value; } }
		public Color Color { get { return ChartFX7Object.Color; } set { ChartFX7Object.Color = value; } }
		public bool Visible { get { return ChartFX7Object.Visible; } set { ChartFX7Object.Visible = value; _chart.ChartFX7Object.Invalidate(); } }
		public short MarkerSize { get { return ChartFX7Object.MarkerSize; } set { ChartFX7Object.MarkerSize = value; } }
		public MarkerShape MarkerShape
		{
			get { return (MarkerShape)Enum.Parse(typeof(MarkerShape), ChartFX7Object.MarkerShape.ToString()); }
			set { ChartFX7Object.MarkerShape = (Core.MarkerShape)Enum.Parse(typeof(Core.MarkerShape), value.ToString()); }
		}
		public short LineWidth { get { return ChartFX7Object.Line.Width; } set { ChartFX7Object.Line.Width = value; } }
		public bool Border { get { return ChartFX7Object.Border; } set { ChartFX7Object.Border = value; } }
		/// <summary>The Y axis by its wrapper number (0 primary, 1 secondary, 2 is the X axis, 3 on the further ones).</summary>
		public YAxis YAxis
		{
			get
			{
				int i = _chart.ChartFX7Object.AxesY.IndexOf(ChartFX7Object.AxisY);
				return (YAxis)(i >= 2 ? i + 1 : Math.Max(i, 0));
			}
			set { ChartFX7Object.AxisY = _chart.Axis[(int)value].Core; }
		}
	}

	public partial class ConstantLine
	{
		public double Value { get; set; }
		public Color Color { get; set; } = Color.Red;
		public AxisItem Axis { get; set; }
		public string Text { get; set; }
		public Color TextColor { get; set; } = Color.Empty;
		public int Width { get; set; } = 1;
		public ConstantFlag Flags { get; set; }
		internal bool IsX { get { return Axis == AxisItem.X || Axis == AxisItem.AxisX; } }
	}

	public partial class Stripe
	{
		public double From { get; set; }
		public double To { get; set; }
		public Color Color { get; set; } = Color.LightYellow;
		public AxisItem Axis { get; set; }
		public int Series { get; set; }
		internal bool IsX { get { return Axis == AxisItem.X || Axis == AxisItem.AxisX; } }
	}

	/// <summary>A list whose indexer makes the items up to the index asked for.</summary>
	public partial class GrowingList<T> where T : new()
	{
		private readonly List<T> _items;
		private readonly Control _owner;
		internal GrowingList(List<T> items, Control owner) { _items = items; _owner = owner; }
		public T this[int index]
		{
			get
			{
				while (_items.Count <= index) _items.Add(new T());
				_owner.Invalidate();
				return _items[index];
			}
		}
		public int Count { get { return _items.Count; } }
		public void Clear() { _items.Clear(); _owner.Invalidate(); }
	}

	public partial class LegendBox
	{
		private readonly Core.Chart _core;
		private Docked _docked = Docked.Right;
		internal LegendBox(Core.Chart core) { _core = core; }
		/// <summary>
		/// In this stub, Alignment is only stored and has no effect on where the legend is drawn,
		/// whereas ChartFX uses it to place a docked legend box near, centred or far along its
		/// side.
		/// </summary>
		public ToolAlignment Alignment { get; set; }
		public Docked Docked
		{
			get { return _docked; }
			set
			{
				_docked = value;
				bool inside = (value & Docked.Interior) != 0;
				if (inside)
					_core.LegendPosition = (value & Docked.Left) != 0
						? ((value & Docked.Bottom) != 0 ? ZedGraph.LegendPos.InsideBotLeft : ZedGraph.LegendPos.InsideTopLeft)
						: ((value & Docked.Bottom) != 0 ? ZedGraph.LegendPos.InsideBotRight : ZedGraph.LegendPos.InsideTopRight);
				else if ((value & Docked.Left) != 0) _core.LegendPosition = ZedGraph.LegendPos.Left;
				else if ((value & Docked.Top) != 0) _core.LegendPosition = ZedGraph.LegendPos.Top;
				else if ((value & Docked.Bottom) != 0) _core.LegendPosition = ZedGraph.LegendPos.Bottom;
				else _core.LegendPosition = ZedGraph.LegendPos.Right;
				_core.Invalidate();
			}
		}
	}

	/// <summary>The chart's tool bar: its list of commands.</summary>
	public partial class ToolBarCommands
	{
		internal readonly List<string> Commands = new List<string>
		{
			"Open", "Save", "Copy", "Print", "Gallery", "Palette", "Axes", "Legend", "DataEditor", "Grid",
			"View3D", "Options", "Zoom", "Properties", "Members"
		};
		public void RemoveAt(int index, int count)
		{
			if (index < Commands.Count) Commands.RemoveRange(index, Math.Min(count, Commands.Count - index));
		}
	}

	public partial class Printer
	{
		private readonly Core.Printer _core;
		internal Printer(Core.Printer core) { _core = core; }
		public Margins Margins { get { return _core.Margins; } set { _core.Margins = value; } }
		public bool ForceColors { get { return _core.ForceColors; } set { _core.ForceColors = value; } }
		public Orientation Orientation
		{
			get { return _core.Orientation == Core.PageOrientation.Landscape ? Orientation.Landscape : Orientation.Portrait; }
			set { _core.Orientation = value == Orientation.Landscape ? Core.PageOrientation.Landscape : Core.PageOrientation.Portrait; }
		}
		public DialogResult PrintDialog() { return _core.PrintDialog(); }
		public DialogResult PageSetup() { return _core.PageSetup(); }
		public void PrintPreview() { _core.PrintPreview(); }
	}
}
