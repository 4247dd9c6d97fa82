/*
 * Shows a modal dialog for graph display settings and per-sensor colors. The constructor loads
 * current values from a new Configuration and from GraphPalettes into the controls. It fills the
 * grid from the saved user sensor colors, or from the full sensor code list when none are saved.
 * OK copies the controls back and calls SaveUserColors, which writes the grid to
 * usersensorcolors.xml and keeps the dialog open if a custom RGB entry is out of range. The reset
 * link deletes that file and closes with OK, and the two color buttons write their picks straight
 * into the configuration.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

using com.PrineRex.Shared.Sensors;
using com.PrineRex.Utilities;

namespace com.PrineRex.Graph
{
	public class GraphOptionsForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.Container components;

		private System.Windows.Forms.Button selectColorButton = new System.Windows.Forms.Button();
		private System.Windows.Forms.Button buttonOK;
		private System.Windows.Forms.Button buttonCancel;
		private System.Windows.Forms.TabPage tabPage1;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.CheckBox checkBox3D;
		private System.Windows.Forms.CheckBox checkBoxMarkers;
		private ErrorLogger _logger;
		private System.Windows.Forms.ComboBox comboBoxLegends;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button buttonEventColor;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ColorDialog colorDialog;
		private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog;
		private System.Windows.Forms.Label labelStripAlign;
		private System.Windows.Forms.ComboBox comboBoxStripAlign;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.ComboBox comboBoxPalette;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.ComboBox comboBoxParamColor;
		private System.Windows.Forms.CheckBox checkBoxAreaGraph;
		private System.Windows.Forms.Button buttonInterlaceColor;
		private System.Windows.Forms.CheckBox checkBoxInterlaced;
		private System.Windows.Forms.TabPage tabPageParamColors;
		private C1.Win.C1FlexGrid.C1FlexGrid c1FlexGridParamColors;
		private System.Windows.Forms.LinkLabel linkLabelHelp;
		private System.Windows.Forms.LinkLabel linkLabelResetParams;
		private System.Windows.Forms.CheckBox checkBoxForceColor;
		private ComboBox comboBoxGraphLineWidth;
		private Label label6;
		/// <summary>
		/// Each form builds its own Configuration from the logger. All loading in the constructor
		/// and all writes from the handlers go through this one instance.
		/// </summary>
		private Configuration _configuration;
		
		public GraphOptionsForm(ErrorLogger logger)
		{
			_logger = logger;
			_configuration = new Configuration(logger);
			
			InitializeComponent();
			
			FormsRelated.StandardFormSettings(this);


			comboBoxParamColor.Items.Add("Select Color based on Parameter");
			comboBoxParamColor.Items.Add("Use Theme Colors");
			// Item 0 means parameter-based colors and item 1 means theme colors. buttonOK_Click
			// maps this back by testing SelectedIndex == 0, so the two Add calls must keep this
			// order.
			if (_configuration.GRAPHOPTIONS.UseParamColors)
			{
				comboBoxParamColor.SelectedIndex = 0;
			}
			else
			{
				comboBoxParamColor.SelectedIndex = 1;
			}

			checkBoxForceColor.Checked = _configuration.GRAPHOPTIONS.ForceColorPrinting;
			checkBox3D.Checked = _configuration.GRAPHOPTIONS.Three_Dimensional_Effect;
			checkBoxMarkers.Checked = _configuration.GRAPHOPTIONS.Show_Markers;
			// The enum value is used directly as the item index, so the designer's item order
			// (Automatic, Show Always, Never Show) must match LegendMode. The same holds for
			// StripTitles and the strip alignment items.
			comboBoxLegends.SelectedIndex = (int)_configuration.GRAPHOPTIONS.ShowLegend;
			comboBoxStripAlign.SelectedIndex = (int)_configuration.GRAPHOPTIONS.StripTitlePosition;
			checkBoxAreaGraph.Checked = _configuration.GRAPHOPTIONS.AreaChart;

			comboBoxPalette.Items.AddRange(GraphPalettes.Palettes);
			comboBoxPalette.SelectedIndex = GraphPalettes.PaletteNum;

			checkBoxInterlaced.Checked = _configuration.GRAPHOPTIONS.Interlaced;
			buttonInterlaceColor.BackColor = _configuration.GRAPHOPTIONS.Interlace_Color;
			buttonEventColor.BackColor = _configuration.GRAPHOPTIONS.Event_Color;

			string sValue = "";
			sValue = "Red|Green|Blue|Black|Orange|Purple|Brown|Yellow|Tomato|PaleGreen|CadetBlue|Coral|Violet|SkyBlue";
			sValue += "|LightBlue|LightGray|LightYellow|LightCyan|DarkGray|Tan|MediumPurple|Khaki|Gold|Salmon|OrangeRed";
			sValue += "|Plum|LightSteelBlue|LightSeaGreen|Pink|Azure|AliceBlue|Moccasin|PowderBlue|LightCoral|LightSalmon|<NONE>";


			// Column 1 becomes a drop-down of these pipe-separated names. "<NONE>" is the only
			// entry that starts with "<", and SaveUserColors writes such an entry as an empty
			// colorname.
			c1FlexGridParamColors.Cols[1].ComboList = sValue;



			Sensors sensors = new Sensors();
			// Grid columns are 0 sensor name, 1 color name, 2 custom RGB text and 3 sensor code.
			// Row 0 is the header, so the row count is the number of sensors plus one.
			var slist = new SensorsList(SensorListPath.GetPath()).UserSensorColors;
			if (0 == slist.Count)
			{
				var codes = sensors.SensorCodes;
				c1FlexGridParamColors.Rows.Count = codes.Length + 1;
				for (int c = 0; c < codes.Length; ++c)
				{
					c1FlexGridParamColors.Rows[c + 1][0] = sensors.LookupSensorName(codes[c]);
					c1FlexGridParamColors.Rows[c + 1][3] = codes[c].ToString();
				}
			}
			else
			{
				c1FlexGridParamColors.Rows.Count = slist.Count + 1;
				int row = 1;
				foreach (int code in slist.Keys)
				{
					UserSensorColor uc = (UserSensorColor)slist[code];
					c1FlexGridParamColors.Rows[row][0] = uc.sensorname;
					if (uc.isvalid)
					{
						c1FlexGridParamColors.Rows[row][1] = uc.colorname;
						// colordata is read as "#RRGGBB", with hex pairs at offsets 1, 3 and 5.
						// For example "#FF8000" gives r=255, g=128, b=0, which is shown as
						// "Red=255 Green=128 Blue=000", the same fixed three-digit form
						// SaveUserColors parses back.
						if (uc.colordata.Length > 6)
						{
							int r = int.Parse(uc.colordata.Substring(1, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
							int g = int.Parse(uc.colordata.Substring(3, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
							int b = int.Parse(uc.colordata.Substring(5, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
							string sk = "Red=" + r.ToString("000") + " Green=" + g.ToString("000") + " Blue=" + b.ToString("000");
							c1FlexGridParamColors.Rows[row][2] = sk;
						}
					}
					c1FlexGridParamColors.Rows[row][3] = uc.sensor;
					row++;
				}
			}
			c1FlexGridParamColors.Sort(new SortColumnsSort());

			comboBoxGraphLineWidth.Items.Add("Thin");
			comboBoxGraphLineWidth.Items.Add("Medium");
			comboBoxGraphLineWidth.Items.Add("Thick");
			try
			{
				// This inverts buttonOK_Click's index*3+1: LineWidth 1, 4 and 7 map to Thin,
				// Medium and Thick. 0 gives (−1)/3 = 0 because integer division truncates toward
				// zero, and negatives are clamped to 0. A width of 10 or more gives an index past
				// the three items, so the setter throws and the catch selects Medium.
				int index = (_configuration.GRAPHOPTIONS.LineWidth - 1) / 3;
				if (index < 0)
					index = 0;
				comboBoxGraphLineWidth.SelectedIndex = index;
			}
			catch
			{
				comboBoxGraphLineWidth.SelectedIndex = 1;	// 'medium'
			}
		}

		/// <summary>
		/// Builds one &lt;p&gt; element per data row with the sensor code, name, color name and RGB
		/// hex. ok becomes true once any row has a color name or RGB cell set. The file is written
		/// only when ok is true and no component is out of range. Returns false only on an
		/// out-of-range component.
		/// </summary>
		protected bool SaveUserColors()
		{
			// convert data to xml format, save to USERCOLORNAME		
			// if no custom colors, DON'T create file or user won't know to use default
			
			System.Text.StringBuilder bld = new System.Text.StringBuilder();

			bld.Append("<colors>");
			bool err = false;
			bool ok = false;
			for (int row = 1; row < c1FlexGridParamColors.Rows.Count; row++)
			{
				bld.Append("<p sensorcode=\"" + c1FlexGridParamColors.Rows[row][3].ToString() + "\" ");
				bld.Append("sensorname=\"" + c1FlexGridParamColors.Rows[row][0].ToString() + "\" ");
				if (c1FlexGridParamColors.Rows[row][1] == null)
				{
					bld.Append("colorname=\"\" ");
				}
				else
				{
					ok = true;
					if (c1FlexGridParamColors.Rows[row][1].ToString().StartsWith("<"))
						bld.Append("colorname=\"\" ");
					else
						bld.Append("colorname=\"" + c1FlexGridParamColors.Rows[row][1].ToString() + "\" ");
				}
				if (c1FlexGridParamColors.Rows[row][2] == null)
				{
					bld.Append("colorrgb=\"\" ");
				}
				else
				{
					// If a substring or parse throws, the catch swallows it and that row gets no
					// colorrgb attribute. ok has already been set to true by then, and err is not
					// set.
					try
					{
						ok = true;
						// Each value is the three characters after its key in the lowercased text.
						// For example "Red=255 Green=128 Blue=000" gives 255, 128 and 0, which
						// become "#FF8000". A missing key leaves that component at 0.
						string color = c1FlexGridParamColors.Rows[row][2].ToString().ToLower();
						string s = "";
						int r = 0, g = 0, b = 0;
						int index;
						index = color.IndexOf("red=");
						if (index >= 0)
						{
							r = int.Parse(color.Substring(index + 4, 3));
						}
						index = color.IndexOf("green=");
						if (index >= 0)
						{
							g = int.Parse(color.Substring(index + 6, 3));
						}
						index = color.IndexOf("blue=");
						if (index >= 0)
						{
							b = int.Parse(color.Substring(index + 5, 3));
						}
						if ((r > 255) || (r < 0))
							err = true;
						if ((g > 255) || (g < 0))
							err = true;
						if ((b > 255) || (b < 0))
							err = true;
						s = "#" + r.ToString("X2") + g.ToString("X2") + b.ToString("X2");
						bld.Append("colorrgb=\"" + s + "\" ");
					}
					catch
					{
					}
				}

				bld.Append("></p>");
			}
			bld.Append("</colors>");

			// When ok is false, nothing is written and any existing file is left as it is.
			if (ok && !err)
			{
				string s = SensorListPath.GetPath() + "usersensorcolors.xml";
				if (!System.IO.Directory.Exists(SensorListPath.GetPath()))
				{
					System.IO.Directory.CreateDirectory(SensorListPath.GetPath());
				}
				PrineRex.Utilities.FileRelated.WriteTextFile(s, bld.ToString(), false);
			}

			if (err)
				MessageBox.Show("Custom colors must be in format R=000 G=000 B=000, 3 digits each, with leading zeros and between 0 and 255.", "Entry Error", MessageBoxButtons.OK);

			return !err;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GraphOptionsForm));
			this.buttonOK = new System.Windows.Forms.Button();
			this.buttonCancel = new System.Windows.Forms.Button();
			this.tabPage1 = new System.Windows.Forms.TabPage();
			this.comboBoxGraphLineWidth = new System.Windows.Forms.ComboBox();
			this.label6 = new System.Windows.Forms.Label();
			this.checkBoxForceColor = new System.Windows.Forms.CheckBox();
			this.buttonInterlaceColor = new System.Windows.Forms.Button();
			this.checkBoxInterlaced = new System.Windows.Forms.CheckBox();
			this.checkBoxAreaGraph = new System.Windows.Forms.CheckBox();
			this.label5 = new System.Windows.Forms.Label();
			this.comboBoxParamColor = new System.Windows.Forms.ComboBox();
			this.label4 = new System.Windows.Forms.Label();
			this.comboBoxPalette = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.labelStripAlign = new System.Windows.Forms.Label();
			this.comboBoxStripAlign = new System.Windows.Forms.ComboBox();
			this.label2 = new System.Windows.Forms.Label();
			this.buttonEventColor = new System.Windows.Forms.Button();
			this.label1 = new System.Windows.Forms.Label();
			this.comboBoxLegends = new System.Windows.Forms.ComboBox();
			this.checkBoxMarkers = new System.Windows.Forms.CheckBox();
			this.checkBox3D = new System.Windows.Forms.CheckBox();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabPageParamColors = new System.Windows.Forms.TabPage();
			this.c1FlexGridParamColors = new C1.Win.C1FlexGrid.C1FlexGrid();
			this.colorDialog = new System.Windows.Forms.ColorDialog();
			this.folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
			this.linkLabelHelp = new System.Windows.Forms.LinkLabel();
			this.linkLabelResetParams = new System.Windows.Forms.LinkLabel();
			this.tabPage1.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.tabPageParamColors.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.c1FlexGridParamColors)).BeginInit();
			this.SuspendLayout();
			// 
			// buttonOK
			// 
			this.buttonOK.Location = new System.Drawing.Point(708, 518);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(90, 34);
			this.buttonOK.TabIndex = 3;
			this.buttonOK.Text = "OK";
			this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
			// 
			// buttonCancel
			// 
			this.buttonCancel.Location = new System.Drawing.Point(610, 518);
			this.buttonCancel.Name = "buttonCancel";
			this.buttonCancel.Size = new System.Drawing.Size(90, 34);
			this.buttonCancel.TabIndex = 2;
			this.buttonCancel.Text = "Cancel";
			this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
			// 
			// tabPage1
			// 
			this.tabPage1.Controls.Add(this.comboBoxGraphLineWidth);
			this.tabPage1.Controls.Add(this.label6);
			this.tabPage1.Controls.Add(this.checkBoxForceColor);
			this.tabPage1.Controls.Add(this.buttonInterlaceColor);
			this.tabPage1.Controls.Add(this.checkBoxInterlaced);
			this.tabPage1.Controls.Add(this.checkBoxAreaGraph);
			this.tabPage1.Controls.Add(this.label5);
			this.tabPage1.Controls.Add(this.comboBoxParamColor);
			this.tabPage1.Controls.Add(this.label4);
			this.tabPage1.Controls.Add(this.comboBoxPalette);
			this.tabPage1.Controls.Add(this.label3);
			this.tabPage1.Controls.Add(this.labelStripAlign);
			this.tabPage1.Controls.Add(this.comboBoxStripAlign);
			this.tabPage1.Controls.Add(this.label2);
			this.tabPage1.Controls.Add(this.buttonEventColor);
			this.tabPage1.Controls.Add(this.label1);
			this.tabPage1.Controls.Add(this.comboBoxLegends);
			this.tabPage1.Controls.Add(this.checkBoxMarkers);
			this.tabPage1.Controls.Add(this.checkBox3D);
			this.tabPage1.Location = new System.Drawing.Point(4, 22);
			this.tabPage1.Name = "tabPage1";
			this.tabPage1.Size = new System.Drawing.Size(856, 447);
			this.tabPage1.TabIndex = 0;
			this.tabPage1.Text = "Graphing";
			this.tabPage1.UseVisualStyleBackColor = true;
			this.tabPage1.Click += new System.EventHandler(this.tabPage1_Click);
			// 
			// comboBoxGraphLineWidth
			// 
			this.comboBoxGraphLineWidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxGraphLineWidth.Location = new System.Drawing.Point(236, 345);
			this.comboBoxGraphLineWidth.Name = "comboBoxGraphLineWidth";
			this.comboBoxGraphLineWidth.Size = new System.Drawing.Size(173, 24);
			this.comboBoxGraphLineWidth.TabIndex = 19;
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point(34, 348);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(196, 19);
			this.label6.TabIndex = 16;
			this.label6.Text = "Graph Line Width";
			// 
			// checkBoxForceColor
			// 
			this.checkBoxForceColor.AutoSize = true;
			this.checkBoxForceColor.Location = new System.Drawing.Point(37, 313);
			this.checkBoxForceColor.Name = "checkBoxForceColor";
			this.checkBoxForceColor.Size = new System.Drawing.Size(203, 21);
			this.checkBoxForceColor.TabIndex = 15;
			this.checkBoxForceColor.Text = "Always print graphs in color";
			this.checkBoxForceColor.UseVisualStyleBackColor = true;
			// 
			// buttonInterlaceColor
			// 
			this.buttonInterlaceColor.Location = new System.Drawing.Point(236, 270);
			this.buttonInterlaceColor.Name = "buttonInterlaceColor";
			this.buttonInterlaceColor.Size = new System.Drawing.Size(173, 28);
			this.buttonInterlaceColor.TabIndex = 14;
			this.buttonInterlaceColor.Click += new System.EventHandler(this.buttonInterlaceColor_Click);
			// 
			// checkBoxInterlaced
			// 
			this.checkBoxInterlaced.AutoSize = true;
			this.checkBoxInterlaced.Location = new System.Drawing.Point(37, 276);
			this.checkBoxInterlaced.Name = "checkBoxInterlaced";
			this.checkBoxInterlaced.Size = new System.Drawing.Size(162, 21);
			this.checkBoxInterlaced.TabIndex = 13;
			this.checkBoxInterlaced.Text = "Interlaced, Set Color:";
			this.checkBoxInterlaced.UseVisualStyleBackColor = true;
			// 
			// checkBoxAreaGraph
			// 
			this.checkBoxAreaGraph.AutoSize = true;
			this.checkBoxAreaGraph.Location = new System.Drawing.Point(236, 16);
			this.checkBoxAreaGraph.Name = "checkBoxAreaGraph";
			this.checkBoxAreaGraph.Size = new System.Drawing.Size(111, 21);
			this.checkBoxAreaGraph.TabIndex = 1;
			this.checkBoxAreaGraph.Text = "Area Graphs";
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(34, 241);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(196, 20);
			this.label5.TabIndex = 11;
			this.label5.Text = "Parameter Color Scheme:";
			// 
			// comboBoxParamColor
			// 
			this.comboBoxParamColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxParamColor.FormattingEnabled = true;
			this.comboBoxParamColor.Location = new System.Drawing.Point(236, 237);
			this.comboBoxParamColor.Name = "comboBoxParamColor";
			this.comboBoxParamColor.Size = new System.Drawing.Size(387, 24);
			this.comboBoxParamColor.TabIndex = 12;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(34, 205);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(196, 20);
			this.label4.TabIndex = 9;
			this.label4.Text = "Color Scheme for Graphs:";
			// 
			// comboBoxPalette
			// 
			this.comboBoxPalette.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxPalette.FormattingEnabled = true;
			this.comboBoxPalette.Location = new System.Drawing.Point(236, 201);
			this.comboBoxPalette.Name = "comboBoxPalette";
			this.comboBoxPalette.Size = new System.Drawing.Size(173, 24);
			this.comboBoxPalette.TabIndex = 10;
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(34, 390);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(610, 45);
			this.label3.TabIndex = 18;
			this.label3.Text = "* Changes to graph options will not take effect until a new graph is created.  Us" +
    "e the advanced options toolbar in the graph window to make changes dynamically.";
			// 
			// labelStripAlign
			// 
			this.labelStripAlign.Location = new System.Drawing.Point(34, 166);
			this.labelStripAlign.Name = "labelStripAlign";
			this.labelStripAlign.Size = new System.Drawing.Size(182, 19);
			this.labelStripAlign.TabIndex = 7;
			this.labelStripAlign.Text = "Strip Graph Title:";
			// 
			// comboBoxStripAlign
			// 
			this.comboBoxStripAlign.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxStripAlign.Items.AddRange(new object[] {
            "On Axis",
            "On Graph"});
			this.comboBoxStripAlign.Location = new System.Drawing.Point(236, 163);
			this.comboBoxStripAlign.Name = "comboBoxStripAlign";
			this.comboBoxStripAlign.Size = new System.Drawing.Size(173, 24);
			this.comboBoxStripAlign.TabIndex = 8;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(34, 91);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(196, 19);
			this.label2.TabIndex = 3;
			this.label2.Text = "Event line color:";
			// 
			// buttonEventColor
			// 
			this.buttonEventColor.Location = new System.Drawing.Point(236, 85);
			this.buttonEventColor.Name = "buttonEventColor";
			this.buttonEventColor.Size = new System.Drawing.Size(173, 28);
			this.buttonEventColor.TabIndex = 4;
			this.buttonEventColor.Click += new System.EventHandler(this.buttonEventColor_Click);
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(34, 129);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(196, 21);
			this.label1.TabIndex = 5;
			this.label1.Text = "Show Legend:";
			// 
			// comboBoxLegends
			// 
			this.comboBoxLegends.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxLegends.Items.AddRange(new object[] {
            "Automatic",
            "Show Always",
            "Never Show"});
			this.comboBoxLegends.Location = new System.Drawing.Point(236, 126);
			this.comboBoxLegends.Name = "comboBoxLegends";
			this.comboBoxLegends.Size = new System.Drawing.Size(173, 24);
			this.comboBoxLegends.TabIndex = 6;
			// 
			// checkBoxMarkers
			// 
			this.checkBoxMarkers.AutoSize = true;
			this.checkBoxMarkers.Location = new System.Drawing.Point(37, 16);
			this.checkBoxMarkers.Name = "checkBoxMarkers";
			this.checkBoxMarkers.Size = new System.Drawing.Size(119, 21);
			this.checkBoxMarkers.TabIndex = 0;
			this.checkBoxMarkers.Text = "Show Markers";
			// 
			// checkBox3D
			// 
			this.checkBox3D.AutoSize = true;
			this.checkBox3D.Location = new System.Drawing.Point(37, 53);
			this.checkBox3D.Name = "checkBox3D";
			this.checkBox3D.Size = new System.Drawing.Size(110, 21);
			this.checkBox3D.TabIndex = 2;
			this.checkBox3D.Text = "Show as 3-D";
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabPage1);
			this.tabControl1.Controls.Add(this.tabPageParamColors);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Top;
			this.tabControl1.ItemSize = new System.Drawing.Size(58, 18);
			this.tabControl1.Location = new System.Drawing.Point(0, 0);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(864, 473);
			this.tabControl1.TabIndex = 4;
			// 
			// tabPageParamColors
			// 
			this.tabPageParamColors.Controls.Add(this.c1FlexGridParamColors);
			this.tabPageParamColors.Location = new System.Drawing.Point(4, 22);
			this.tabPageParamColors.Name = "tabPageParamColors";
			this.tabPageParamColors.Size = new System.Drawing.Size(856, 447);
			this.tabPageParamColors.TabIndex = 1;
			this.tabPageParamColors.Text = "Parameter Colors";
			this.tabPageParamColors.UseVisualStyleBackColor = true;
			// 
			// c1FlexGridParamColors
			// 
			this.c1FlexGridParamColors.AllowResizing = C1.Win.C1FlexGrid.AllowResizingEnum.None;
			this.c1FlexGridParamColors.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
			this.c1FlexGridParamColors.ColumnInfo = resources.GetString("c1FlexGridParamColors.ColumnInfo");
			this.c1FlexGridParamColors.Dock = System.Windows.Forms.DockStyle.Fill;
			this.c1FlexGridParamColors.ExtendLastCol = true;
			this.c1FlexGridParamColors.Location = new System.Drawing.Point(0, 0);
			this.c1FlexGridParamColors.Name = "c1FlexGridParamColors";
			this.c1FlexGridParamColors.Rows.DefaultSize = 19;
			this.c1FlexGridParamColors.Size = new System.Drawing.Size(856, 447);
			this.c1FlexGridParamColors.TabIndex = 0;
			// 
			// linkLabelHelp
			// 
			this.linkLabelHelp.AutoSize = true;
			this.linkLabelHelp.Location = new System.Drawing.Point(46, 528);
			this.linkLabelHelp.Name = "linkLabelHelp";
			this.linkLabelHelp.Size = new System.Drawing.Size(37, 17);
			this.linkLabelHelp.TabIndex = 0;
			this.linkLabelHelp.TabStop = true;
			this.linkLabelHelp.Text = "Help";
			this.linkLabelHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelHelp_LinkClicked);
			// 
			// linkLabelResetParams
			// 
			this.linkLabelResetParams.AutoSize = true;
			this.linkLabelResetParams.Location = new System.Drawing.Point(189, 528);
			this.linkLabelResetParams.Name = "linkLabelResetParams";
			this.linkLabelResetParams.Size = new System.Drawing.Size(159, 17);
			this.linkLabelResetParams.TabIndex = 1;
			this.linkLabelResetParams.TabStop = true;
			this.linkLabelResetParams.Text = "Reset Parameter Colors";
			this.linkLabelResetParams.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabelResetParams_LinkClicked);
			// 
			// GraphOptionsForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(864, 624);
			this.ControlBox = false;
			this.Controls.Add(this.linkLabelResetParams);
			this.Controls.Add(this.linkLabelHelp);
			this.Controls.Add(this.buttonCancel);
			this.Controls.Add(this.buttonOK);
			this.Controls.Add(this.tabControl1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "GraphOptionsForm";
			this.Text = "Options";
			this.tabPage1.ResumeLayout(false);
			this.tabPage1.PerformLayout();
			this.tabControl1.ResumeLayout(false);
			this.tabPageParamColors.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.c1FlexGridParamColors)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		/// <summary>
		/// The settings are assigned to the configuration before the colors are saved. A false
		/// result from SaveUserColors returns before DialogResult is set, so the dialog stays open
		/// for correction with those assignments already made. An exception is logged and the
		/// dialog still closes with OK.
		/// </summary>
		private void buttonOK_Click(object sender, System.EventArgs e)
		{
			try
			{
				_configuration.GRAPHOPTIONS.Three_Dimensional_Effect = checkBox3D.Checked;
				_configuration.GRAPHOPTIONS.Show_Markers = checkBoxMarkers.Checked;
				_configuration.GRAPHOPTIONS.ShowLegend = (GraphOptions.LegendMode)comboBoxLegends.SelectedIndex;
				_configuration.GRAPHOPTIONS.StripTitlePosition = (GraphOptions.StripTitles)comboBoxStripAlign.SelectedIndex;
				_configuration.GRAPHOPTIONS.UseParamColors = comboBoxParamColor.SelectedIndex == 0;
				_configuration.GRAPHOPTIONS.AreaChart = checkBoxAreaGraph.Checked;
				_configuration.GRAPHOPTIONS.Interlaced = checkBoxInterlaced.Checked;
				_configuration.GRAPHOPTIONS.ForceColorPrinting = checkBoxForceColor.Checked;
				// Maps Thin, Medium and Thick to 1, 4 and 7, the inverse of the constructor's
				// (LineWidth − 1) / 3.
				_configuration.GRAPHOPTIONS.LineWidth = (comboBoxGraphLineWidth.SelectedIndex * 3) + 1;
				// The palette choice goes to the static GraphPalettes.PaletteNum rather than to
				// _configuration.
				GraphPalettes.PaletteNum = comboBoxPalette.SelectedIndex;

				if (!SaveUserColors())
				{
					return;
				}
			}
			catch (Exception ex)
			{
				_logger.Add("Unable to save configuration", ex, ErrorLogger.ErrorType.Error, "Options");
			}
			DialogResult = DialogResult.OK;
		}

		private void buttonCancel_Click(object sender, System.EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// The picked color goes into the configuration as soon as the color dialog returns OK, not
		/// in buttonOK_Click.
		/// </summary>
		private void buttonEventColor_Click(object sender, System.EventArgs e)
		{
			DialogResult dr = colorDialog.ShowDialog(this);
			if (DialogResult.OK == dr)
			{
				Color c = colorDialog.Color;
				buttonEventColor.BackColor = c;
				_configuration.GRAPHOPTIONS.Event_Color = c;
			}
		}

		private void buttonInterlaceColor_Click(object sender, System.EventArgs e)
		{
			DialogResult dr = colorDialog.ShowDialog(this);
			if (DialogResult.OK == dr)
			{
				Color c = colorDialog.Color;
				buttonInterlaceColor.BackColor = c;
				_configuration.GRAPHOPTIONS.Interlace_Color = c;
			}
		}

		private void linkLabelHelp_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			Assistant a = new Assistant("help_graphoptions.rtf");
			a.ShowDialog();
		}

		/// <summary>
		/// FileInfo.Delete does not throw when the file is absent, and any other failure is
		/// ignored. After confirming, the dialog closes with OK without running buttonOK_Click, so
		/// the other settings shown are not copied back.
		/// </summary>
		private void linkLabelResetParams_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			DialogResult dr = MessageBox.Show("Are you sure you want to remove all custom defined parameter colors? There is no undo.", "Confirm", MessageBoxButtons.YesNoCancel);
			if (DialogResult.Yes == dr)
			{
				try
				{
					System.IO.FileInfo fi = new System.IO.FileInfo(SensorListPath.GetPath() + "usersensorcolors.xml");
					fi.Delete();
				}
				catch
				{
				}
				DialogResult = DialogResult.OK;
			}
		}

		private void tabPage1_Click(object sender, EventArgs e)
		{

		}
	}
}
