/*
 * Builds and runs a trend-graph window that plots the columns of a time-stamped DataTable on a
 * ChartFX chart, with the first column as the X axis. The constructor removes NaNs from the table
 * and picks a date-label style from the time span. It then puts the primary series on Y axis 0 and
 * each secondary series on its own right-hand axis, recording those axes in _yaxis. After the
 * first paint, AutoScaleAxes applies ranges from an XML defaults file. Menu handlers draw event,
 * alarm and range-selection lines and run CO2 and statistics analyses on a two-click selected time
 * range. The _dirty flag and CheckDirty decide whether closing offers to save a graph note or a
 * bitmap.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using SoftwareFX.ChartFX.Wrapper;
using System.Data;
using System.Xml;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared.Sensors;
using com.PrineRex.Analysis;
using com.PrineRex.SerialComs;

namespace com.PrineRex.Graph
{
	/// <summary>
	/// Trend graph of sensor data plotted against time.
	/// </summary>
	public class XYGraph : System.Windows.Forms.Form, IWSPCForm
	{
		/// <summary>
		/// Wrapper around the chart7 control that every other member uses; it is created in the
		/// constructor after InitializeComponent has built chart7.
		/// </summary>
		public SoftwareFX.ChartFX.Wrapper.Chart chart1;
		private System.Windows.Forms.MainMenu mainMenuGraph;
		private System.Windows.Forms.MenuItem menuItemFile;
		private System.Windows.Forms.MenuItem menuItemFilePrint;
		private System.Windows.Forms.MenuItem menuItemEdit;
		private System.Windows.Forms.MenuItem menuItemEditCopy;
		private System.Windows.Forms.MenuItem menuItemFileClose;
		private System.Windows.Forms.MenuItem menuItemAdvOptions;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem menuItemFilePrintPreview;
		private System.Windows.Forms.MenuItem menuItemFilePrintSetup;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem menuItemToolbars;
		private System.Windows.Forms.MenuItem menuItemToolbarsAnnotations;
		private System.Windows.Forms.MenuItem menuItemEditAddEvents;
		private System.Windows.Forms.MenuItem menuRangeStats;
		private System.Windows.Forms.MenuItem menuQuickFormat;
		private System.Windows.Forms.MenuItem menuQuickFormat_last4;
		private System.Windows.Forms.MenuItem menuQuickFormat_last8;
		private System.Windows.Forms.MenuItem menuQuickFormat_last24;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.MenuItem menuItemEditForceScale;
		/// <summary>
		/// Chosen in the constructor from the table: TimeOnly when the first column is named
		/// "time", MultiDays when the data spans more than 15 hours, otherwise SingleDay.
		/// </summary>
		private enum DateAxisMode { SingleDay, MultiDays, TimeOnly };
		private ErrorLogger _errorlogger;
		/// <summary>
		/// Y axes in use: index 0 is the primary axis, and indexes 1 onward are the secondary axes
		/// in the order of the secondary array.
		/// </summary>
		private Axis[] _yaxis;
		private System.Windows.Forms.MenuItem menuItemEditAddAlarms;
		private Configuration _configuration;
		private System.Windows.Forms.MenuItem menuItemEditClearAlarms;
		private DataTable _table;
		private System.Windows.Forms.MenuItem menuItemFileSaveAs;
		/// <summary>
		/// Next free index into chart1.ConstantLines; events, alarms, selection lines and
		/// equilibrium lines all use it, and it returns to 0 whenever the lines are cleared.
		/// </summary>
		private int _constantlinecount = 0;
		private System.Windows.Forms.MenuItem menuItemGraph;
		private System.Windows.Forms.MenuItem menuItemRestoreScale;
		/// <summary>
		/// Next free index into chart1.Stripes, shared with the alarm code in the same way as
		/// _constantlinecount.
		/// </summary>
		private int _striplinecount=0;
		private System.Windows.Forms.MenuItem menuItemGraphEditTitle;
		private Notes _notes;
		private System.Windows.Forms.MenuItem menuItemGraphSaveNote;
		/// <summary>
		/// Designer-created chart control docked over the whole form; the code reaches it through
		/// the chart1 wrapper.
		/// </summary>
		private ChartFX.WinForms.Chart chart7;
		private Sensors _sensors;
		private SensorsList _sensorlist;

		private const int USBDRIVER_ADDON = 8192;

		/// <summary>
		/// Number of series the constructor made visible (primary plus secondary); a value above 1
		/// makes the analysis handlers warn that only the primary series is used.
		/// </summary>
		private int _numseries = -1;
		/// <summary>
		/// Sensor number of the first primary series that resolved one, passed to the alarm
		/// standards; stays -1 if none resolved.
		/// </summary>
		private int _primarysensornum = -1;
		/// <summary>
		/// Series index of the first primary series; the matching table column is this value plus
		/// 1, because column 0 holds the time stamps.
		/// </summary>
		private int _analysiscolumn = -1;
		private System.Windows.Forms.MenuItem menuItemGraphAnalyze;
		private System.Windows.Forms.MenuItem menuItemAnalyzeVentCal;
		private System.Windows.Forms.MenuItem menuItemAnalysisSelectRange;
		private System.Windows.Forms.MenuItem menuItem2;
		/// <summary>
		/// MinValue here and MaxValue in _analysisenddate act together as the "no range selected"
		/// marker that the analysis handlers test.
		/// </summary>
		private DateTime _analysisstartdate = DateTime.MinValue;
		private DateTime _analysisenddate = DateTime.MaxValue;

		/// <summary>
		/// Set after the first PostPaint so AutoScaleAxes runs only once per window.
		/// </summary>
		private bool _autoscaledaxes = false;
		private System.Windows.Forms.MenuItem menuItemAnalyzeVCEQ;
		/// <summary>
		/// True once events, alarms, scale or title have changed; CheckDirty also treats any
		/// annotation as a change.
		/// </summary>
		private bool _dirty = false;
		private ChartFX.WinForms.Annotation.Annotations _chartannotations = new ChartFX.WinForms.Annotation.Annotations();
		/// <summary>
		/// While true, mouse clicks on the chart set the analysis range instead of doing anything
		/// else.
		/// </summary>
		private bool _inanalysis = false;
		/// <summary>
		/// Counts range-selection clicks: 0 means the next click sets the start, 1 means it sets
		/// the end.
		/// </summary>
		private int _analysisclickcount = 0;

		public SoftwareFX.ChartFX.Wrapper.Chart Chart
		{
			get
			{
				return chart1;
			}
		}

		private void EnableMenus()
		{
		}

		/// <summary>
		/// The whole build runs inside one try; any failure, such as an empty table making Rows[0]
		/// throw, is logged and leaves the form only partly set up. primary and secondary hold
		/// series indexes, and each index maps to table column index + 1.
		/// </summary>
		public XYGraph(ErrorLogger logger, DataTable tablein,
			int[] primary, int[] secondary, string title, Notes notes,
			RenderModeType rendermode )
		{
			try
			{
				// NaN rows are removed before anything reads the table, so the first and last rows
				// used for the time span are rows with values.
				DataTable table = 
					DataRelated.FilterNANsFromTable( tablein );
				_table = table;
				_configuration = new Configuration( logger );
				_notes = notes;
				_errorlogger = logger;
				_sensorlist = 
					new SensorsList( SensorListPath.GetPath() );
				_sensors = new Sensors( _sensorlist );

				// markersize is the running index into markertypes and is shared by the primary
				// and secondary loops, so marker shapes keep cycling across both groups.
				int markersize = 0;
				int maxmarkertypes = 0;
				short dispmarkertype = 0;

				// With markers off, all 16 entries stay None and maxmarkertypes stays 0, so the
				// index wraps back to 0 after every series.
				MarkerShape[] markertypes = new MarkerShape[16];
				for( int i = 0; i < 16; i++ )
					markertypes[i] = MarkerShape.None;

				if( _configuration.GRAPHOPTIONS.Show_Markers == true )
				{
					dispmarkertype = (short)3;
					markertypes[0] = MarkerShape.Dot;
					markertypes[1] = MarkerShape.Circle;
					markertypes[2] = MarkerShape.Square;
					markertypes[3] = MarkerShape.Diamond;
					markertypes[4] = MarkerShape.Pentagon;
					markertypes[5] = MarkerShape.Hexagon;
					markertypes[6] = MarkerShape.Triangle;
					markertypes[7] = MarkerShape.UpTriangle;
					markertypes[8] = MarkerShape.DownTriangle;
					markertypes[9] = MarkerShape.LeftTriangle;

					markertypes[10] = MarkerShape.Dot;
					markertypes[11] = MarkerShape.Square;
					markertypes[12] = MarkerShape.Diamond;
					markertypes[13] = MarkerShape.Pentagon;
					markertypes[14] = MarkerShape.Hexagon;
					markertypes[15] = MarkerShape.Triangle;
					maxmarkertypes = 16;
				}	

				//				
				// Correct Date Column
				//
				int num = table.Rows.Count;
				// Column 0 must hold DateTime values; the first and last rows give the span that
				// decides the label style.
				DateTime dt1 = (DateTime)table.Rows[0][0];
				DateTime dt2 = (DateTime)table.Rows[num-1][0];
				TimeSpan ts = dt2 - dt1;
				DateAxisMode axismode = DateAxisMode.SingleDay;
				// Example: 08:00 to 23:30 is 15.5 hours and gives MultiDays; 08:00 to 22:00 is 14
				// hours and stays SingleDay.
				if( ts.TotalHours > 15 )
				{
					axismode = DateAxisMode.MultiDays;
				}

				try
				{
					// A first column named "time" in any case overrides the span check; any error
					// here leaves the mode chosen above.
					if( table.Columns[0].ColumnName.ToLower().CompareTo("time")==0 )
					{
						axismode = DateAxisMode.TimeOnly;
					}
				}
				catch {}

				//
				// Required for Windows Form Designer support
				//
				InitializeComponent();
				FormsRelated.StandardFormSettings( this );

				//
				// Install ChartFX
				//
				this.chart1 = new Chart( chart7, true );

				//
				// Insert range statistics
				//
				this.menuRangeStats = new MenuItem();
				this.menuRangeStats.Index = 3;
				this.menuRangeStats.Text = "Range Statistics";
				this.menuRangeStats.Click += new System.EventHandler( this.menuRangeStats_Click );
				this.menuItemGraphAnalyze.MenuItems.Add( this.menuRangeStats );

				//
				// Add Quick Range Formats
				//
				this.menuQuickFormat = new MenuItem();
				this.menuQuickFormat.Text="Quick Scale";
				this.menuItemGraph.MenuItems.Add( this.menuQuickFormat );

				this.menuQuickFormat_last4 = new MenuItem();
				this.menuQuickFormat_last4.Text = "Last 4 Hours";
				this.menuQuickFormat_last4.Click += new System.EventHandler( this.menuQuickFormat_last4_Click );
				this.menuQuickFormat.MenuItems.Add( this.menuQuickFormat_last4 );
			
				this.menuQuickFormat_last8 = new MenuItem();
				this.menuQuickFormat_last8.Text = "Last 8 Hours";
				this.menuQuickFormat_last8.Click += new System.EventHandler( this.menuQuickFormat_last8_Click );
				this.menuQuickFormat.MenuItems.Add( this.menuQuickFormat_last8 );

				this.menuQuickFormat_last24 = new MenuItem();
				this.menuQuickFormat_last24.Text = "Last 24 Hours";
				this.menuQuickFormat_last24.Click += new System.EventHandler( this.menuQuickFormat_last24_Click );
				this.menuQuickFormat.MenuItems.Add( this.menuQuickFormat_last24 );

				// One slot for the primary axis plus one for each secondary series.
				_yaxis = new Axis[secondary.Length+1];
				this.Text = "Trend Graph: " + title;
				this.chart1.Titles[0].Text = title;
				this.chart1.Palette = GraphPalettes.PaletteName;

				chart1.Extensions.Add( _chartannotations );

				_chartannotations.EnableUI = true;
				_chartannotations.ToolBar.Visible = true;
				// Chart axis 2 is the X axis, which is why the secondary loop below skips index 2.
				Axis xm = chart1.Axis[ 2 ];
				xm.Title.Text = "";
				if( axismode == DateAxisMode.MultiDays )
				{	
					xm.LabelsFormat.Format = AxisFormat.DateTime;
					xm.Staggered = true;
					xm.LabelsFormat.CustomFormat = TimeFormat.FormatString( 
						TimeFormat.TimeDetailsType.ShortestDateAndTime );
				}

				if( axismode == DateAxisMode.SingleDay )
				{
					xm.LabelsFormat.Format = AxisFormat.Time;
					xm.LabelsFormat.CustomFormat = TimeFormat.FormatString( 
						TimeFormat.TimeDetailsType.ShortestHoursAndMinutes );

					xm.Title.Text = dt1.ToLongDateString();
				}

				if( axismode == DateAxisMode.TimeOnly )
				{
					xm.LabelsFormat.Format = AxisFormat.Time;
					xm.LabelsFormat.CustomFormat = TimeFormat.FormatString( 
						TimeFormat.TimeDetailsType.Time_Only );
					xm.Title.Text = "";
				}

				xm.Gridlines = true;
				xm.Staggered = false;

				//
				// Set Data
				//
				chart1.DataSource = table;

				//
				// Turn on pertinent yvals
				//
				string Name = "";
				// counter counts the series made visible in both loops and becomes _numseries.
				int counter = 0;
				_numseries = 0;

				// Just so we can check that all y axis are satisfied
				bool[] axes = new bool[table.Columns.Count];
				// axes is indexed by series index; entries left false after both loops have their
				// series hidden.
				for( int i = 0; i < table.Columns.Count; i++ )
				{
					axes[i] = false;
				}

				foreach( int p in primary )
				{
					// Only the first primary series becomes the analysis column.
					if( _analysiscolumn < 0 )
					{
						_analysiscolumn = p;
					}

					// Name is taken only from the first primary column, so every primary series
					// looks up the same "Sensor_" property below.
					if( Name.Length == 0 )
					{
						Name = table.Columns[p+1].ColumnName;
					}
					SeriesAttributes sa = chart1.Series[p];
					sa.YAxis = YAxis.Primary;
					sa.Visible = true;
					xm.ForceZero = false;
					axes[ p ] = true;
						
					sa.MarkerSize = dispmarkertype;
					// With markers on, the 17th series reuses shape 0 because of the wrap check
					// further down.
					sa.MarkerShape = markertypes[markersize++];
					sa.ChartFX7Object.Line.Width = (short)_configuration.GRAPHOPTIONS.LineWidth;

					int sensornum = -1;
					try
					{
						// The sensor number comes from a "Sensor_<column name>" table property; a
						// missing or non-numeric value leaves -1.
						sensornum = int.Parse((string)table.ExtendedProperties["Sensor_" + Name ]);
					}
					catch {}

					bool compositegraph = false;

					// Fallback: the table-wide "PrimarySensor" property, and if a "CompositeGraph"
					// property is also present, sensor colours are not applied.
					if( sensornum < 0 )
					{
						try
						{
							sensornum = int.Parse((string)table.ExtendedProperties["PrimarySensor"]);

							if( table.ExtendedProperties.Contains( "CompositeGraph" ) )
							{
								compositegraph = true;
							}
						}
						catch {}
					}

					if( _primarysensornum < 0 )
					{
						if( sensornum >= 0 )
						{
							_primarysensornum = sensornum;
						}
					}

					try
					{
						// Sensor colours are used only when the option is on and the graph is not
						// composite; any lookup failure keeps the palette colour.
						if( _configuration.GRAPHOPTIONS.UseParamColors == true && 
							compositegraph == false )
						{
							Color dispcolor = _sensors.GetSensorColor( sensornum, false );
							// Black is treated as "no sensor colour", so the palette colour stays.
							if( dispcolor != Color.Black )
							{
								sa.Color = dispcolor;
							}
						}
					}
					catch  {}
												
					if( markersize >= maxmarkertypes )
						markersize = 0;

					counter++;
				}

				// Chart axis 0 is the primary Y axis; its title is the normalized name of the
				// first primary column.
				xm = this.chart1.Axis[0];
				xm.Title.Text = Sensors.NormalizeSensorName(Name);
				xm.ForceZero = false;
				xm.Visible = true;
				xm.AdjustScale();
				xm.Gridlines = true;

				try
				{
					// The number format comes from a "Format_<column name>" table property for the
					// first primary column; if it is missing, the default format stays.
					string cname = table.Columns[primary[0]+1].ColumnName;
					string fformat = (string)table.ExtendedProperties["Format_" + cname];

					xm.DataFormat.CustomFormat = fformat;
				}
				catch {}

				//
				// Anchor Primary Axis
				//
				_yaxis[0] = xm;
				// index is the next free _yaxis slot for secondary axes.
				int index = 1;

				//
				// Add Secondary Axis
				//
				int lastyindex = 1;
				
				// Secondary series get chart axes 1, 3, 4, 5 and so on: with three secondaries
				// they use axes 1, 3 and 4, and each axis sits on the right with its own title and
				// format.
				foreach( int s in secondary )
				{
					Name = table.Columns[s+1].ColumnName;
					SeriesAttributes sa = this.chart1.Series[s];

					// The chart axis index is cast directly to the YAxis enum, so the enum value
					// must match the axis index.
					sa.YAxis = (YAxis)lastyindex;
					sa.Visible = true;

					sa.MarkerSize = dispmarkertype;
					sa.MarkerShape = markertypes[markersize++];
					if( markersize >= maxmarkertypes )
						markersize = 0;
						
					axes[ s ] = true;
					sa.ChartFX7Object.Line.Width = (short)_configuration.GRAPHOPTIONS.LineWidth;

					try
					{
						int sensornum = int.Parse((string)table.ExtendedProperties["Sensor_" + Name ]);
						Color dispcolor = _sensors.GetSensorColor( sensornum, false );
						if( dispcolor != Color.Black )
						{
							sa.Color = dispcolor;
						}
					}
					catch {}


					xm = this.chart1.Axis[ lastyindex ];
					xm.Position = AxisPosition.Right;
					xm.Gridlines = false;
					xm.ForceZero = false;
					xm.AdjustScale();

					xm.Title.Text = Name;
					string fformat = (string)table.ExtendedProperties["Format_" + Name];
					xm.DataFormat.CustomFormat = fformat;

					_yaxis[index] = xm;
					index++;

					//
					// Skip axis #2, which is the X axis
					//
					lastyindex++;
					// After axis 1 the counter would reach 2, which is the X axis, so it moves on
					// to 3.
					if( lastyindex == 2 )
						lastyindex++;

					counter++;
				}

				// Series not named in primary or secondary are hidden.
				for( int i = 0; i < axes.Length; i++ )
				{
					if( axes[i] == false )
					{
						this.chart1.Series[i].Visible = false;
					}
				}

				this._numseries = counter;

				//
				// Pick tool bar from registry
				//
				int advancedtoolbar = (int)RegistryRelated.GetRENTALIXRegistryItem( "AdvancedToolBar",1);
				// The advanced toolbar is shown only when the stored setting (default 1) is
				// non-zero and the render mode is Normal; the menu check mark follows the setting
				// alone.
				this.chart1.ToolBar = ( advancedtoolbar != 0 && rendermode == RenderModeType.Normal );
				this.chart1.ContextMenus = false;
				this.menuItemAdvOptions.Checked = ( advancedtoolbar != 0 );
				int commentstoolbar = (int)RegistryRelated.GetRENTALIXRegistryItem( "CommentsToolBar", 1);
				this._chartannotations.ToolBar.Visible = ( commentstoolbar != 0 && rendermode == RenderModeType.Normal );
				this.menuItemToolbarsAnnotations.Checked = ( commentstoolbar != 0 );

				//
				// Pick legend
				//
				this.chart1.SerLegBox = false;
				// In Auto mode the legend appears only when more than one series is plotted;
				// Always shows it even for a single series.
				if( _configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.Auto && counter > 1 )
				{
					this.chart1.SerLegBox = true;
				}
				else if( _configuration.GRAPHOPTIONS.ShowLegend == GraphOptions.LegendMode.Always )
				{
					this.chart1.SerLegBox = true;
				}

				this.chart1.SerLegBoxObj.Docked = Docked.Left;
				this.chart1.SerLegBoxObj.Alignment = ToolAlignment.Far;
				this.chart1.Chart3D = _configuration.GRAPHOPTIONS.Three_Dimensional_Effect;

				//
				// Area Charts only if there are no NULLS
				//
				if( DataRelated.TableContainsNulls( table ) == true )
				{
					//
					// Plot points because data contains Nulls at
					// some point
					//
					this.chart1.Gallery = Gallery.Scatter;
				}
				else if( _configuration.GRAPHOPTIONS.AreaChart == true )
				{
					// Area fill is used only when the table has no nulls and the option is set;
					// otherwise the chart draws lines.
					this.chart1.Gallery = Gallery.Area;
				}
				else
				{
					this.chart1.Gallery = Gallery.Lines;
				}

				// Adding events is possible only when notes exist and include an Events note.
				menuItemEditAddEvents.Enabled = false;
					
				if( _notes != null && _notes.HasType( Notes.NoteType.Events ) == true )
				{
					menuItemEditAddEvents.Enabled = true;
				}

				this.chart1.ToolBarObj.RemoveAt( 0, 1 );
				this.chart1.ToolBarObj.RemoveAt( 3, 1 );
				this.chart1.ToolBarObj.RemoveAt( 11, 1 );
				this.chart1.ToolBarObj.RemoveAt( 12, 1 );

				chart1.Zoom = true;
				EnableMenus();

				// Axis auto-scaling waits for the first paint through this handler.
				this.chart1.PostPaint += new WHEventHandler( ChartPostPaint );
				this.chart1.MouseDown += new MouseEventHandlerX( chart1_MouseDown );
				chart1.ChartFX7Object.AxesY[0].Grids.Interlaced = _configuration.GRAPHOPTIONS.Interlaced;
				chart1.ChartFX7Object.AxesY[0].Grids.InterlacedColor = _configuration.GRAPHOPTIONS.Interlace_Color;
			}
			catch( System.Exception x )
			{
				// Logged only; the constructor does not rethrow, so the caller still gets a form.
				_errorlogger.Add("Error building graph", x, ErrorLogger.ErrorType.Exception, "XY:Construct" );
			}
		}
		/// <summary>
		/// Overrides the primary Y axis title set by the constructor; FindAxes and AutoAddAlarms
		/// read this title.
		/// </summary>
		public string PrimaryAxisName
		{
			set{
				chart1.Axis[0].Title.Text = value;
			}
		}

		/// <summary>
		/// Runs AutoScaleAxes on the first paint only, so later repaints do not undo user or forced
		/// scales.
		/// </summary>
		private void ChartPostPaint( object o, WHEventArgs e )
		{
			if( _autoscaledaxes == false )
			{
				AutoScaleAxes();
				_autoscaledaxes = true;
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(XYGraph));
			this.mainMenuGraph = new System.Windows.Forms.MainMenu(this.components);
			this.menuItemFile = new System.Windows.Forms.MenuItem();
			this.menuItemFileSaveAs = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrint = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrintPreview = new System.Windows.Forms.MenuItem();
			this.menuItemFilePrintSetup = new System.Windows.Forms.MenuItem();
			this.menuItem3 = new System.Windows.Forms.MenuItem();
			this.menuItemFileClose = new System.Windows.Forms.MenuItem();
			this.menuItem1 = new System.Windows.Forms.MenuItem();
			this.menuItemEdit = new System.Windows.Forms.MenuItem();
			this.menuItemEditCopy = new System.Windows.Forms.MenuItem();
			this.menuItemGraph = new System.Windows.Forms.MenuItem();
			this.menuItemEditAddEvents = new System.Windows.Forms.MenuItem();
			this.menuItemEditAddAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemEditClearAlarms = new System.Windows.Forms.MenuItem();
			this.menuItemEditForceScale = new System.Windows.Forms.MenuItem();
			this.menuItemGraphEditTitle = new System.Windows.Forms.MenuItem();
			this.menuItemRestoreScale = new System.Windows.Forms.MenuItem();
			this.menuItemGraphSaveNote = new System.Windows.Forms.MenuItem();
			this.menuItemToolbars = new System.Windows.Forms.MenuItem();
			this.menuItemAdvOptions = new System.Windows.Forms.MenuItem();
			this.menuItemToolbarsAnnotations = new System.Windows.Forms.MenuItem();
			this.menuItemGraphAnalyze = new System.Windows.Forms.MenuItem();
			this.menuItemAnalysisSelectRange = new System.Windows.Forms.MenuItem();
			this.menuItem2 = new System.Windows.Forms.MenuItem();
			this.menuItemAnalyzeVentCal = new System.Windows.Forms.MenuItem();
			this.menuItemAnalyzeVCEQ = new System.Windows.Forms.MenuItem();
			this.chart7 = new ChartFX.WinForms.Chart();
			((System.ComponentModel.ISupportInitialize)(this.chart7)).BeginInit();
			this.SuspendLayout();
			// 
			// mainMenuGraph
			// 
			this.mainMenuGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						 this.menuItemFile,
																						 this.menuItemEdit,
																						 this.menuItemGraph,
																						 this.menuItemToolbars,
																						 this.menuItemGraphAnalyze});
			// 
			// menuItemFile
			// 
			this.menuItemFile.Index = 0;
			this.menuItemFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						 this.menuItemFileSaveAs,
																						 this.menuItemFilePrint,
																						 this.menuItemFilePrintPreview,
																						 this.menuItemFilePrintSetup,
																						 this.menuItem3,
																						 this.menuItemFileClose,
																						 this.menuItem1});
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
			this.menuItemFilePrintPreview.Text = "Print P&review...";
			this.menuItemFilePrintPreview.Click += new System.EventHandler(this.menuItemFilePrintPreview_Click);
			// 
			// menuItemFilePrintSetup
			// 
			this.menuItemFilePrintSetup.Index = 3;
			this.menuItemFilePrintSetup.MergeOrder = 2;
			this.menuItemFilePrintSetup.Text = "Print &Setup...";
			this.menuItemFilePrintSetup.Click += new System.EventHandler(this.menuItemFilePrintSetup_Click);
			// 
			// menuItem3
			// 
			this.menuItem3.Index = 4;
			this.menuItem3.MergeOrder = 2;
			this.menuItem3.Text = "-";
			// 
			// menuItemFileClose
			// 
			this.menuItemFileClose.Index = 5;
			this.menuItemFileClose.MergeOrder = 3;
			this.menuItemFileClose.Text = "&Close";
			this.menuItemFileClose.Click += new System.EventHandler(this.menuItemFileClose_Click);
			// 
			// menuItem1
			// 
			this.menuItem1.Index = 6;
			this.menuItem1.MergeOrder = 4;
			this.menuItem1.Text = "-";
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
			// menuItemGraph
			// 
			this.menuItemGraph.Index = 2;
			this.menuItemGraph.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						  this.menuItemEditAddEvents,
																						  this.menuItemEditAddAlarms,
																						  this.menuItemEditClearAlarms,
																						  this.menuItemEditForceScale,
																						  this.menuItemGraphEditTitle,
																						  this.menuItemRestoreScale,
																						  this.menuItemGraphSaveNote});
			this.menuItemGraph.MergeOrder = 3;
			this.menuItemGraph.Text = "&Graph";
			// 
			// menuItemEditAddEvents
			// 
			this.menuItemEditAddEvents.Index = 0;
			this.menuItemEditAddEvents.Text = "Add E&vents";
			this.menuItemEditAddEvents.Click += new System.EventHandler(this.menuItemEditAddEvents_Click);
			// 
			// menuItemEditAddAlarms
			// 
			this.menuItemEditAddAlarms.Index = 1;
			this.menuItemEditAddAlarms.Text = "&Add Alarms...";
			this.menuItemEditAddAlarms.Click += new System.EventHandler(this.menuItemEditAddAlarms_Click);
			// 
			// menuItemEditClearAlarms
			// 
			this.menuItemEditClearAlarms.Index = 2;
			this.menuItemEditClearAlarms.Text = "C&lear Alarms and Events";
			this.menuItemEditClearAlarms.Click += new System.EventHandler(this.menuItemEditClearAlarms_Click);
			// 
			// menuItemEditForceScale
			// 
			this.menuItemEditForceScale.Index = 3;
			this.menuItemEditForceScale.Text = "&Force Scale...";
			this.menuItemEditForceScale.Click += new System.EventHandler(this.menuItemEditForceScale_Click);
			// 
			// menuItemGraphEditTitle
			// 
			this.menuItemGraphEditTitle.Index = 4;
			this.menuItemGraphEditTitle.Text = "&Edit Title...";
			this.menuItemGraphEditTitle.Click += new System.EventHandler(this.menuItemGraphEditTitle_Click);
			// 
			// menuItemRestoreScale
			// 
			this.menuItemRestoreScale.Index = 5;
			this.menuItemRestoreScale.Text = "&Restore Scale";
			this.menuItemRestoreScale.Click += new System.EventHandler(this.menuItemRestoreScale_Click);
			// 
			// menuItemGraphSaveNote
			// 
			this.menuItemGraphSaveNote.Index = 6;
			this.menuItemGraphSaveNote.Text = "&Save to Graph File";
			this.menuItemGraphSaveNote.Click += new System.EventHandler(this.menuItemGraphSaveNote_Click);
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
			// menuItemGraphAnalyze
			// 
			this.menuItemGraphAnalyze.Index = 4;
			this.menuItemGraphAnalyze.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																								 this.menuItemAnalysisSelectRange,
																								 this.menuItem2,
																								 this.menuItemAnalyzeVentCal,
																								 this.menuItemAnalyzeVCEQ});
			this.menuItemGraphAnalyze.MergeOrder = 3;
			this.menuItemGraphAnalyze.Text = "Analyze";
			// 
			// menuItemAnalysisSelectRange
			// 
			this.menuItemAnalysisSelectRange.Index = 0;
			this.menuItemAnalysisSelectRange.Shortcut = System.Windows.Forms.Shortcut.CtrlA;
			this.menuItemAnalysisSelectRange.Text = "Select Range";
			this.menuItemAnalysisSelectRange.Click += new System.EventHandler(this.menuItemAnalysisSelectRange_Click);
			// 
			// menuItem2
			// 
			this.menuItem2.Index = 1;
			this.menuItem2.Text = "-";
			// 
			// menuItemAnalyzeVentCal
			// 
			this.menuItemAnalyzeVentCal.Index = 2;
			this.menuItemAnalyzeVentCal.Text = "VentCal - Tracer Decay";
			this.menuItemAnalyzeVentCal.Click += new System.EventHandler(this.menuItemAnalyzeVentCal_Click);
			// 
			// menuItemAnalyzeVCEQ
			// 
			this.menuItemAnalyzeVCEQ.Index = 3;
			this.menuItemAnalyzeVCEQ.Text = "VentCal - Equilibrium";
			this.menuItemAnalyzeVCEQ.Click += new System.EventHandler(this.menuItemAnalyzeVCEQ_Click);
			// 
			// chart7
			// 
			this.chart7.Dock = System.Windows.Forms.DockStyle.Fill;
			this.chart7.Location = new System.Drawing.Point(0, 0);
			this.chart7.Name = "chart7";
			this.chart7.Size = new System.Drawing.Size(536, 477);
			this.chart7.TabIndex = 0;
			// 
			// XYGraph
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
			this.ClientSize = new System.Drawing.Size(536, 477);
			this.Controls.Add(this.chart7);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Menu = this.mainMenuGraph;
			this.Name = "XYGraph";
			this.Text = "SingleXYGraph";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.XYGraph_Closing);
			((System.ComponentModel.ISupportInitialize)(this.chart7)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void menuItemFileClose_Click(object sender, System.EventArgs e)
		{
			Close();
		}

		private void menuItemFilePrint_Click(object sender, System.EventArgs e)
		{
			DoPrint();
		}

		private void menuItemFilePrintSetup_Click(object sender, System.EventArgs e)
		{
			chartUtils.PrintSetup( ref chart1, _errorlogger );
		}

		private void menuItemFilePrintPreview_Click(object sender, System.EventArgs e)
		{
			// preview
			chartUtils.Print( ref chart1, true, _errorlogger );
		}

		private void menuItemEditCopy_Click(object sender, System.EventArgs e)
		{
			DoCopy();
		}

		/// <summary>
		/// Flips the toolbar and its check mark separately; XYGraph_Closing saves the toolbar
		/// state, not the check mark.
		/// </summary>
		private void menuItemAdvOptions_Click(object sender, System.EventArgs e)
		{
			chart1.ToolBar = !chart1.ToolBar;
			menuItemAdvOptions.Checked = ! menuItemAdvOptions.Checked;
		}

		private void menuItemToolbarsAnnotations_Click(object sender, System.EventArgs e)
		{
			this._chartannotations.ToolBar.Visible = !this._chartannotations.ToolBar.Visible;
			menuItemToolbarsAnnotations.Checked = ! menuItemToolbarsAnnotations.Checked;
		}

		private void menuItemEditAddEvents_Click(object sender, System.EventArgs e)
		{
			DoAddEvents();
		}
		/// <summary>
		/// Reads the Events note and adds one X-axis constant line per row: column 0 is parsed as a
		/// date and placed at its OLE date value, and column 1 is the label. Calling it twice adds
		/// every line again.
		/// </summary>
		public void DoAddEvents()
		{
			try
			{
				Events ev = new Events( _notes.Path( Notes.NoteType.Events ) );
				foreach( DataRow row in ev.Table.Rows )
				{
					DateTime dt = DateTime.Parse( row[0].ToString() );
					string text = (string)row[1];

					double cat = dt.ToOADate();
					// Uses the shared line counter, so events are added after any alarm or
					// selection lines already present.
					ConstantLine cline = this.chart1.ConstantLines[ _constantlinecount++ ];
					cline.Value = cat;
					cline.Color = _configuration.GRAPHOPTIONS.Event_Color;
					cline.Axis = AxisItem.AxisX;
					cline.Text = text;
					cline.Width = 2;
				}
				_dirty = true;
			}
			catch( System.Exception x )
			{
				_errorlogger.Add("Unable to add events", x, ErrorLogger.ErrorType.Exception, "XY:AddEvents" );
				MessageBox.Show( "Error encountered while adding events", "Error", 
					MessageBoxButtons.OK, MessageBoxIcon.Warning );
			}
		}
		private void menuItemEditForceScale_Click(object sender, System.EventArgs e)
		{
			try
			{
				// The dialog receives the chart and the known Y axes and changes their scales
				// itself; on OK, zoom is turned off and on again so the view is reset while zoom
				// stays enabled.
				ForceScaleDlg dlg = new ForceScaleDlg( chart1, _yaxis );
				DialogResult result = dlg.ShowDialog();
				if( System.Windows.Forms.DialogResult.OK == result ) 
				{
					if( chart1.Zoom == true )
						chart1.Zoom = false;
					chart1.Zoom = true;
					_dirty = true;
				}
			}
			catch( System.Exception x )
			{
				_errorlogger.Add("Unable to force scale", x, ErrorLogger.ErrorType.Exception, "XY:ForceScale" );
				MessageBox.Show( "Error encountered during rescale", "Error", 
					MessageBoxButtons.OK, MessageBoxIcon.Warning );
			}
		}

		private void menuItemEditAddAlarms_Click(object sender, System.EventArgs e)
		{
			try
			{
				string OAMessage=""; // If this variable contains and exception, 
									 // something about AutoAlarm failed, but it does not signal 
									 // that the routine should die.

				AddAlarm dlg = new AddAlarm();
				DialogResult result = dlg.ShowDialog();
				if( System.Windows.Forms.DialogResult.OK == result ) 
				{
					// AddToGraph lets the dialog add lines with the shared counters; AddPreset
					// loads a standards file through AutoAddAlarms. Either path marks the graph as
					// modified.
					if( dlg.AddType == AddAlarm.AxisAddType.AddToGraph )
					{
						dlg.Add( ref this.chart1, ref this._constantlinecount, ref this._striplinecount );
					}
					if( dlg.AddType == AddAlarm.AxisAddType.AddPreset )
					{
						AutoAddAlarms( dlg.PresetPath, out OAMessage );
					}
					_dirty = true;
				}
			}
			catch( System.Exception x )
			{
				_errorlogger.Add("Unable to add alarm", x, ErrorLogger.ErrorType.Exception, "XY:ForceScale" );
				MessageBox.Show( "Error encountered adding alarm", "Error", 
					MessageBoxButtons.OK, MessageBoxIcon.Warning );
			}
		}

		/// <summary>
		/// Removes every constant line and stripe, including events and selection lines, and resets
		/// both counters so new lines start at index 0.
		/// </summary>
		private void menuItemEditClearAlarms_Click(object sender, System.EventArgs e)
		{
			chart1.ConstantLines.Clear();
			chart1.Stripes.Clear();
			this._constantlinecount = 0;
			this._striplinecount = 0;
		}

		/// <summary>
		/// Offers to save changes, then stores both toolbar states as 1 or 0; the constructor reads
		/// these back with a default of 1.
		/// </summary>
		private void XYGraph_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			CheckDirty();
			int advancedtoolbar = 0;
			if( this.chart1.ToolBar == true )
			{
				advancedtoolbar = 1;
			}
			RegistryRelated.WriteRENTALIXRegistryItem( "AdvancedToolBar", advancedtoolbar );

			int commentstoolbar = 0;
			if( this._chartannotations.ToolBar.Visible == true )
			{
				commentstoolbar = 1;
			}
			RegistryRelated.WriteRENTALIXRegistryItem( "CommentsToolBar", commentstoolbar );
		}

		#region IWSPCForm Members

		public ErrorLogger Logger
		{
			get { return _errorlogger; }
		}

		public void DoPrint()
		{
			chartUtils.Print( ref this.chart1, false, _errorlogger );
		}

		public void DoCopy()
		{
			chartUtils.CopyClipBoard( ref this.chart1);
		}

		private void menuItemFileSaveAs_Click(object sender, System.EventArgs e)
		{
			SaveAsBitmap();
		}

		private void SaveAsBitmap()
		{
			chartUtils.SaveAsBitmap( ref this.chart1, _errorlogger );
		}

		private void menuItemRestoreScale_Click(object sender, System.EventArgs e)
		{
			if( chart1.Zoom == true )
				chart1.Zoom = false;
			chart1.Zoom = true;
		}

		private void menuItemGraphEditTitle_Click(object sender, System.EventArgs e)
		{
			Title title = chart1.Titles[ 0 ];
			EditTitle et = new EditTitle( title.Text );
			if( DialogResult.OK == et.ShowDialog() )
			{
				title.Text = et.Title;
				_dirty = true;
			}
		}

		private void menuItemGraphSaveNote_Click(object sender, System.EventArgs e)
		{
			SaveGraphNote();
		}

		/// <summary>
		/// Does nothing without notes. If a graph note exists, Yes removes the old notes first, No
		/// keeps them and appends, and Cancel (the default button) aborts. It then exports the
		/// chart in GWX format to the next note name.
		/// </summary>
		private void SaveGraphNote()
		{
			if( this._notes == null )
				return;

			if( this._notes.HasType( Notes.NoteType.Graph ) == true )
			{
				DialogResult res =
					MessageBox.Show( "A Graph Note already exists, would you like to overwrite it? Select NO to append.",
					"", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3 );
				if( res == DialogResult.Yes )
				{
					if( this._notes.RemoveAllGraphNotes() == false )
					{
						MessageBox.Show( "There was an error removing the previous graph notes. Please use Note Manager to remove the unwanted Graph Notes.",
							"Error", 
							MessageBoxButtons.OK, MessageBoxIcon.Warning );
					}
				}
				if( res == DialogResult.Cancel )
					return;
			}
			string name = this._notes.NextGraphNote();
			try
			{
				this.chart1.Export( FileFormat.GWX, name );
				// Cleared only after a successful export, so a failed save still triggers the
				// prompt on close.
				_dirty = false;
			}
			catch( Exception x )
			{
				_errorlogger.Add("Unable to Save Graph Note", x, ErrorLogger.ErrorType.Exception, "XY:SaveNote" );
			}
		}

		/// <summary>
		/// Any annotation on the chart counts as a change. When something changed, the user is
		/// offered a graph note if notes exist, otherwise a bitmap file.
		/// </summary>
		private void CheckDirty()
		{
			try
			{
				if( this._chartannotations.List.Count > 0 )
				{
					_dirty = true;
				}
			}
			catch {}
			if( _dirty == true )
			{
				if( _notes != null )
				{
					if( DialogResult.Yes == 
						MessageBox.Show( "You have modified the graph, would you like to save it as a Graph Note?",
						"Save to Graph Note", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1 ) )
					{
						SaveGraphNote();
					}
				}
				else
				{
					if( DialogResult.Yes == 
						MessageBox.Show( "You have modified the graph, would you like to save it to a bitmap file?",
						"Save Graph as Bitmap", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1 ) )
					{
						SaveAsBitmap();
					}
				}
			}
		}

		#endregion

		/// <summary>
		/// Finds all axes on this graph whose lower case title contains
		/// the supplied name
		/// </summary>
		/// <param name="name">Query search name</param>
		/// <returns>Appropriate Axes matching the name</returns>
		protected Axis[] FindAxes( string name )
		{
			ArrayList foundaxes = new ArrayList();

			//
			// We put the whole thing in a try, because some axes may be empty, this results
			// in a crash if hidden axes are accessed without checking for existence
			//
			try
			{
				foreach( Axis ax in this._yaxis )
				{
					// Titles are lower-cased before the search and name is not, so callers must
					// pass lower-case text; matching is by substring, so "co2" matches "CO2
					// (ppm)".
					if( ax != null && ax.Title.Text.ToLower().IndexOf( name ) >= 0 )
					{
						foundaxes.Add( ax );
					}
				}
				Axis[] axes = new Axis[foundaxes.Count];
				for( int i = 0; i < foundaxes.Count; i++ )
					axes[i] = (Axis)foundaxes[i];
				return axes;
			}
			catch {}
			// Reached only when the search throws.
			return null;
		}

		/// <summary>
		/// Each XML entry lists semicolon-separated aliases with a MIN and a MAX value. Matching
		/// axes get that range, widened where the plotted data goes beyond it. All other axes get
		/// finer steps when their range is small. Any error, including a missing file, is logged
		/// and stops the pass.
		/// </summary>
		public void AutoScaleAxes()
		{
			ArrayList transparentaxes = new ArrayList();

			//
			// We put it in a try, because the user may specify poorly, becuase this is a user entered
			// file
			//
			try
			{
				// The defaults file name is appended directly to RootPath, so RootPath must end
				// with a separator.
				string path = AutoAxisStandards.RootPath;
					path += "axisdefaults.xml";

				//
				// Document is our XML description
				//
				XmlDocument doc=new XmlDocument();
				doc.Load( path );

				foreach( XmlNode node in doc.DocumentElement )
				{

					//
					// Find axes with aliases for top and bot
					//
					string aliases = node["ALIAS"].InnerText.ToLower();

					// A missing element or a non-numeric value throws, which ends the whole pass
					// at the catch.
					double minscale = double.Parse( node["MIN"].InnerText );
					double maxscale = double.Parse( node["MAX"].InnerText );

					char[] delimiter = {';'};
					foreach( string alias in aliases.Split( delimiter ) )
					{
						foreach( Axis axis in FindAxes( alias ) )
						{
							if( axis != null )
							{
								// Titles of matched axes are recorded so the small-range pass
								// below leaves them alone.
								transparentaxes.Add( axis.Title.Text );

								double amin = axis.Min;
								double amax = axis.Max;

								// Example: MIN 0, MAX 2000, and an axis showing 350 to 2500 gives
								// 0 to 2500; the lower bound stays 0 because 350 is not below it.
								axis.Max = maxscale;
								axis.Min = minscale;

								if( amin < minscale )
									axis.Min = amin;
								if( amax >  maxscale)
									axis.Max = amax;
							}
						}
					}
				}
				foreach( Axis ax in this._yaxis )
				{
					bool found = false;
					foreach( object o in transparentaxes )
					{
						if( ((string)o).CompareTo(ax.Title.Text) == 0 )
							found = true;
					}

					//
					// Adjust Axis
					//
					if( found == false )
					{
						// The checks run in sequence, so a later one overrides an earlier one: a
						// range of 1.5 first gets step 0.5 with N1, then step 0.1 with N2; a range
						// of 0 also becomes -1 to 1 so the flat line is visible.
						double range = ax.Max - ax.Min;

						//
						// Must space marker to be visible
						//
						if( range < 5 )
						{
							ax.Step = 0.5;
							ax.LabelsFormat.Format = AxisFormat.Number;
							ax.LabelsFormat.CustomFormat = "N1";
						}
						if( range < 2 )
						{
							ax.Step = 0.1;
							ax.LabelsFormat.Format = AxisFormat.Number;
							ax.LabelsFormat.CustomFormat = "N2";
						}
						if( range == 0 )
						{
							ax.Step = 0.1;
							ax.LabelsFormat.Format = AxisFormat.Number;
							ax.LabelsFormat.CustomFormat = "N2";
							ax.Min = -1;
							ax.Max = 1;
						}
					}
				}
				this.Refresh();
				this.chart1.Refresh();
			}
			catch( System.Exception x )
			{
				_errorlogger.Add("Error during Auto-Scale Axes", x, ErrorLogger.ErrorType.Exception, "XY:AutoScale" );
			}
		}

		/// <summary>
		/// Draws a grey, unlabelled X-axis line at the given time using the shared constant-line
		/// counter.
		/// </summary>
		public void DoAddSelectLine(DateTime dt)
		{
			double cat = dt.ToOADate();
			ConstantLine cline = this.chart1.ConstantLines[ _constantlinecount++ ];
			cline.Value = cat;
			cline.Color = Color.Gray;
			cline.Axis = AxisItem.AxisX;
			cline.Text = "";
			cline.Width = 2;
		}

		/// <summary>
		/// In analysis mode the click's X pixel is converted to an X value, which is an OLE date.
		/// The first click sets the start and the second sets the end and leaves analysis mode;
		/// later clicks do nothing until Select Range is chosen again.
		/// </summary>
		private void chart1_MouseDown(object sender, MouseEventArgsX e)
		{
			try
			{
				if( _inanalysis == true )
				{

					int col = e.Location.X;

					double value = this.chart1.AxisX.PixelToValue( col );

					if( _analysisclickcount == 0 )
					{
						_analysisstartdate = DateTime.FromOADate( value );
						DoAddSelectLine( _analysisstartdate );
						_analysisclickcount++;
					}
					else if( _analysisclickcount == 1 )
					{
						_analysisenddate = DateTime.FromOADate( value );
						DoAddSelectLine( _analysisenddate );
						this._inanalysis = false;
						this.chart1.Zoom = true;
					}
				}
			}
			catch {}
		}

		/// <summary>
		/// Starts a new two-click selection: clears every line and stripe, resets both counters,
		/// and puts the range back to the MinValue/MaxValue "none" marker.
		/// </summary>
		private void menuItemAnalysisSelectRange_Click(object sender, System.EventArgs e)
		{
			string name = "ANXSELRNG";
			// The help box appears only while OneTimeBox.ShowBox returns true for this key.
			if( OneTimeBox.ShowBox( name ) )
			{
				OneTimeBox otb = new OneTimeBox( "Select Range",
					"To select a range, click the left mouse button once at the start of the range, then click again at the end of the range. " +
					"Do NOT hold and drag the cursor. You may also use the shortcut key CTRL-A to select a range.", name );
				otb.ShowDialog();
			}

			chart1.ConstantLines.Clear();
			chart1.Stripes.Clear();
			this._constantlinecount = 0;
			this._striplinecount = 0;
			this._inanalysis = true;
			this._analysisclickcount = 0;
			this._analysisstartdate = DateTime.MinValue;
			this._analysisenddate = DateTime.MaxValue;

			chart1.Cursor = Cursors.Cross;
		}

		/// <summary>
		/// Tracer-decay analysis: requires the license check to pass, a selected range, and a
		/// primary column whose name contains "co2" or "carbon dioxide" in any case. It passes only
		/// that column, cut to the range and cleared of NaNs, to the wizard.
		/// </summary>
		private void menuItemAnalyzeVentCal_Click(object sender, System.EventArgs e)
		{
			if( CanUseVentCal() == false ) return;
			if( _analysisstartdate ==  DateTime.MinValue ||
				_analysisenddate == DateTime.MaxValue )
			{
				MessageBox.Show( "Please select a range to analyze before choosing VentCal", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error );
				return;
			}
			if( this._numseries > 1 )
			{
				MessageBox.Show( "This graph contains more than one axes. Only the primary axis will be used in the analysis.", "Warning",
					MessageBoxButtons.OK, MessageBoxIcon.Information );
			}

			string name = "";
			try
			{
				name = this._table.Columns[this._analysiscolumn+1].ColumnName;
			}
			catch{}

			// The column name stays empty if the lookup throws, so that case fails this test too.
			if( name.ToLower().Contains("co2") == false &&
				name.ToLower().Contains("carbon dioxide") == false )
			{
				MessageBox.Show( "The tracer decay analysis requires a CO2 parameter.",
					"Error", 
					MessageBoxButtons.OK, 
					MessageBoxIcon.Information );
				return;
			}

		
			int[] cols = { this._analysiscolumn };

			DataTable truncdt = DataRelated.TimeTruncateDataTable(
				_table, cols, 
				_analysisstartdate,
				_analysisenddate );
			truncdt = DataRelated.FilterNANsFromTable( truncdt );

			ExperimentHeader header = new ExperimentHeader();

			VentCal_TD vcd = new VentCal_TD();
			ArrayList VentCalTD = new ArrayList();
			VentCalTD.Add( vcd );
			vcd.LocationData = truncdt;

			ExperimentData exData = new ExperimentData();

			GenericWizard gw = new GenericWizard( VentCalTD, exData );
			gw.Run();
		}

		/// <summary>
		/// Equilibrium analysis: unlike tracer decay, with no range selected it offers to use the
		/// whole graph. After the wizard runs, it draws the equilibrium period and CO2 band onto
		/// the chart.
		/// </summary>
		private void menuItemAnalyzeVCEQ_Click(object sender, System.EventArgs e)
		{
			if( CanUseVentCal() == false ) return;
			if( _analysisstartdate ==  DateTime.MinValue ||
				_analysisenddate == DateTime.MaxValue )
			{
				if( System.Windows.Forms.DialogResult.Cancel== MessageBox.Show( 
				"You did not choose a specific range on the graph, the entire graph will be analyzed.", 
				"Error", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1  ) )
				{
					return;
				}

				// The "none" marker values are kept and passed on as the range bounds when the
				// whole graph is used.
				_analysisstartdate = DateTime.MinValue;
				_analysisenddate = DateTime.MaxValue;
			}
			if( this._numseries > 1 )
			{
				MessageBox.Show( "This graph contains more than one axes. Only the primary axis will be used in the analysis.", "Warning",
					MessageBoxButtons.OK, MessageBoxIcon.Information );
			}

			string name = "";
			try
			{
				name = this._table.Columns[this._analysiscolumn+1].ColumnName;
			}
			catch{}

			if( name.ToLower().Contains("co2") == false &&
				name.ToLower().Contains("carbon dioxide") == false )
			{
				MessageBox.Show( "The tracer decay analysis requires a CO2 parameter.",
					"Error", 
					MessageBoxButtons.OK, 
					MessageBoxIcon.Information );
				return;
			}

		
			int[] cols = { this._analysiscolumn };

			DataTable truncdt = DataRelated.TimeTruncateDataTable(
				_table, cols, 
				_analysisstartdate,
				_analysisenddate );

			ExperimentHeader header = new ExperimentHeader();

			VentCal_EQ vceq = new VentCal_EQ();
			ArrayList VentCalEQ = new ArrayList();
			VentCalEQ.Add( vceq );
			vceq.LocationData = truncdt;

			ExperimentData exData = new ExperimentData();

			GenericWizard gw = new GenericWizard( VentCalEQ, exData );
			gw.Run();

			// sc collects messages from the four result lookups; the overlays are drawn only when
			// it is still empty after them.
			System.Collections.Specialized.StringCollection sc = new System.Collections.Specialized.StringCollection();

			string EqStart = exData.ResultsDetail.GetString( "Equilibrium Start", ref sc );
			string EqEnd = exData.ResultsDetail.GetString( "Equilibrium End", ref sc );
			double Median = exData.ResultsDetail.GetDouble( "Median CO2", ref sc );
			double rateplusminus = exData.ResultsDetail.GetDouble( "Equilibrium CO2 Drift +/-", ref sc );
			if( sc.Count == 0 )
			{
				DateTime dt1 = DateTime.Parse( EqStart );
				DateTime dt2 = DateTime.Parse( EqEnd );

				// Existing lines and stripes are removed first, so the overlay starts at index 0
				// of both collections.
				this.chart1.ConstantLines.Clear();
				this.chart1.Stripes.Clear();
				this._striplinecount = 0;
				this._constantlinecount = 0;
				
				// A beige X-axis stripe covers the time span from equilibrium start to equilibrium
				// end.
				Stripe sline = chart1.Stripes[ this._striplinecount++ ];
				sline.From = dt1.ToOADate();
				sline.To = dt2.ToOADate();
				sline.Color = Color.Beige;
				sline.Axis = AxisItem.AxisX;

				// Add Median Line
				ConstantLine cline = this.chart1.ConstantLines[ _constantlinecount++ ];
				cline.Value = Median;
				cline.Color = Color.Blue;
				cline.Axis = AxisItem.AxisY;
				cline.Text = "Median CO2";
				cline.Width = 2;

				// Add Low Line
				cline = this.chart1.ConstantLines[ _constantlinecount++ ];
				// The red limits sit half the drift value on each side of the median: median 800
				// with drift 40 puts them at 780 and 820.
				cline.Value = Median - (rateplusminus/2 );
				cline.Color = Color.Red;
				cline.Axis = AxisItem.AxisY;
				cline.Text = "";
				cline.Width = 2;

				cline = this.chart1.ConstantLines[ _constantlinecount++ ];
				cline.Value = Median + (rateplusminus/2 );
				cline.Color = Color.Red;
				cline.Axis = AxisItem.AxisY;
				cline.Text = "";
				cline.Width = 2;
			}
		}

		/// <summary>
		/// Returns true only when the stored serial, or the one just entered, passes FindUSBDriver
		/// with a result of at least 1. A serial that passes is saved to the registry; a cancelled
		/// or failed entry makes the final check fail.
		/// </summary>
		private bool CanUseVentCal()
		{
			SerialPort serialport = new SerialPort();
			string def = "";
			string serial = (string)RegistryRelated.GetRENTALIXRegistryItem( "LIC:ADDON", (object)def);

			if( serial.Length == 0 )
			{
				MessageBox.Show( 
					"Ventilation Calculations (VentCal) is licensed software and requires a valid serial number to activate. " + 
					"Please enter this number in the dialog box which will follow. The serial number was sent with your GarreLio USB key. " +
					"It is the same serial number you used to activate your GarreLio LAP or AS software. " +
					"If you do not have a serial number, please contact a PrineRex sales associate by emailing sales@vendor.example.",
					"Serial Number", 
					MessageBoxButtons.OK, 
					MessageBoxIcon.Information );

				TextInput ti = new TextInput( "Serial Number", "Please enter your serial number below:", "", false );
				if( DialogResult.OK == ti.ShowDialog() )
				{
					serial = ti.Value;
					if( serialport.FindUSBDriver( serial, USBDRIVER_ADDON ) >= 1 )
					{
						RegistryRelated.WriteRENTALIXRegistryItem( "LIC:ADDON", serial );
					}
					else
					{
						MessageBox.Show( "The serial number you entered is not valid!", 
							"Error", 
							MessageBoxButtons.OK, MessageBoxIcon.Warning );
					}
				}
			}
			// This check runs even after a failed or cancelled entry, on whatever serial is held
			// at this point.
			if( serialport.FindUSBDriver( serial, USBDRIVER_ADDON ) < 1 )
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// Adds alarm lines and stripes from a standards file to the primary axis. If there is no
		/// default standard name it returns before forcepath is looked at, so nothing is added even
		/// when a path is given.
		/// </summary>
		public void AutoAddAlarms( string forcepath, out string OAMessage )
		{
			OAMessage = ""; // Non-empty Message indicates non-critical error happened on the axis scale routine.
			string name = AutoAxisStandards.GetDefaultStandard(false);
			if( name.Length <= 0 )
			{
				return;
			}

			string path = AutoAxisStandards.CreatePath(name);
			// A non-empty forcepath replaces the path built from the default standard.
			if( forcepath != null && forcepath.Length > 0 )
				path = forcepath;
			string axisname = chart1.Axis[0].Title.Text;
			string datapath = (string)_table.ExtendedProperties["DataPath"];
			if( datapath == null )
				datapath = "";

			// The "LCZ_PATH" table property, when present, replaces the "DataPath" property as the
			// data path passed on.
			string LCZfile = (string)_table.ExtendedProperties["LCZ_PATH"];

			if( LCZfile != null )
				datapath = LCZfile;

			AutoAxisStandards auto = new AutoAxisStandards( path );

			auto.AutoAddToChart( this._primarysensornum, axisname, datapath,
				0, ref this.chart1, ref _constantlinecount, ref _striplinecount, out OAMessage );
			// Interlaced grid bands are turned off after alarms are added.
			chart1.ChartFX7Object.AxesY[0].Grids.Interlaced = false;

		}
		/// <summary>
		/// Clears the modified flag, so closing does not prompt to save unless annotations exist,
		/// because CheckDirty counts those on its own.
		/// </summary>
		public void IgnoreChanges()
		{
			this._dirty = false;
		}

		/// <summary>
		/// Applies the named standard with the given CO2 value to the primary axis; unlike the
		/// other overload it does not check for a default standard, and its message output is
		/// dropped.
		/// </summary>
		public void AutoAddAlarms( string stndname, double co2 )
		{
			string path = AutoAxisStandards.CreatePath(stndname);

			string axisname = chart1.Axis[0].Title.Text;

			AutoAxisStandards auto = new AutoAxisStandards( path );

			string OAMessage;
			auto.AutoAddToChart( axisname, 0, co2, ref this.chart1, ref _constantlinecount, ref _striplinecount, out OAMessage );
			chart1.ChartFX7Object.AxesY[0].Grids.Interlaced = false;
		}

		#region IWSPCForm Members

		public void DoExport()
		{
		}

		public void DoAttachPhoto()
		{
		}

		#endregion

		/// <summary>
		/// Range statistics use the same range logic as the equilibrium analysis but without the
		/// CO2 name check; the statistics lines and the median line are shown in a separate window
		/// that does not block the graph.
		/// </summary>
		private void menuRangeStats_Click(object sender, System.EventArgs e)
		{
			if( _analysisstartdate ==  DateTime.MinValue ||
				_analysisenddate == DateTime.MaxValue )
			{
				if( System.Windows.Forms.DialogResult.Cancel== MessageBox.Show( 
					"You did not choose a specific range on the graph, the entire graph will be analyzed.", 
					"Error", MessageBoxButtons.OKCancel, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1  ) )
				{
					return;
				}

				_analysisstartdate = DateTime.MinValue;
				_analysisenddate = DateTime.MaxValue;
			}
			if( this._numseries > 1 )
			{
				MessageBox.Show( "This graph contains more than one axes. Only the primary axis will be used in the analysis.", "Warning",
					MessageBoxButtons.OK, MessageBoxIcon.Information );
			}

			string name = "";
			try
			{
				name = this._table.Columns[this._analysiscolumn+1].ColumnName;
			}
			catch{}

			int[] cols = { this._analysiscolumn };

			DataTable truncdt = DataRelated.TimeTruncateDataTable(
				_table, cols, 
				_analysisstartdate,
				_analysisenddate );

			string[] statLines = DataRelated.Statistics( truncdt );
			
			string medianline;
			double rt = DataRelated.CalculateMedian( truncdt, 1, out medianline );
			
			string collectiveMessages = "";
			if( statLines != null )
			{
				bool isFirstPass = true;
				foreach( string line in statLines )
				{
					if( isFirstPass == false )
					{
						// Lines are joined with CRLF, with none before the first; the median line
						// follows the last statistics line directly and gets a trailing CRLF.
						collectiveMessages += "\r\n";
					}
					collectiveMessages += line;
					isFirstPass = false;
				}
				// double.MinValue from CalculateMedian means there is no median, so the median
				// line is left out; when Statistics returns null, the window shows no text.
				if( rt != double.MinValue )
				{
					collectiveMessages += medianline;
					collectiveMessages += "\r\n";
				}
			}
			TextDisplay td = new TextDisplay( "Statistics for Selected Range", collectiveMessages ); 
			td.Show();
		}

		private void menuQuickFormat_last24_Click(object sender, System.EventArgs e)
		{
			TimeSpan sp = new TimeSpan( 24,0,0 );
			QuickTimeScale( sp );

		}

		private void menuQuickFormat_last8_Click(object sender, System.EventArgs e)
		{
			TimeSpan sp = new TimeSpan( 8,0,0 );
			QuickTimeScale( sp );
		}

		private void menuQuickFormat_last4_Click(object sender, System.EventArgs e)
		{
			TimeSpan sp = new TimeSpan( 4,0,0 );
			QuickTimeScale( sp );
		}

		/// <summary>
		/// Shows the last span of data by moving only the X axis minimum; the maximum stays as it
		/// is. If the table's dates cannot be read, or anything throws, the view is unchanged.
		/// </summary>
		private void QuickTimeScale( System.TimeSpan sp )
		{
			try
			{
				DateTime start;
				DateTime end;
				TimeSpan ts;
				if( DataRelated.TableDateAndSpan( this._table, out start, out end, out ts ) == false )
					return;
				// Example: data ending at 18:00 with a 4-hour span sets the minimum to 14:00; a
				// span longer than the data moves the minimum before the first sample.
				start = end - sp;
				chart1.AxisX.Min = start.ToOADate();
			}
			catch {}
		}

		public void DoAutoStats()
		{

		}

		#region IWSPCForm Members


		public void Execute(string cmd)
		{
			
		}

		#endregion
	}
}
