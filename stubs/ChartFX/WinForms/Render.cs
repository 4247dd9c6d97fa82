// Stand-in for ChartFX (ChartFX.WinForms.Chart): the drawing, handed on to ZedGraph. Each pane becomes a ZedGraph
// GraphPane (stacked in one column); each Y axis in use becomes a ZedGraph Y or Y2 axis.
using System;
using System.Collections.Generic;
using System.Drawing;
using ZedGraph;
using WrapperLine = SoftwareFX.ChartFX.Wrapper.ConstantLine;
using WrapperStripe = SoftwareFX.ChartFX.Wrapper.Stripe;

namespace ChartFX.WinForms
{
	public partial class Chart
	{
		/// <summary>Draws the chart into rect. onscreen keeps the drawn scales for PixelToValue.</summary>
		internal void Render(Graphics g, Rectangle rect, bool onscreen)
		{
			List<Pane> panes = new List<Pane>();
			foreach (Pane p in Panes)
				if (panes.Count == 0 || Series.Exists(s => s.Visible && s.Pane == p))
					panes.Add(p);

			MasterPane master = new MasterPane("", rect);
			master.PaneList.Clear();
			master.Margin.All = 2;
			master.InnerPaneGap = 2;
			master.Border.IsVisible = false;
			// Only the first title is drawn, at a fixed 14-point size, and its Alignment, Font and
			// TextColor are ignored; ChartFX draws every title in the collection with its own
			// settings.
			string title = Titles.Count > 0 ? Titles[0].Text : "";
			master.Title.Text = title;
			master.Title.IsVisible = title.Length > 0;
			master.Title.FontSpec.Size = 14;
			master.Legend.IsVisible = false;

			Dictionary<Axis, ZedGraph.Axis> drawn = new Dictionary<Axis, ZedGraph.Axis>();
			List<GraphPane> built = new List<GraphPane>();
			for (int i = 0; i < panes.Count; i++)
			{
				GraphPane gp = BuildPane(panes[i], i == 0, i == panes.Count - 1, drawn);
				master.Add(gp);
				built.Add(gp);
			}
			// Every pane gets an equal share of the height, because Pane.Proportion is never read,
			// whereas ChartFX sizes panes by their proportions.
			master.SetLayout(g, PaneLayout.SingleColumn);
			master.AxisChange(g);
			master.Draw(g);

			foreach (KeyValuePair<Axis, ZedGraph.Axis> a in drawn)
			{
				a.Key.ShownMin = a.Value.Scale.Min;
				a.Key.ShownMax = a.Value.Scale.Max;
				if (onscreen) a.Key.ShownScale = a.Value.Scale;
			}
			AxisX.ShownMin = built[0].XAxis.Scale.Min;
			AxisX.ShownMax = built[0].XAxis.Scale.Max;
			if (onscreen) AxisX.ShownScale = built[0].XAxis.Scale;
		}

		private static SymbolType Symbol(MarkerShape m)
		{
			switch (m)
			{
				case MarkerShape.None: return SymbolType.None;
				case MarkerShape.Rect: case MarkerShape.Square: case MarkerShape.Cube: return SymbolType.Square;
				case MarkerShape.Diamond: return SymbolType.Diamond;
				case MarkerShape.Triangle: case MarkerShape.UpTriangle: case MarkerShape.UpPyramid: return SymbolType.Triangle;
				case MarkerShape.DownTriangle: case MarkerShape.TruncatedCone: return SymbolType.TriangleDown;
				case MarkerShape.Cross: return SymbolType.Plus;
				case MarkerShape.X: return SymbolType.XCross;
				case MarkerShape.Pentagon: case MarkerShape.Hexagon: case MarkerShape.Dodecahedron: return SymbolType.Star;
				default: return SymbolType.Circle;
			}
		}

		private void SetupAxis(ZedGraph.Axis za, Axis a, bool showtitle)
		{
			za.IsVisible = a.Visible;
			za.Title.Text = showtitle ? a.Title.Text : "";
			za.Title.IsVisible = showtitle && a.Title.Text.Length > 0;
			if (a.Font != null)
			{
				za.Title.FontSpec.Family = a.Font.FontFamily.Name;
				za.Title.FontSpec.Size = a.Font.SizeInPoints * 1.5f;
			}
			za.MajorGrid.IsVisible = a.Grids.Major;
			za.MajorGrid.Color = Color.LightGray;
			za.MajorGrid.DashOff = 0;
			switch (a.LabelsFormat.Format)
			{
				case AxisFormat.Date: case AxisFormat.DateTime: case AxisFormat.Time:
					za.Type = AxisType.Date;
					string fmt = a.LabelsFormat.CustomFormat;
					if (string.IsNullOrEmpty(fmt))
						fmt = a.LabelsFormat.Format == AxisFormat.Date ? "d" : a.LabelsFormat.Format == AxisFormat.Time ? "t" : "g";
					za.Scale.Format = fmt;
					break;
				default:
					za.Type = AxisType.Linear;
					if (!string.IsNullOrEmpty(a.LabelsFormat.CustomFormat)) za.Scale.Format = a.LabelsFormat.CustomFormat;
					break;
			}
			if (a.MinSet) za.Scale.Min = a.MinValue;
			else if (a.ForceZero && !a.IsX)
			{
				double lo, hi;
				DataRange(a, out lo, out hi);
				if (lo >= 0) za.Scale.Min = 0;
			}
			if (a.MaxSet) za.Scale.Max = a.MaxValue;
			if (!double.IsNaN(a.Step) && a.Step > 0) za.Scale.MajorStep = a.Step;
		}

		private GraphPane BuildPane(Pane pane, bool first, bool last, Dictionary<Axis, ZedGraph.Axis> drawn)
		{
			GraphPane gp = new GraphPane();
			gp.Border.IsVisible = false;
			gp.Title.Text = pane.Title.Text;
			gp.Title.IsVisible = pane.Title.Text.Length > 0;
			gp.Title.FontSpec.Size = 11;
			gp.Legend.IsVisible = first && LegendBox.Visible;
			gp.Legend.Position = LegendPosition;
			SetupAxis(gp.XAxis, AxisX, last);
			if (!double.IsNaN(ZoomMin)) { gp.XAxis.Scale.Min = ZoomMin; gp.XAxis.Scale.Max = ZoomMax; }
			gp.XAxis.Scale.IsVisible = AxisX.Visible;

			List<SeriesAttributes> series = Series.FindAll(s => s.Visible && s.Values.Count > 0 &&
				(s.Pane == pane || (s.Pane == null && first)));
			List<Axis> yaxes = new List<Axis>();
			if (first) yaxes.Add(AxisY);
			foreach (SeriesAttributes s in series)
				if (!yaxes.Contains(s.AxisY)) yaxes.Add(s.AxisY);
			if (yaxes.Count == 0) yaxes.Add(pane.AxisY);

			gp.YAxisList.Clear();
			gp.Y2AxisList.Clear();
			Dictionary<Axis, int> index = new Dictionary<Axis, int>();
			foreach (Axis a in yaxes)
			{
				ZedGraph.Axis za;
				if (a.Position == AxisPosition.Far)
				{
					Y2Axis y2 = new Y2Axis(a.Title.Text);
					index[a] = gp.Y2AxisList.Count;
					gp.Y2AxisList.Add(y2);
					za = y2;
				}
				else
				{
					YAxis y = new YAxis(a.Title.Text);
					index[a] = gp.YAxisList.Count;
					gp.YAxisList.Add(y);
					za = y;
				}
				SetupAxis(za, a, true);
				za.MajorGrid.IsVisible = a.Grids.Major && a.Position != AxisPosition.Far;
				za.MajorTic.IsOpposite = false;
				za.MinorTic.IsOpposite = false;
				if (a.Grids.Interlaced) gp.Chart.Fill = new Fill(Color.White, a.Grids.InterlacedColor, 90f);
				drawn[a] = za;
			}
			if (gp.YAxisList.Count == 0) gp.YAxisList.Add(new YAxis { IsVisible = false });
			if (gp.Y2AxisList.Count == 0) gp.Y2AxisList.Add(new Y2Axis { IsVisible = false });

			foreach (SeriesAttributes s in series)
			{
				int n = s.Values.Count;
				double[] x = new double[n], y = new double[n];
				for (int i = 0; i < n; i++)
				{
					x[i] = s.XValues != null && i < s.XValues.Count ? s.XValues[i] : i + 1;
					y[i] = s.Values[i];
				}
				Gallery gal = s.Gallery ?? Gallery;
				string label = s.Text ?? "";
				Color color = s.Color;
				CurveItem curve;
				if (gal == Gallery.Bar)
				{
					BarItem bar = gp.AddBar(label, x, y, color);
					bar.Bar.Fill = new Fill(color);
					bar.Bar.Border.IsVisible = s.Border;
					curve = bar;
				}
				else
				{
					LineItem li = gp.AddCurve(label, x, y, color, Symbol(s.MarkerShape));
					li.Line.Width = Math.Max(1, (int)s.Line.Width);
					li.Line.Style = s.Line.Style;
					li.Symbol.Size = Math.Max(3, s.MarkerSize * 2);
					li.Symbol.Fill = new Fill(color);
					if (gal == Gallery.Scatter)
					{
						li.Line.IsVisible = false;
						if (li.Symbol.Type == SymbolType.None) li.Symbol.Type = SymbolType.Circle;
					}
					else if (gal == Gallery.Area)
						li.Line.Fill = new Fill(Color.FromArgb(110, color));
					else if (gal == Gallery.Step)
						li.Line.StepType = StepType.ForwardStep;
					curve = li;
				}
				Axis ya = s.AxisY;
				curve.IsY2Axis = ya.Position == AxisPosition.Far;
				curve.YAxisIndex = index.ContainsKey(ya) ? index[ya] : 0;
			}

			foreach (WrapperStripe st in Stripes)
			{
				if (!st.IsX && !first) continue;
				double lo = Math.Min(st.From, st.To), hi = Math.Max(st.From, st.To);
				BoxObj box = st.IsX
					? new BoxObj(lo, 0, hi - lo, 1, Color.Empty, st.Color)
					: new BoxObj(0, hi, 1, hi - lo, Color.Empty, st.Color);
				box.Location.CoordinateFrame = st.IsX ? CoordType.XScaleYChartFraction : CoordType.XChartFractionYScale;
				box.Fill = new Fill(Color.FromArgb(150, st.Color));
				box.Border.IsVisible = false;
				box.ZOrder = ZOrder.E_BehindCurves;
				box.IsClippedToChartRect = true;
				gp.GraphObjList.Add(box);
			}
			foreach (WrapperLine cl in ConstantLines)
			{
				if (!cl.IsX && !first) continue;
				LineObj line = cl.IsX
					? new LineObj(cl.Color, cl.Value, 0, cl.Value, 1)
					: new LineObj(cl.Color, 0, cl.Value, 1, cl.Value);
				line.Location.CoordinateFrame = cl.IsX ? CoordType.XScaleYChartFraction : CoordType.XChartFractionYScale;
				line.Line.Width = Math.Max(1, cl.Width);
				line.Line.IsVisible = cl.Width > 0;
				line.IsClippedToChartRect = true;
				line.ZOrder = ZOrder.D_BehindAxis;
				gp.GraphObjList.Add(line);
				if (!string.IsNullOrEmpty(cl.Text))
				{
					TextObj text = cl.IsX
						? new TextObj(cl.Text, cl.Value, 0.02, CoordType.XScaleYChartFraction, AlignH.Left, AlignV.Top)
						: new TextObj(cl.Text, 0.01, cl.Value, CoordType.XChartFractionYScale, AlignH.Left, AlignV.Bottom);
					if (cl.IsX) text.FontSpec.Angle = -90;
					text.FontSpec.Size = 9;
					text.FontSpec.FontColor = cl.TextColor.IsEmpty ? cl.Color : cl.TextColor;
					text.FontSpec.Border.IsVisible = false;
					text.FontSpec.Fill.IsVisible = false;
					text.IsClippedToChartRect = true;
					gp.GraphObjList.Add(text);
				}
			}
			return gp;
		}
	}
}
