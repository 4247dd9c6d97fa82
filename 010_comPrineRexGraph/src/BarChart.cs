/*
 * Builds a window that draws one bar per row of a data table, taking each bar's legend name from
 * the first column and its value from the second. The constructor fills the chart, reads toolbar
 * visibility from the registry and applies legend and grid options from Configuration. The first
 * repaint then rescales the Y axis from an XML defaults file. Alarm lines and stripes can be added
 * from a dialog or a preset file, sharing index counters with helper code through ref parameters.
 * Edits set a dirty flag, and on closing the form offers to save the chart and writes toolbar
 * visibility back to the registry.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;
using System.Xml;

using System.Data;
using ChartFX.WinForms.Annotation;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;
using SoftwareFX.ChartFX.Wrapper;

namespace com.PrineRex.Graph
{
	/// <summary>
	/// Form that shows one bar for each row of a data table.
	/// </summary>
	public class BarChart : System.Windows.Forms.Form,IWSPCForm
	{
		/// <summary>
		/// Copies the legend names and colors collected in the constructor into arrays. On any
		/// exception both outputs are null and false is returned, so callers must check the result
		/// before using the arrays.
		/// </summary>
		public bool GetLegend(out string[] names, out Color[] colors)
		{
			names = null;
			colors = null;
			try
			{
				names = StringRelated.ArrayListToStringArray(_legenddata);
				colors = new Color[_legendcolors.Count];
				for(int i=0;i<_legendcolors.Count;i++)
					colors[i] = (Color)_legendcolors[i];
				return true;
			}
			catch {}
			names = null;
			colors = null;
			return false;
		}

		/// <summary>
		/// Attached to the chart in the constructor. Its toolbar visibility is saved on close, and
		/// any annotation in its list makes CheckDirty treat the chart as modified.
		/// </summary>
		private Annotations _chartannotations = new Annotations();

		/// <summary>
		/// In ViewReports mode a table with more rows than this hides the legend box; for example,
		/// 30 rows show no legend.
		/// </summary>
		public const int				MAXLINESFORINFRAMELEGEND	=	25;
		/// <summary>
		/// Sensor number read in the constructor and later passed to AutoAddAlarms; -1 means not
		/// yet set.
		/// </summary>
		private int		_primarysensornum = -1;
		private System.Windows.Forms.MainMenu mainMenu;
		private System.Windows.Forms.MenuItem menuFile;
		private System.Windows.Forms.MenuItem menuItemFileClose;
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.MenuItem menuItemFilePrint;
		private System.Windows.Forms.MenuItem menuItemFilePrintPreview;
		private System.Windows.Forms.MenuItem menuItemFilePrintSetup;
		private System.Windows.Forms.MenuItem menuToolbars;
		private System.Windows.Forms.MenuItem menuItemToolbarAdvancedOptions;
		private System.Windows.Forms.MenuItem menuItemToolbarComments;
		private Chart chart1;
		private System.Windows.Forms.MenuItem menuEdit;
		private System.Windows.Forms.MenuItem menuItemCopyclipboard;
        private ErrorLogger _errorlogger;
		/// <summary>
		/// Parallel to _legenddata: entry i holds the color of the series for table row i.
		/// </summary>
		private System.Collections.ArrayList _legendcolors = new System.Collections.ArrayList();
		private System.Collections.ArrayList _legenddata = new System.Collections.ArrayList();
        private Axis [] _yaxis = null;
        /// <summary>
        /// Next free index into chart1.ConstantLines. AddAlarmLine and the alarm dialogs advance
        /// it, and Clear Alarms resets it to zero.
        /// </summary>
        private int _constantlinecount = 0;
		/// <summary>
		/// Next free stripe index, kept the same way as _constantlinecount.
		/// </summary>
		private int _striplinecount = 0;
		private System.Windows.Forms.MenuItem menuItemSaveAs;
		private System.Windows.Forms.MenuItem menuItemGraph;
		private Configuration _configuration;
		private System.Windows.Forms.MenuItem menuItemGraphEditTitle;
		private System.Windows.Forms.MenuItem menuItemGraphSaveGraphFile;
		private System.Windows.Forms.MenuItem menuItemEditAddAlarms;
		private System.Windows.Forms.MenuItem menuItemGraphClearAlarms;
		private Notes _notes;
		private DataTable _table;

		public BarChart(ErrorLogger logger,DataTable table,string axisname,string title,Notes notes,RenderModeType op)
		{
			_table = table;
			_notes = notes;
			_errorlogger = logger;
			_configuration = new Configuration(logger);
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			FormsRelated.StandardFormSettings(this);
			this.Closing += new CancelEventHandler(BarChart_Closing);

			this.Text = "Bar Chart: "+title;
			this.chart1.Titles[0].Text = title;

			// The second column's name selects the extended property "Sensor_<name>", which must
			// hold an integer string; a missing or non-numeric value makes Int32.Parse throw out
			// of the constructor.
			string linename = table.Columns[1].ColumnName;
			int primarysensornum = Int32.Parse((string) table.ExtendedProperties["Sensor_"+linename]);
			if(_primarysensornum <0)
			{
				_primarysensornum = primarysensornum;
			}

            chart1.Palette = GraphPalettes.PaletteName;
			int rows = table.Rows.Count;
			// Opens one series per row with a single point each, so every bar is its own series
			// with its own color and legend entry.
			chart1.OpenData(COD.Values,rows,1);
			for(int i=0;i<rows;i++)
			{
				try
				{
					// The unboxing cast succeeds only when the cell holds a double; an int,
					// decimal or DBNull cell throws, and that bar is drawn at zero.
					double j = (double)table.Rows[i][1];
					chart1.Value[i,0]= j;
				}
				catch
				{
					chart1.Value[i,0]= 0;
				}
			}
			chart1.CloseData(COD.Values); 

			for (int i= 0; i < rows; i++)
			{
				SeriesAttributes s = chart1.Series[i];
				s.Gallery = Gallery.Bar;
				string name = table.Rows[i][0].ToString();
				// A row named "Zone*" is shown as "Zone(avg)".
				name = name.Replace("*","(avg)");
				s.Legend = name;
				_legenddata.Add(name);
				// Read after the series exists so the stored color matches the palette color the
				// chart assigned.
				_legendcolors.Add(s.Color);

			}

			chart1.RecalcScale();
			chart1.Extensions.Add(this._chartannotations);
			this._chartannotations.EnableUI = true;


			// Defaults to 1, so the toolbar shows when no setting is stored; BarChart_Closing
			// writes the current state back.
			int advoptions = (int) RegistryRelated.GetRENTALIXRegistryItem("AdvancedToolBar",1);
			chart1.ToolBar = (advoptions!=0);
			chart1.ContextMenus = false;
			menuItemToolbarAdvancedOptions.Checked = (advoptions != 0);

			int comments = (int) RegistryRelated.GetRENTALIXRegistryItem("CommentsToolBar",1);
			((ChartFX.WinForms.DockableBar)_chartannotations.ToolBar).Visible  = (comments != 0);
			menuItemToolbarComments.Checked = (comments != 0);
			chart1.Chart3D = _configuration.GRAPHOPTIONS.Three_Dimensional_Effect;

			chart1.AxisX.Visible = false;
            chart1.AxisY.Title.Text = axisname;
			chart1.ToolBarObj.RemoveAt(0,1);
			chart1.ToolBarObj.RemoveAt(3,1);
			chart1.ToolBarObj.RemoveAt(11,1);
			chart1.ToolBarObj.RemoveAt(12,1);
			chart1.Zoom = false;
			chart1.SerLegBox = true;

			EnableMenus();

			// Defers AutoScaleAxes to the first paint; ChartPostPaint runs it only once.
			this.chart1.PostPaint +=new WHEventHandler(ChartPostPaint);

			chart1.ChartFX7Object.AxesY[0].Grids.Interlaced = _configuration.GRAPHOPTIONS.Interlaced;
			chart1.ChartFX7Object.AxesY[0].Grids.InterlacedColor = _configuration.GRAPHOPTIONS.Interlace_Color;
			// The legend is turned off here and switched back on only by the Auto or Always mode;
			// Auto shows it just for two or more rows.
			chart1.SerLegBox = false;

			if(_configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.Auto)
			{
				// Auto still hides the legend for a single bar.
				if(rows >1)
					chart1.SerLegBox = true;
			}
			else if(_configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.Always)
			{
				chart1.SerLegBox = true;
			}
			chart1.SerLegBoxObj.Docked = Docked.Bottom;
			chart1.SerLegBoxObj.Alignment = ToolAlignment.Center;
			// Report viewing maximizes the window and drops the legend once the row count exceeds
			// MAXLINESFORINFRAMELEGEND.
			if(op == RenderModeType.ViewReports)
			{
				this.WindowState = FormWindowState.Maximized;
				if(rows > MAXLINESFORINFRAMELEGEND)
					chart1.SerLegBox = false;
			}


		}

		/// <summary>
		/// The _autoscaledaxes flag limits scaling to the first paint, so later repaints leave the
		/// axis range as it is.
		/// </summary>
		private void ChartPostPaint(object o, WHEventArgs e)
		{
			if(!_autoscaledaxes)
			{
				AutoScaleAxes();
				_autoscaledaxes = true;
			}
		}

        private bool _autoscaledaxes = false;
		private void EnableMenus()
		{
		}
		
		public Chart Chart
		{
			get
			{
				return this.chart1;
			}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BarChart));
			this.mainMenu = new System.Windows.Forms.MainMenu(this.components);
			this.menuFile = new System.Windows.Forms.MenuItem();
			this.menuItemSaveAs = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrint = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrintPreview = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrintSetup = new System.Windows.Forms.MenuItem();
			this.menuItemFileClose = new System.Windows.Forms.MenuItem();
			this.menuEdit = new System.Windows.Forms.MenuItem();
			this.menuItemCopyclipboard = new System.Windows.Forms.MenuItem();
			this.menuItemGraph = new System.Windows.Forms.MenuItem();
			this.menuItemEditAddAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemGraphEditTitle = new System.Windows.Forms.MenuItem();
			this.menuItemGraphSaveGraphFile = new System.Windows.Forms.MenuItem();
			this.menuItemGraphClearAlarms = new System.Windows.Forms.MenuItem();
			this.menuToolbars = new System.Windows.Forms.MenuItem();
			this.menuItemToolbarAdvancedOptions = new System.Windows.Forms.MenuItem();
			this.menuItemToolbarComments = new System.Windows.Forms.MenuItem();
			this.chart1 = new SoftwareFX.ChartFX.Wrapper.Chart();
			this.SuspendLayout();
			// 
			// mainMenu
			// 
			this.mainMenu.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuFile,
																					 this.menuEdit,
																					 this.menuItemGraph,
																					 this.menuToolbars});
			// 
			// menuFile
			// 
			this.menuFile.Index = 0;
			this.menuFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuItemSaveAs,
																					 this.menuItemFilePrint,
																					 this.menuItemFilePrintPreview,
																					 this.menuItemFilePrintSetup,
																					 this.menuItemFileClose});
			this.menuFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuFile.Text = "&File";
			// 
			// menuItemSaveAs
			// 
			this.menuItemSaveAs.Index = 0;
			this.menuItemSaveAs.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuItemSaveAs.Text = "Save As...";
			this.menuItemSaveAs.Click += new System.EventHandler(this.menuItemSaveAs_Click);
			// 
			// menuItemFilePrint
			// 
			this.menuItemFilePrint.Index = 1;
			this.menuItemFilePrint.MergeOrder = 2;
			this.menuItemFilePrint.Text = "&Print...";
			this.menuItemFilePrint.Click += new System.EventHandler(this.menuItemFilePrint_Click);
			// 
			// menuItemFilePrintPreview
			// 
			this.menuItemFilePrintPreview.Index = 2;
			this.menuItemFilePrintPreview.MergeOrder = 2;
			this.menuItemFilePrintPreview.Text = "Print Pre&view...";
			this.menuItemFilePrintPreview.Click += new System.EventHandler(this.menuItemFilePrintPreview_Click);
			// 
			// menuItemFilePrintSetup
			// 
			this.menuItemFilePrintSetup.Index = 3;
			this.menuItemFilePrintSetup.MergeOrder = 2;
			this.menuItemFilePrintSetup.Text = "Print &Setup...";
			this.menuItemFilePrintSetup.Click += new System.EventHandler(this.menuItemFilePrintSetup_Click);
			// 
			// menuItemFileClose
			// 
			this.menuItemFileClose.Index = 4;
			this.menuItemFileClose.MergeOrder = 3;
			this.menuItemFileClose.Text = "&Close";
			this.menuItemFileClose.Click += new System.EventHandler(this.menuItemFileClose_Click);
			// 
			// menuEdit
			// 
			this.menuEdit.Index = 1;
			this.menuEdit.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					 this.menuItemCopyclipboard});
			this.menuEdit.MergeOrder = 1;
			this.menuEdit.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuEdit.Text = "&Edit";
			// 
			// menuItemCopyclipboard
			// 
			this.menuItemCopyclipboard.Index = 0;
			this.menuItemCopyclipboard.Text = "&Copy to Clipboard";
			this.menuItemCopyclipboard.Click += new System.EventHandler(this.menuItemCopyClip_Click);
			// 
			// menuItemGraph
			// 
			this.menuItemGraph.Index = 2;
			this.menuItemGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						  this.menuItemEditAddAlarms,
																						  this.menuItemGraphEditTitle,
																						  this.menuItemGraphSaveGraphFile,
																						  this.menuItemGraphClearAlarms});
			this.menuItemGraph.MergeOrder = 3;
			this.menuItemGraph.Text = "&Graph";
			// 
			// menuItemEditAddAlarms
			// 
			this.menuItemEditAddAlarms.Index = 0;
			this.menuItemEditAddAlarms.Text = "&Add Alarms...";
			this.menuItemEditAddAlarms.Click += new System.EventHandler(this.menuItemEditAddAlarms_Click);
			// 
			// menuItemGraphEditTitle
			// 
			this.menuItemGraphEditTitle.Index = 1;
			this.menuItemGraphEditTitle.Text = "&Edit Title...";
			this.menuItemGraphEditTitle.Click += new System.EventHandler(this.menuItemGraphEditTitle_Click);
			// 
			// menuItemGraphSaveGraphFile
			// 
			this.menuItemGraphSaveGraphFile.Index = 2;
			this.menuItemGraphSaveGraphFile.Text = "&Save to Graph File";
			this.menuItemGraphSaveGraphFile.Click += new System.EventHandler(this.menuItemGraphSaveGraphFile_Click);
			// 
			// menuItemGraphClearAlarms
			// 
			this.menuItemGraphClearAlarms.Index = 3;
			this.menuItemGraphClearAlarms.Text = "&Clear Alarms";
			this.menuItemGraphClearAlarms.Click += new System.EventHandler(this.menuItemGraphClearAlarms_Click);
			// 
			// menuToolbars
			// 
			this.menuToolbars.Index = 3;
			this.menuToolbars.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						 this.menuItemToolbarAdvancedOptions,
																						 this.menuItemToolbarComments});
			this.menuToolbars.MergeOrder = 4;
			this.menuToolbars.Text = "&Toolbars";
			// 
			// menuItemToolbarAdvancedOptions
			// 
			this.menuItemToolbarAdvancedOptions.Index = 0;
			this.menuItemToolbarAdvancedOptions.Text = "Advanced Options";
			this.menuItemToolbarAdvancedOptions.Click += new System.EventHandler(this.menuItemToolbarAdvancedOptions_Click);
			// 
			// menuItemToolbarComments
			// 
			this.menuItemToolbarComments.Index = 1;
			this.menuItemToolbarComments.Text = "Comments";
			this.menuItemToolbarComments.Click += new System.EventHandler(this.menuItemToolbarComments_Click);
			// 
			// chart1
			// 
			this.chart1.DesignTimeData = "C:\\Program Files\\ChartFX for .NET 6.2\\Wizard\\Scatter.txt";
			this.chart1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.chart1.Gallery = SoftwareFX.ChartFX.Wrapper.Gallery.Scatter;
			this.chart1.Location = new System.Drawing.Point(0, 0);
			this.chart1.MarkerSize = ((System.Int16)(4));
			this.chart1.Name = "chart1";
			this.chart1.NValues = 27;
			this.chart1.Size = new System.Drawing.Size(528, 413);
			this.chart1.TabIndex = 0;
			// 
			// BarChart
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(528, 413);
			this.Controls.Add(this.chart1);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Menu = this.mainMenu;
			this.Name = "BarChart";
			this.Text = "BarChart";
			this.ResumeLayout(false);

		}
		#endregion

		private void menuItemFileClose_Click(object sender, System.EventArgs e)
		{
			this.Close();
		}
		private void menuItemFilePrint_Click(object sender, System.EventArgs e)
		{
			DoPrint();
		}

		private void menuItemFilePrintPreview_Click(object sender, System.EventArgs e)
		{
			// Passing true requests a preview; DoPrint passes false to print directly.
			chartUtils.Print(ref this.chart1,true,_errorlogger);
		}

		private void menuItemFilePrintSetup_Click(object sender, System.EventArgs e)
		{
			chartUtils.PrintSetup(ref this.chart1,_errorlogger);
		}

		private void menuItemCopyClip_Click(object sender, System.EventArgs e)
		{
			chartUtils.CopyClipBoard(ref this.chart1);
		}

		private void menuItemToolbarAdvancedOptions_Click(object sender, System.EventArgs e)
		{
			// The toolbar and the menu check are toggled separately; they stay in step because the
			// constructor set both from the same registry value.
			this.chart1.ToolBar = !this.chart1.ToolBar;
			menuItemToolbarAdvancedOptions.Checked = !menuItemToolbarAdvancedOptions.Checked;
		}

		private void menuItemToolbarComments_Click(object sender, System.EventArgs e)
		{
			this._chartannotations.ToolBar.Visible  = !this._chartannotations.ToolBar.Visible;
			menuItemToolbarComments.Checked = !menuItemToolbarComments.Checked;
		}
		/// <summary>
		/// Uses the constant-line slot at the current counter and then advances the counter,
		/// drawing a red line two units wide on the Y axis at val, labeled with text.
		/// </summary>
		public void AddAlarmLine(double val,string text)
		{
			ConstantLine c = chart1.ConstantLines[_constantlinecount++];
			c.Value=val;
			c.Color = System.Drawing.Color.Red;
			c.Axis = AxisItem.Y;
			c.Text = text;
			c.Width = 2;
		}
		public ErrorLogger Logger
		{
			get
			{
				return this._errorlogger;
			}
		}
	
 
		#region IWSPCForm Members

		public void DoPrint()
		{
			chartUtils.Print(ref this.chart1,false,_errorlogger);

		}
		#endregion

		#region IWSPCForm Members

		public void DoCopy()
		{
			chartUtils.CopyClipBoard(ref this.chart1);
		}

		#endregion

		/// <summary>
		/// Set by adding alarms or editing the title. Cleared by saving a graph note or by
		/// IgnoreChanges, and read by CheckDirty when the form closes.
		/// </summary>
		private bool _dirty = false;
		private void menuItemEditAddAlarms_Click(object sender, System.EventArgs e)
		{

			try
			{

				AddAlarm a = new AddAlarm();
				if(DialogResult.OK == a.ShowDialog())
				{
					if(a.AddType == AddAlarm.AxisAddType.AddToGraph)
					{
						// The counters are passed by ref so the dialog places its lines and
						// stripes at the next free indexes and advances them for later additions.
						a.Add(ref chart1, ref _constantlinecount,ref _striplinecount);
					}
					if(a.AddType == AddAlarm.AxisAddType.AddPreset)
					{
						AutoAddAlarms(a.PresetPath);
					}
					_dirty = true;
				}
			}
			catch(Exception ex)
			{
				// An exception jumps past setting _dirty, so a failed add does not prompt for
				// saving on close.
				_errorlogger.Add("Unable to add alarm",ex,ErrorLogger.ErrorType.Major,"Bar:AddAlarms");
				MessageBox.Show("Error encountered adding alarm","Error",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}

		}

		private void menuItemSaveAs_Click(object sender, System.EventArgs e)
		{
			SaveAsBitmap();
		}
		/// <summary>
		/// Cancelling the dialog does nothing. Export errors are only logged, with no message to
		/// the user.
		/// </summary>
		private void SaveAsBitmap()
		{
			try
			{
				string name="";	
				SaveFileDialog fc = new SaveFileDialog();
				fc.Filter ="Bitmap (*.bmp)|*.bmp" ;

				fc.RestoreDirectory=true;
				if(fc.ShowDialog() == DialogResult.OK)
				{
					name = fc.FileName;
					chart1.Export(FileFormat.Bmp,name);
				}
			}
			catch(Exception ex)
			{
				_errorlogger.Add("Unable to Save To Image",ex,ErrorLogger.ErrorType.Major,"XY:SaveImage");
			}

		}

		private void menuItemGraphEditTitle_Click(object sender, System.EventArgs e)
		{
			Title t = chart1.Titles[0];
			EditTitle et = new EditTitle(t.Text);
			if(DialogResult.OK == et.ShowDialog())
			{
				t.Text = et.Title;
				_dirty = true;
			}
		}

		private void BarChart_Closing(object sender, CancelEventArgs e)
		{
			// Runs first so the user can save a modified chart before the toolbar states are
			// stored as 1 or 0.
			CheckDirty();
			int tooladvsetting = 0;
			if(chart1.ToolBar == true)
				tooladvsetting = 1;
			RegistryRelated.WriteRENTALIXRegistryItem("AdvancedToolBar",tooladvsetting);

			int toolcommentssetting = 0;
			if(this._chartannotations.ToolBar.Visible== true)
				toolcommentssetting = 1;
			RegistryRelated.WriteRENTALIXRegistryItem("CommentsToolBar",toolcommentssetting);
		}

		private void menuItemGraphSaveGraphFile_Click(object sender, System.EventArgs e)
		{
			SaveGraphNote();
		}

		private void menuItemGraphClearAlarms_Click(object sender, System.EventArgs e)
		{
			// Both collections and both counters are reset together, so the next alarm starts
			// again at index 0.
			chart1.ConstantLines.Clear();
			chart1.Stripes.Clear();
			_constantlinecount = 0;
			_striplinecount=0;
		}

		#region IWSPCForm Members

		/// <summary>
		/// Checks only the primary Y axis. It matches when the name equals the axis title or passes
		/// StartsWithNoSpacesNoCase, both ignoring spaces and case. Otherwise, or on any exception,
		/// it returns null.
		/// </summary>
		protected Axis FindAxis(string name)
		{
			ArrayList list = new ArrayList();
			try
			{
				Axis ax = chart1.AxisY;
				if(ax != null)
				{
					if (StringRelated.CompareNoSpacesNoCase(name,ax.Title.Text))
					{
						return ax;
					}
					else if(StringRelated.StartsWithNoSpacesNoCase(name,ax.Title.Text))
					{
						return ax;
					}
				}

				return null;
			}
			catch {}
			return null;
		}
		/// <summary>
		/// Loads axisdefaults.xml from AutoAxisStandards.RootPath, where each element gives
		/// semicolon-separated ALIAS names and a MIN and MAX. A matching axis range is widened to
		/// cover MIN..MAX but never narrowed: an axis at 0..80 with MIN 10 and MAX 100 becomes
		/// 0..100.
		/// </summary>
		public void AutoScaleAxes()
		{
			try
			{
				string xmlfilespec = AutoAxisStandards.RootPath;
							xmlfilespec += "axisdefaults.xml";
				XmlDocument doc=new XmlDocument();
				doc.Load(xmlfilespec);
				bool foundone = false;
				foreach (XmlNode data in doc.DocumentElement) 
				{	
					string aliases = data["ALIAS"].InnerText.ToLower();
					double min = Double.Parse(data["MIN"].InnerText);
					double max = Double.Parse(data["MAX"].InnerText);
					char[] delimiterChars = { ';' };
					string[] words = aliases.Split(delimiterChars);
					for(int i=0;i<words.Length;i++)
					{
						Axis axis = FindAxis(words[i]);
						if(axis != null)
						{
							foundone = true;
							double curmin = axis.Min;
							double curmax = axis.Max;
							axis.Max = max;
							axis.Min = min;
							if(curmin <min)
							{
								axis.Min = curmin;
							} 
							if(curmax > max)
							{
								axis.Max = curmax;
							} 
						}
					}
				}
				// When no alias matched, Max is raised by a quarter of |Max| - |Min|. For 0..40
				// that is 40 + 0.25*40 = 50; for -20..40 it is 40 + 0.25*20 = 45.
				if(!foundone)
				{
					Axis  ax = chart1.AxisY;
					if (ax !=null)
					{
						double curmax = ax.Max;
						double curmin = Math.Abs(ax.Max) - Math.Abs(ax.Min);
						curmax = curmax + 0.25 * curmin;
						ax.Max = curmax;
					}
				}

			}
			catch(Exception ex)
			{
				_errorlogger.Add("Error during Auto-Scale Axes",ex, ErrorLogger.ErrorType.Major,"XY:AutoScale");
			}

		}


		public void AutoAddAlarms(string forcepath)
		{

			// With no default standard name this returns at once, even when forcepath is given.
			string name = AutoAxisStandards.GetDefaultStandard(false);	
			if(name.Length <=0)
				return;

			string xmlfilespec = AutoAxisStandards.CreatePath(name);
			// A non-empty forcepath, such as a preset chosen in the alarm dialog, replaces the
			// standard's file path.
			if(forcepath != null && forcepath.Length > 0)
				xmlfilespec = forcepath;

			string graphname = this.chart1.Axis[0].Title.Text;
			string datapath = (string) _table.ExtendedProperties["DataPath"];
			// A table without a DataPath property passes an empty string.
			if (datapath==null)
				datapath = "";
			AutoAxisStandards aas = new AutoAxisStandards(xmlfilespec);

			string error;
			aas.AutoAddToChart(_primarysensornum,graphname,datapath,0,ref chart1,ref _constantlinecount,ref _striplinecount,out error);

		}
		#endregion


		/// <summary>
		/// Returns at once when there is no Notes object. If a graph note already exists, Yes
		/// overwrites it, No appends and Cancel (the default) stops. A failed removal only warns
		/// and the save continues. The bitmap goes to the path from NextGraphNote, and a successful
		/// export clears _dirty.
		/// </summary>
		private void SaveGraphNote()
		{
			if(_notes == null)
				return;
			if(_notes.HasType( Notes.NoteType.GraphNote ))
			{
				DialogResult res = MessageBox.Show("A Graph Note already exists, would you like to overwrite it? Select NO to append.","",MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,MessageBoxDefaultButton.Button3);
				if(res == DialogResult.Yes)
				{
					if(!_notes.RemoveAllGraphNotes())
						MessageBox.Show("There was an error removing the previous graph notes. Please use Note Manager to remove the unwanted Graph Notes.","Error",MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
				if(res == DialogResult.Cancel)
					return;
			}
			string path = _notes.NextGraphNote();
			try
			{
				chart1.Export(FileFormat.Bmp,path);
				_dirty = false;
			}
			catch(Exception ex)
			{
				_errorlogger.Add("Unable to Save Graph Note",ex,ErrorLogger.ErrorType.Major,"Bar:SaveNote");
			}
		}

		#region IWSPCForm Members


		/// <summary>
		/// Clears only the flag: CheckDirty still marks the chart modified when it holds
		/// annotations.
		/// </summary>
		public void IgnoreChanges()
		{
			_dirty = false;
		}
		/// <summary>
		/// Any annotation makes the chart dirty. A dirty chart offers a graph note when _notes is
		/// set; otherwise it offers a bitmap file.
		/// </summary>
		private void CheckDirty()
		{
			try
			{
				if(_chartannotations.List.Count >0)
					_dirty = true;
			}
			catch{}
			if(_dirty)
			{
				if(_notes != null)
				{
					if(DialogResult.Yes == MessageBox.Show("You have modified the graph, would you like to save it as a Graph Note?","Save to Graph Note",MessageBoxButtons.YesNo, MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
					{
						SaveGraphNote();
					}
				}
				else if (DialogResult.Yes == MessageBox.Show("You have modified the graph, would you like to save it to a bitmap file?","Save Graph as Bitmap",MessageBoxButtons.YesNo, MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
				{
					SaveAsBitmap();
				}
			}
		}

		#endregion

		#region IWSPCForm Members

		/// <summary>
		/// These interface members do nothing for this form.
		/// </summary>
		public void DoExport()
		{
		}
		public void DoAttachPhoto()
		{
		}
		public void DoAutoStats()
		{
		}
		public void Execute(string cmd)
		{
		}
		#endregion
	}
}
