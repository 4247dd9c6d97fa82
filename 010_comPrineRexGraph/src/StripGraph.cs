/*
 * Shows a DataTable as a strip chart: the first column holds the times, and each later column gets
 * its own series, pane and Y axis. The constructor does all the setup from the graph options in
 * Configuration, the sensor colours, and the toolbar states saved in the registry. The first
 * PostPaint runs AutoScaleAxes once, which widens the matching axes from an XML defaults file
 * using FindAxes over _yaxiscollection. Events become X-axis constant lines, and _dirty tracks
 * unsaved edits so that closing the form can offer a Graph Note or bitmap save.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Xml;

using ChartFX.WinForms;
using ChartFX.WinForms.Annotation; 




using com.PrineRex.FileLocation;
using com.PrineRex.Analysis;
using com.PrineRex.Utilities;
using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Graph
{
	/// <summary>
	/// Used to create a strip chart from a datatable.
	/// </summary>
	public class StripGraph : System.Windows.Forms.Form, IWSPCForm
	{
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Wrapper around chart7, built in the constructor; most chart work goes through it,
		/// reaching the underlying chart through ChartFX7Object.
		/// </summary>
		private SoftwareFX.ChartFX.Wrapper.Chart chart1;

		private ErrorLogger _errorlogger;
		/// <summary>
		/// Holds the Y axis currently being configured in the constructor loop; afterwards it is
		/// left pointing at the last series' axis.
		/// </summary>
		private ChartFX.WinForms.Axis _yaxis;
		/// <summary>
		/// One entry per value column, where index i is series i and table column i+1; FindAxes
		/// searches it and ForceScaleDlg receives it.
		/// </summary>
		private ChartFX.WinForms.Axis[] _yaxiscollection;
		/// <summary>
		/// Next free index into chart1.ConstantLines; DoAddEvents increments it per event, and
		/// clearing events resets it to 0.
		/// </summary>
		private int _constantlinecount;
		private Configuration _configuration;
		private Notes _notes;
		private System.Data.DataTable _table;
		private Sensors _sensors;
		/// <summary>
		/// Added to the chart as an extension in the constructor; CheckDirty treats any annotation
		/// in its list as an unsaved change.
		/// </summary>
		private ChartFX.WinForms.Annotation.Annotations _chartannotations = new ChartFX.WinForms.Annotation.Annotations();
		private System.Windows.Forms.MainMenu mainMenuGraph;
		private System.Windows.Forms.MenuItem menuItemFile;
		private System.Windows.Forms.MenuItem menuItemFileSaveAs;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem menuItemEdit;
		private System.Windows.Forms.MenuItem menuItemEditCopy;
		private System.Windows.Forms.MenuItem menuItemToolbars;
		private System.Windows.Forms.MenuItem menuItemAdvOptions;
		private System.Windows.Forms.MenuItem menuItemToolbarsAnnotations;
		private System.Windows.Forms.MenuItem menuItemEditAddEvents;
		private System.Windows.Forms.MenuItem menuItemEditAddAlarms;
		private System.Windows.Forms.MenuItem menuItemEditClearAlarms;
		private System.Windows.Forms.MenuItem menuItemGraphSaveNote;
		private System.Windows.Forms.MenuItem menuItemGRAPH;
		private System.Windows.Forms.MenuItem menuItemGraphAddEvents;
		private System.Windows.Forms.MenuItem menuItemGraphClearEventsAndAlarms;
		private System.Windows.Forms.MenuItem menuItemForceScale;
		private System.Windows.Forms.MenuItem menuItemGraphEditTitle;
		private System.Windows.Forms.MenuItem menuItemGraphRestoreScale;
		private System.Windows.Forms.MenuItem menuItemGraphSaveToGraphFile;
		private System.Windows.Forms.MenuItem menuItemPrint;
		private System.Windows.Forms.MenuItem menuItemFILEPrintPreview;
		private System.Windows.Forms.MenuItem menuItemFilePrintSetup;
		private System.Windows.Forms.MenuItem menuItemFILEclose;
		private ChartFX.WinForms.Chart chart7;
		private SensorsList _sensorlist;
		/// <summary>
		/// Set after the first PostPaint so that AutoScaleAxes runs only once per form.
		/// </summary>
		private bool _autoscaledaxes;
		/// <summary>
		/// True after an edit that has not been saved; cleared after construction, by a successful
		/// Graph Note export, and by IgnoreChanges.
		/// </summary>
		private bool _dirty;
		/// <summary>
		/// The table needs at least one row, or Rows[0] below throws, and its first column must
		/// cast to DateTime.
		/// </summary>
		public StripGraph(ErrorLogger logger,DataTable table,string title, Notes notes, RenderModeType op)
		{
			_sensorlist = new SensorsList(SensorListPath.GetPath());
			_sensors = new Sensors(_sensorlist);
			_table = table;
			_notes = notes;
			_errorlogger = logger;
			_configuration = new Configuration(logger);

			InitializeComponent();
			// Must come after InitializeComponent, because chart7 exists only once the designer
			// code has run.
			chart1 = new SoftwareFX.ChartFX.Wrapper.Chart(chart7,true);
			
			FormsRelated.StandardFormSettings(this);

			Closing += new System.ComponentModel.CancelEventHandler(this.StripGraph_Closing);

			this.Text = "Strip Graph: " + title;
			chart1.Titles[0].Text = title;

			// The span from the first to the last row decides the X labels; for example, 08:00 to
			// 23:30 is 15.5 hours, which is over 15, so date-and-time labels are used.
			int count = table.Rows.Count;
			DateTime first = (DateTime)table.Rows[0][0];
			TimeSpan span = (DateTime)table.Rows[count-1][0] - first;
			bool more_than_day = false;
			if (span.TotalHours > 15)
			{
				more_than_day = true;
			}

			// Counts the value columns, excluding the time column; a table with a time column and
			// three sensor columns gives max = 3, so three panes and three axes.
			int max = table.Columns.Count - 1;

			chart1.DataSource  = table;
			chart1.Palette = GraphPalettes.PaletteName;
			// loop through the table and set up the strip chart
			_yaxiscollection = new ChartFX.WinForms.Axis[max];

			for (int i = 0; i < max; i++)
			{
				SoftwareFX.ChartFX.Wrapper.SeriesAttributes series = chart1.Series[i];
				// create a new pane if we are after the first axis
				if (i > 0)
				{
					// Each series after the first gets a new pane, so Panes[i] exists when it is
					// assigned on the next line.
					chart1.ChartFX7Object.Panes.Add(new ChartFX.WinForms.Pane());
				}

				chart1.ChartFX7Object.Series[i].Pane = chart1.ChartFX7Object.Panes[i];

				_yaxis =  chart1.ChartFX7Object.Series[i].AxisY;
				_yaxiscollection[i] = _yaxis;

				if (_configuration.GRAPHOPTIONS.AreaChart)
					series.Gallery = SoftwareFX.ChartFX.Wrapper.Gallery.Area;
				else
					series.Gallery = SoftwareFX.ChartFX.Wrapper.Gallery.Lines;

				_yaxis.Grids.Interlaced = _configuration.GRAPHOPTIONS.Interlaced;
				_yaxis.Grids.InterlacedColor = _configuration.GRAPHOPTIONS.Interlace_Color;
				
				series.LineWidth = 1;
				series.MarkerShape = SoftwareFX.ChartFX.Wrapper.MarkerShape.None;

				// Column i+1 is used because column 0 holds the times.
				string colname = table.Columns[i+1].ColumnName;

				SoftwareFX.ChartFX.Wrapper.SeriesAttributes series1 = chart1.Series[i];
				series1.ChartFX7Object.Line.Width = (short)_configuration.GRAPHOPTIONS.LineWidth;

				try
				{
					if (_configuration.GRAPHOPTIONS.UseParamColors)
					{
						// use the passed in parameter for color
						int paramnum = int.Parse((string)table.ExtendedProperties["Sensor_" + colname]);
						Color col = _sensors.GetSensorColor(paramnum, false);
					
						if (col != Color.Black)
						{
							series1.Color =  col;
						}
					}
				}
				catch
				{
					// don't need to log this error
				}
				_yaxis.Position = AxisPosition.Near;
				_yaxis.Title.Text =colname;
				if (_configuration.GRAPHOPTIONS.StripTitlePosition != GraphOptions.StripTitles.Adjacentto)
				{
					// reduce the size of the title font so it doesn't obscure
					_yaxis.Font = new Font(FontFamily.GenericSansSerif,7f,FontStyle.Regular);
				}
				_yaxis.ForceZero = false;
				
				series.Border = true;

				// Every pane gets the same proportion, so the panes share the chart height
				// equally.
				chart1.ChartFX7Object.Series[i].Pane.Proportion=1.0;
				// In Inside mode, the column name is also drawn as a right-aligned pane title, and
				// panes after the first get a larger separation (30 against 10).
				if (_configuration.GRAPHOPTIONS.StripTitlePosition == GraphOptions.StripTitles.Inside)
				{
					// first one should be less, but we need space for the legend box
					if (i == 0)
					{
						chart1.ChartFX7Object.Series[i].Pane.Separation = 10;
					}
					else
					{
						chart1.ChartFX7Object.Series[i].Pane.Separation = 30;
					}
					chart1.ChartFX7Object.Series[i].Pane.Title.Alignment = StringAlignment.Far;
					chart1.ChartFX7Object.Series[i].Pane.Title.Text = table.Columns[i+1].ColumnName ;
				}
			}

			// Rescale only after every series has its pane and axis, and before the X axis is
			// formatted.
			chart1.RecalcScale();
			
			// reset the x labels
			SoftwareFX.ChartFX.Wrapper.Axis _xaxis = chart1.Axis[2];
			_xaxis.Title.Text = "";
			// Spans over 15 hours show the day on each label; shorter spans show only times and
			// put the date of the first row in the axis title.
			if (more_than_day)
			{
				_xaxis.LabelsFormat.Format = SoftwareFX.ChartFX.Wrapper.AxisFormat.DateTime;
				_xaxis.Staggered = true;
				_xaxis.LabelsFormat.CustomFormat = TimeFormat.FormatString(TimeFormat.TimeDetailsType.DayNoSec);
			}
			else
			{
				
				_xaxis.LabelsFormat.Format = SoftwareFX.ChartFX.Wrapper.AxisFormat.Time;
				_xaxis.Title.Text = first.ToLongDateString();
				_xaxis.LabelsFormat.CustomFormat = TimeFormat.FormatString(TimeFormat.TimeDetailsType.Normal);
			}

			_xaxis.Gridlines = true;
			_xaxis.Staggered = true;
			
			// toolbar settings
			chart1.Extensions.Add(_chartannotations);

			// A missing registry value defaults to 1, so the toolbar is shown; the menu check mark
			// is set from the same value so the two start in step.
			int k = (int)RegistryRelated.GetRENTALIXRegistryItem("AdvancedToolBar",1);
			chart1.ToolBar = (k!=0);
			chart1.ContextMenus = false;
			menuItemAdvOptions.Checked = (k!=0);

			int j = (int)RegistryRelated.GetRENTALIXRegistryItem("CommentsToolBar",1);
			_chartannotations.ToolBar.Visible = (j!=0);
			menuItemToolbarsAnnotations.Checked = (j!=0);

			chart1.Chart3D = _configuration.GRAPHOPTIONS.Three_Dimensional_Effect;


			chart1.SerLegBox = false;
			// Auto shows the legend only when there is more than one series; On always shows it;
			// any other mode leaves it hidden.
			if (_configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.Auto && max > 1)
			{
				chart1.SerLegBox = true;
			}
			else if (_configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.On)
			{
				chart1.SerLegBox = true;
			}


			chart1.SerLegBoxObj.Docked = SoftwareFX.ChartFX.Wrapper.Docked.Top | SoftwareFX.ChartFX.Wrapper.Docked.Right | SoftwareFX.ChartFX.Wrapper.Docked.Interior;
			chart1.SerLegBoxObj.Alignment = SoftwareFX.ChartFX.Wrapper.ToolAlignment.Near;

			// check if the table contains any null values

			if (DataRelated.TableContainsNulls(table))
			{	
				chart1.Gallery = SoftwareFX.ChartFX.Wrapper.Gallery.Scatter;
			}
			
			// Add Events is enabled only when notes are present and include a Graph_Events note.
			menuItemGraphAddEvents.Enabled = false;

			if (_notes != null)
			{
				if (_notes.HasType(Notes.NoteType.Graph_Events))
				{
					menuItemGraphAddEvents.Enabled = true;
				}
			}

			chart1.ToolBarObj.RemoveAt(0,1);
			chart1.ToolBarObj.RemoveAt(3,1);
			chart1.ToolBarObj.RemoveAt(11,1); // remove graph options
			chart1.ToolBarObj.RemoveAt(12,1); // remove member options
			chart1.Zoom = true;
			
			EnableMenus();
			// Cleared after all setup so that nothing done during construction counts as an edit.
			_dirty = false;
			chart1.PostPaint +=new SoftwareFX.ChartFX.Wrapper.WHEventHandler(this.ChartPostPaint);
		}



		/// <summary>
		/// The first paint triggers AutoScaleAxes; every later paint sees _autoscaledaxes set and
		/// does nothing.
		/// </summary>
		private void ChartPostPaint(object o, SoftwareFX.ChartFX.Wrapper.WHEventArgs e)
		{
			if (!_autoscaledaxes)
			{
				this.AutoScaleAxes();
				_autoscaledaxes  = true;
			}
		}


		private void EnableMenus()
		{
		}
#region Designer Member

#region Designer Member Declarations

		public SoftwareFX.ChartFX.Wrapper.Chart Chart
		{
			get{ return chart1;}
		}
#endregion

#region Disposal Code
		/// <summary>
		/// Disposes of the graph object.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose( disposing );
		}
#endregion

#region Windows Forms Designer generated code
		/// <summary>
		/// Initialize the controls on the form.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StripGraph));
			this.chart7 = new ChartFX.WinForms.Chart();
			this.mainMenuGraph = new System.Windows.Forms.MainMenu(this.components);
			this.menuItemFile = new System.Windows.Forms.MenuItem();
			this.menuItemFileSaveAs = new System.Windows.Forms.MenuItem();
			this.menuItem3 = new System.Windows.Forms.MenuItem();
			this.menuItemPrint = new System.Windows.Forms.MenuItem();
			this.menuItemFILEPrintPreview = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrintSetup = new System.Windows.Forms.MenuItem();
			this.menuItem1 = new System.Windows.Forms.MenuItem();
			this.menuItemFILEclose = new System.Windows.Forms.MenuItem();
			this.menuItemEdit = new System.Windows.Forms.MenuItem();
			this.menuItemEditCopy = new System.Windows.Forms.MenuItem();
			this.menuItemGRAPH = new System.Windows.Forms.MenuItem();
			this.menuItemGraphAddEvents = new System.Windows.Forms.MenuItem();
			this.menuItemGraphClearEventsAndAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemForceScale = new System.Windows.Forms.MenuItem();
			this.menuItemGraphEditTitle = new System.Windows.Forms.MenuItem();
			this.menuItemGraphRestoreScale = new System.Windows.Forms.MenuItem();
			this.menuItemGraphSaveToGraphFile = new System.Windows.Forms.MenuItem();
			this.menuItemToolbars = new System.Windows.Forms.MenuItem();
			this.menuItemAdvOptions = new System.Windows.Forms.MenuItem();
			this.menuItemToolbarsAnnotations = new System.Windows.Forms.MenuItem();
			this.menuItemEditAddEvents = new System.Windows.Forms.MenuItem();
			this.menuItemEditAddAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemEditClearAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemGraphSaveNote = new System.Windows.Forms.MenuItem();
			((System.ComponentModel.ISupportInitialize)(this.chart7)).BeginInit();
			this.SuspendLayout();
			// 
			// chart7
			// 
			this.chart7.Dock = System.Windows.Forms.DockStyle.Fill;
			this.chart7.Location = new System.Drawing.Point(0, 0);
			this.chart7.Name = "chart7";
			this.chart7.Size = new System.Drawing.Size(837, 477);
			this.chart7.TabIndex = 0;
			// 
			// mainMenuGraph
			// 
			this.mainMenuGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						   this.menuItemFile,
																						   this.menuItemEdit,
																						   this.menuItemGRAPH,
																						   this.menuItemToolbars});
			// 
			// menuItemFile
			// 
			this.menuItemFile.Index = 0;
			this.menuItemFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						  this.menuItemFileSaveAs,
																						  this.menuItem3,
																						  this.menuItemPrint,
																						  this.menuItemFILEPrintPreview,
																						  this.menuItemFilePrintSetup,
																						  this.menuItem1,
																						  this.menuItemFILEclose});
			this.menuItemFile.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuItemFile.Text = "&File";
			// 
			// menuItemFileSaveAs
			// 
			this.menuItemFileSaveAs.Index = 0;
			this.menuItemFileSaveAs.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuItemFileSaveAs.Text = "Save as...";
			this.menuItemFileSaveAs.Click += new System.EventHandler(this.menuItemFileSaveAs_Click);
			// 
			// menuItem3
			// 
			this.menuItem3.Index = 1;
			this.menuItem3.MergeOrder = 2;
			this.menuItem3.Text = "-";
			// 
			// menuItemPrint
			// 
			this.menuItemPrint.Index = 2;
			this.menuItemPrint.Text = "&Print...";
			this.menuItemPrint.Click += new System.EventHandler(this.menuItemPrint_Click);
			// 
			// menuItemFILEPrintPreview
			// 
			this.menuItemFILEPrintPreview.Index = 3;
			this.menuItemFILEPrintPreview.Text = "Print P&review...";
			this.menuItemFILEPrintPreview.Click += new System.EventHandler(this.menuItemFILEPrintPreview_Click_1);
			// 
			// menuItemFilePrintSetup
			// 
			this.menuItemFilePrintSetup.Index = 4;
			this.menuItemFilePrintSetup.Text = "Print &Setup...";
			this.menuItemFilePrintSetup.Click += new System.EventHandler(this.menuItemFilePrintSetup_Click_1);
			// 
			// menuItem1
			// 
			this.menuItem1.Index = 5;
			this.menuItem1.MergeOrder = 4;
			this.menuItem1.Text = "-";
			// 
			// menuItemFILEclose
			// 
			this.menuItemFILEclose.Index = 6;
			this.menuItemFILEclose.Text = "&Close";
			this.menuItemFILEclose.Click += new System.EventHandler(this.menuItemFILEclose_Click_1);
			// 
			// menuItemEdit
			// 
			this.menuItemEdit.Index = 1;
			this.menuItemEdit.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						  this.menuItemEditCopy});
			this.menuItemEdit.MergeOrder = 1;
			this.menuItemEdit.MergeType = System.Windows.Forms.MenuMerge.MergeItems;
			this.menuItemEdit.Text = "&Edit";
			// 
			// menuItemEditCopy
			// 
			this.menuItemEditCopy.Index = 0;
			this.menuItemEditCopy.Text = "&Copy to Clipboard";
			this.menuItemEditCopy.Click += new System.EventHandler(this.menuItemEditCopy_Click);
			// 
			// menuItemGRAPH
			// 
			this.menuItemGRAPH.Index = 2;
			this.menuItemGRAPH.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						   this.menuItemGraphAddEvents,
																						   this.menuItemGraphClearEventsAndAlarms,
																						   this.menuItemForceScale,
																						   this.menuItemGraphEditTitle,
																						   this.menuItemGraphRestoreScale,
																						   this.menuItemGraphSaveToGraphFile});
			this.menuItemGRAPH.Text = "&Graph";
			// 
			// menuItemGraphAddEvents
			// 
			this.menuItemGraphAddEvents.Index = 0;
			this.menuItemGraphAddEvents.Text = "Add E&vents";
			this.menuItemGraphAddEvents.Click += new System.EventHandler(this.menuItemGraphAddEvents_Click);
			// 
			// menuItemGraphClearEventsAndAlarms
			// 
			this.menuItemGraphClearEventsAndAlarms.Index = 1;
			this.menuItemGraphClearEventsAndAlarms.Text = "C&lear Events";
			this.menuItemGraphClearEventsAndAlarms.Click += new System.EventHandler(this.menuItemGraphClearEventsAndAlarms_Click);
			// 
			// menuItemForceScale
			// 
			this.menuItemForceScale.Index = 2;
			this.menuItemForceScale.Text = "&Force Scale...";
			this.menuItemForceScale.Click += new System.EventHandler(this.menuItemForceScale_Click);
			// 
			// menuItemGraphEditTitle
			// 
			this.menuItemGraphEditTitle.Index = 3;
			this.menuItemGraphEditTitle.Text = "&Edit Title...";
			this.menuItemGraphEditTitle.Click += new System.EventHandler(this.menuItemGraphEditTitle_Click_1);
			// 
			// menuItemGraphRestoreScale
			// 
			this.menuItemGraphRestoreScale.Index = 4;
			this.menuItemGraphRestoreScale.Text = "&Restore Scale";
			this.menuItemGraphRestoreScale.Click += new System.EventHandler(this.menuItemGraphRestoreScale_Click);
			// 
			// menuItemGraphSaveToGraphFile
			// 
			this.menuItemGraphSaveToGraphFile.Index = 5;
			this.menuItemGraphSaveToGraphFile.Text = "&Save to Graph File";
			this.menuItemGraphSaveToGraphFile.Click += new System.EventHandler(this.menuItemGraphSaveToGraphFile_Click);
			// 
			// menuItemToolbars
			// 
			this.menuItemToolbars.Index = 3;
			this.menuItemToolbars.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																							  this.menuItemAdvOptions,
																							  this.menuItemToolbarsAnnotations});
			this.menuItemToolbars.MergeOrder = 4;
			this.menuItemToolbars.Text = "&Toolbars";
			// 
			// menuItemAdvOptions
			// 
			this.menuItemAdvOptions.Index = 0;
			this.menuItemAdvOptions.Text = "&Advanced Options";
			this.menuItemAdvOptions.Click += new System.EventHandler(this.menuItemAdvOptions_Click);
			// 
			// menuItemToolbarsAnnotations
			// 
			this.menuItemToolbarsAnnotations.Index = 1;
			this.menuItemToolbarsAnnotations.Text = "&Comments";
			this.menuItemToolbarsAnnotations.Click += new System.EventHandler(this.menuItemToolbarsAnnotations_Click);
			// 
			// menuItemEditAddEvents
			// 
			this.menuItemEditAddEvents.Index = -1;
			this.menuItemEditAddEvents.Text = "Add E&vents";
			// 
			// menuItemEditAddAlarms
			// 
			this.menuItemEditAddAlarms.Index = -1;
			this.menuItemEditAddAlarms.Text = "&Add Alarms...";
			// 
			// menuItemEditClearAlarms
			// 
			this.menuItemEditClearAlarms.Index = -1;
			this.menuItemEditClearAlarms.Text = "C&lear Alarms and Events";
			// 
			// menuItemGraphSaveNote
			// 
			this.menuItemGraphSaveNote.Index = -1;
			this.menuItemGraphSaveNote.Text = "&Save to Graph File";
			// 
			// StripGraph
			// 
			this.ClientSize = new System.Drawing.Size(837, 477);
			this.Controls.Add(this.chart7);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Menu = this.mainMenuGraph;
			this.Name = "StripGraph";
			((System.ComponentModel.ISupportInitialize)(this.chart7)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
#endregion

#region Public Method Section

		public void DoAddEvents()
		{
			try
			{
				// Each event row gives a time in column 0, which is parsed from text, and a name
				// in column 1. If _notes is null, or the file or a row is bad, the exception is
				// logged and shown. Lines already added stay on the chart, and _dirty is not set.
				Events eventfile = new Events(_notes.Path(Notes.NoteType.Graph_Events));

				foreach (DataRow r in eventfile.Table.Rows)
				{
					DateTime time = DateTime.Parse(r[0].ToString());
					string eventname  = (string)r[1];

					SoftwareFX.ChartFX.Wrapper.ConstantLine cons;
					

					// The line is placed at the OLE Automation date, which counts whole days plus
					// a fraction of a day, so 06:00 adds 0.25 to the day's value.
					double val = time.ToOADate();
					// The post-increment makes repeated calls append new lines after the existing
					// ones instead of overwriting them.
					cons = chart1.ConstantLines[_constantlinecount++];
					cons.Value = val;
					cons.Color = _configuration.GRAPHOPTIONS.Event_Color;
					cons.Axis = SoftwareFX.ChartFX.Wrapper.AxisItem.X;
					cons.Text = eventname;
					cons.Width = 2;
				}

				_dirty = true;
			}
			catch (Exception e)
			{
				_errorlogger.Add("Unable to add events",e,ErrorLogger.ErrorType.Critical,"XY:AddEvents");
				MessageBox.Show("Error encountered while adding events","Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
			}

		}

		public com.PrineRex.Utilities.ErrorLogger Logger
		{
			get{ return _errorlogger;}
		}
		
		/// <summary>
		/// Prints the object.
		/// </summary>
		public void DoPrint()
		{
			chartUtils.Print(ref this.chart1,false,_errorlogger);
		}

		/// <summary>
		/// Copies the object.
		/// </summary>
		public void DoCopy()
		{
			chartUtils.CopyClipBoard(ref chart1);			
		}

		private void menuItemSaveAs_Click(object sender, System.EventArgs e)
		{
			SaveAsBitmap();
		}

		/// <summary>
		/// Cancelling the dialog writes nothing; export errors are logged without a message, and
		/// _dirty is left as it was.
		/// </summary>
		private void SaveAsBitmap()
		{
			try
			{
				string fname = "";
				SaveFileDialog save = new SaveFileDialog();
			
				save.Filter = "Bitmap (*.bmp)|*.bmp";
				save.RestoreDirectory = true;
				DialogResult result;
			
				result = save.ShowDialog();
				if (result == DialogResult.OK)
				{
					fname = save.FileName;
					chart1.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bitmap,fname);
				}
			}
			catch (Exception ea)
			{
				_errorlogger.Add("Unable to Save To Image",ea,ErrorLogger.ErrorType.Critical,"XY:SaveImage");
			}
		}
		
		/// <summary>
		/// Zoom is turned off if it is on and then turned back on, so zooming stays enabled
		/// afterwards; the Graph menu's Restore Scale runs the same steps.
		/// </summary>
		private void menuItemRestoreScale_Click(object sender, System.EventArgs e)
		{
			if (chart1.Zoom)
			{
				chart1.Zoom = false;
			}
			chart1.Zoom = true;
		}

		/// <summary>
		/// Opens EditTitle with the current title; only OK replaces the text and marks the graph as
		/// modified.
		/// </summary>
		private void menuItemGraphEditTitle_Click(object sender, System.EventArgs e)
		{	
			SoftwareFX.ChartFX.Wrapper.Title oldtitle = chart1.Titles[0];
			EditTitle title = new EditTitle(oldtitle.Text);
			if (DialogResult.OK == title.ShowDialog())
			{
				oldtitle.Text = title.Title;
				_dirty = true;
			}
		}

		/// <summary>
		/// Matches by substring against each axis title in lower case, so name must already be
		/// lower case; "temp" matches both "Temperature 1" and "Air Temp". An empty name gives an
		/// empty array. Any exception returns null.
		/// </summary>
		protected ChartFX.WinForms.Axis[] FindAxes(string name)
		{
			ArrayList x = new ArrayList();

			ChartFX.WinForms.Axis[] a;

			try
			{
				foreach (ChartFX.WinForms.Axis axis in this._yaxiscollection)
				{
					// The non-short-circuit & evaluates both sides, so a null name throws here and
					// the catch returns null.
					if (( axis != null)&(name.Length > 0))
					{
						if (axis.Title.Text . ToLower () . IndexOf (name) >= 0)
						{
							x.Add (axis);
						}
					}
				}
				a = new ChartFX.WinForms.Axis [x.Count];
				for (int i =0; i < x.Count; i++)
				{
					a [i] = (ChartFX.WinForms.Axis)x[i];
				}
			}
			catch
			{
				a = null;
			}

			return a;
		}

		/// <summary>
		/// Saves each toolbar's visibility as 1 or 0 for the constructor to read next time, then
		/// lets CheckDirty prompt; closing is never cancelled here.
		/// </summary>
		private void StripGraph_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			int ShowAdvancedToolBar = 0;
			if (chart1.ToolBar)
			{
				ShowAdvancedToolBar = 1;
			}
			RegistryRelated.WriteRENTALIXRegistryItem("AdvancedToolBar",ShowAdvancedToolBar);

			int showcommenttoolbar = 0;
			if (_chartannotations.ToolBar.Visible)
			{
				showcommenttoolbar = 1;
			}
			RegistryRelated.WriteRENTALIXRegistryItem("CommentsToolBar",showcommenttoolbar);

			this.CheckDirty();
		}

		/// <summary>
		/// Each child element of axisdefaults.xml gives a semicolon-separated ALIAS list and a MIN
		/// and MAX. Any failure, such as a missing file or node or a bad number, ends the whole
		/// pass with a log entry, and axes already processed keep their new range.
		/// </summary>
		public void AutoScaleAxes()
		{
			try
			{
				string filename = AutoAxisStandards.RootPath;
				
				filename += "axisdefaults.xml";
				XmlDocument DefaultsDoc = new XmlDocument();
				DefaultsDoc.Load(filename);

				foreach (XmlNode node in DefaultsDoc.DocumentElement)
				{
					string axisname = node["ALIAS"].InnerText.ToLower();
					double min = Double.Parse(node["MIN"].InnerText);
					double max = Double.Parse(node["MAX"].InnerText);
				
					char[] splitter = {';'};
					string[] splitstring;
					splitstring = axisname.Split(splitter);
					foreach(string alias in splitstring)
					{
						//look for an axis with this alias, foreach works through, no need to match exactly
						foreach (ChartFX.WinForms.Axis axis in this.FindAxes(alias))
						{
							if ((object)axis != null)
							{
								// make sure that we don't have min and max out of order
								double axismin = axis.Min;
								double axismax = axis.Max;
								axis.Max = max;
								axis.Min = min;

								if (axismin < min)
								{
									axis.Min = axismin;
								}
								if (axismax > max)
								{
									axis.Max = axismax;
								}
							}
						}	
					}
				}
			}
			catch (Exception e)
			{
				_errorlogger.Add("Error during Auto-Scale Axes",e, ErrorLogger.ErrorType.Critical,"Strip:AutoScale");
			}
		
		}

		private void menuItemGraphSaveGraphFile_Click(object sender, System.EventArgs e)
		{
			this.SaveGraphNote();
		}

		/// <summary>
		/// With an existing Graph note, Yes removes all graph notes and then saves, No saves
		/// another note alongside them, and Cancel (the default button) aborts. If the removal
		/// fails, the save still goes ahead.
		/// </summary>
		private void SaveGraphNote()
		{
			if (_notes == null)
			{
				return;
			}

			if (_notes.HasType(Notes.NoteType.Graph))
			{
				DialogResult a;
				a = MessageBox.Show("A Graph Note already exists, would you like to overwrite it? Select NO to append.","",MessageBoxButtons.YesNoCancel,MessageBoxIcon.Question,MessageBoxDefaultButton.Button3);
				if (a == DialogResult.Yes)
				{
					// delete the old note before replacing it
					if (!_notes.RemoveAllGraphNotes())
					{
						MessageBox.Show("There was an error removing the previous graph notes. Please use Note Manager to remove the unwanted Graph Notes.","Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
					}
				}
				if (a == DialogResult.Cancel)
				{
					return;
				}
			}
			string fname = _notes.NextGraphNote();
			try
			{
				chart1.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bitmap,fname);
				// Cleared only after the export succeeds, so a failed save still prompts on close.
				_dirty = false;
			}
			catch (Exception ea)
			{
				_errorlogger.Add("Unable to Save Graph Note",ea,ErrorLogger.ErrorType.Critical,"Strip:SaveNote");
			}
		}

		/// <summary>
		/// Clears only the flag; existing annotations will set it again when CheckDirty runs.
		/// </summary>
		public void IgnoreChanges()
		{
			_dirty = false;
		}

		/// <summary>
		/// Any annotation on the chart counts as a change, and an error reading the list is
		/// ignored. When modified, the user is offered a Graph Note save if notes exist, or a
		/// bitmap save otherwise.
		/// </summary>
		private void CheckDirty()
		{
			try
			{
				if (_chartannotations.List.Count > 0)
				{
					_dirty = true;
				}
			}
			catch
			{
				
			}

			if (_dirty)
			{
				if (_notes != null)
				{
					if ( DialogResult.Yes == MessageBox.Show("You have modified the graph, would you like to save it as a Graph Note?","Save to Graph Note",MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
					{
						this.SaveGraphNote();
					}
				}
				else
				{
					if ( DialogResult.Yes == MessageBox.Show("You have modified the graph, would you like to save it to a bitmap file?","Save Graph as Bitmap",MessageBoxButtons.YesNo,MessageBoxIcon.Question,MessageBoxDefaultButton.Button1))
					{
						this.SaveAsBitmap();
					}
				}
			}
		}

		public void DoExport()
		{
		}

		public void DoAttachPhoto()
		{
		}
		#region Menu Event Handlers


		private void menuItemFileSaveAs_Click(object sender, System.EventArgs e)
		{
			this.SaveAsBitmap();
		}

		private void menuItemEditCopy_Click(object sender, System.EventArgs e)
		{
			this.DoCopy();
		}

		private void menuItemAdvOptions_Click(object sender, System.EventArgs e)
		{
			// The toolbar and the check mark are flipped separately; they stay in step because the
			// constructor sets both from the same registry value.
			chart1.ToolBar = !chart1.ToolBar;
			menuItemAdvOptions.Checked = !(menuItemAdvOptions.Checked);
		}
		#region Toolbars Menu

		private void menuItemToolbarsAnnotations_Click(object sender, System.EventArgs e)
		{
			_chartannotations.ToolBar.Visible  = !(_chartannotations.ToolBar.Visible);
			menuItemToolbarsAnnotations.Checked = !(menuItemToolbarsAnnotations.Checked);
		}
		#endregion


		#region Graph Menu

		private void menuItemGraphSaveToGraphFile_Click(object sender, System.EventArgs e)
		{
			this.SaveGraphNote();
		}

		private void menuItemGraphRestoreScale_Click(object sender, System.EventArgs e)
		{
		
			if (chart1.Zoom)
			{
				chart1.Zoom = false;
			}
			chart1.Zoom = true;
		}

		private void menuItemGraphEditTitle_Click_1(object sender, System.EventArgs e)
		{
			SoftwareFX.ChartFX.Wrapper.Title oldtitle = chart1.Titles[0];
			EditTitle title = new EditTitle(oldtitle.Text);
			if (DialogResult.OK == title.ShowDialog())
			{
				oldtitle.Text = title.Title;
				_dirty = true;
			}
		}

		private void menuItemForceScale_Click(object sender, System.EventArgs e)
		{
			try
			{
				// The dialog receives the chart and every Y axis; after OK, the zoom is cycled the
				// same way as Restore Scale, and the graph is marked modified.
				ForceScaleDlg scale = new ForceScaleDlg(chart1, this._yaxiscollection);
				if (DialogResult.OK == scale.ShowDialog())
				{
					if (chart1.Zoom)
					{
						chart1.Zoom = false;
					}
					chart1.Zoom = true;
					_dirty = true;
				}
			}
			catch (Exception ex)
			{
				_errorlogger.Add("Unable to force scale",ex,ErrorLogger.ErrorType.Critical,"XY:ForceScale");
				MessageBox.Show("Error encountered during rescale","Error",MessageBoxButtons.OK,MessageBoxIcon.Exclamation);
			}

		}

		private void menuItemGraphClearEventsAndAlarms_Click(object sender, System.EventArgs e)
		{
			// Removes every constant line and stripe and resets the index so the next DoAddEvents
			// starts at 0; this does not mark the graph as modified.
			chart1.ConstantLines.Clear();
			chart1.Stripes.Clear();
			_constantlinecount = 0;
		}

		private void menuItemGraphAddEvents_Click(object sender, System.EventArgs e)
		{
			this.DoAddEvents();
		}

		#endregion

		private void menuItemFILEPrintPreview_Click_1(object sender, System.EventArgs e)
		{
			// Print preview passes true to chartUtils.Print, while DoPrint passes false.
			chartUtils.Print(ref this.chart1,true,_errorlogger);
		}
	
		private void menuItemFILEclose_Click_1(object sender, System.EventArgs e)
		{
			this.Close();
		}

		private void menuItemPrint_Click(object sender, System.EventArgs e)
		{
			this.DoPrint();
		}

		private void menuItemFilePrintSetup_Click_1(object sender, System.EventArgs e)
		{
			chartUtils.PrintSetup(ref chart1,_errorlogger);
		}


		#endregion

		#region Not Interface

		public void DoAutoStats()
		{
		}

		public void Execute(string cmd)
		{
		}

		#endregion
		#endregion
	}
}
