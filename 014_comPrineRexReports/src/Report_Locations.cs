/*
 * Builds the per-location data section of a report. Report_Locations_Storage holds the
 * serializable options, and Report_Locations reads them. RenderTo walks the locations under the
 * stored site path and emits site-level notes whenever the site directory changes. It skips
 * locations whose name starts with "out", and for each other location it renders a data table,
 * then the note kinds and chart that the option flags select. RenderGraph builds charts off
 * screen, exports them as bitmaps into a temp folder and hands the files to the document. Save
 * writes an element code followed by the serialized options, while Load reads only the options.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using System.Data;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared.Location;
using com.PrineRex.Graph;
using System.Runtime.Serialization.Formatters.Binary;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for Report_Location.
	/// </summary>
	[Serializable()]
	public class Report_Locations_Storage: IReportData
	{
		/// <summary>
		/// The site path whose locations RenderTo enumerates; it is exposed as DataPath.
		/// </summary>
		public string sitepath = "";
		public bool textnotes = true;
		public bool photonotes = false;
		public bool drawingnotes = false;
		public bool statistics = false;
		public bool chart = false;
		public bool events = false;
		/// <summary>
		/// Read only by Description; no rendering step in this class checks it.
		/// </summary>
		public bool alarms = false;
		public bool avgpoints = false;
		public bool wordnotes = false;
		public bool graphnotes = false;
		public bool markers = false;
		public bool threed = false;
		
		/// <summary>
		/// Selects which chart RenderGraph builds when chart is set: XY trend graphs or strip
		/// graphs.
		/// </summary>
		public enum ChartType{ XY, Strip };
		public ChartType charttype = ChartType.XY;

		/// <summary>
		/// Values of 1 or less, including the default -1, leave tables uncondensed;
		/// RenderLocationTable applies the threshold.
		/// </summary>
		public int limit = -1;
		public string headline = "Site/Location Detail";
		
		public void Strip() { }
		public string HeadLine
		{
			get { return headline; }
			set { headline = value; }
		}
		public string DataPath
		{
			get { return sitepath; }
			set {sitepath = value; }
		}
	}
	public class Report_Locations: IReportElement
	{
		#region data storage

		// Storage container
		private Report_Locations_Storage _storage = new Report_Locations_Storage();

		// Misc
		private LicenseType _licensemode = LicenseType.Unknown;
		private DataTable _alarmdata;
		/// <summary>
		/// Numbers the exported chart bitmaps. It only grows for the life of this instance, so each
		/// export gets a new name: location_0.bmp, location_1.bmp and so on.
		/// </summary>
		private int _loccount = 0;
		/// <summary>
		/// Last progress value set by RenderTo and returned by PercentComplete.
		/// </summary>
		private int _percent;

		// properties
		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public DataTable AlarmData { set { _alarmdata = value; } }
		#endregion

		public Report_Locations()
		{
		}
		
		/// <summary>
		/// Copies the option flags into fresh storage; alarms, headline and sitepath keep their
		/// defaults here.
		/// </summary>
		public Report_Locations(int limit, bool avgpoints, bool textnotes, bool photonotes, bool drawingnotes, 
			bool statistics, bool chart, bool events, 
			bool wordnotes, bool graphnotes, bool markers, bool threed, Report_Locations_Storage.ChartType charttype)
		{
			_storage.textnotes = textnotes;
			_storage.photonotes = photonotes;
			_storage.drawingnotes = drawingnotes;
			_storage.statistics = statistics;
			_storage.chart = chart;
			_storage.limit = limit;
			_storage.events = events;
			_storage.avgpoints = avgpoints;
			_storage.charttype = charttype;
			
			_storage.wordnotes = wordnotes;
			_storage.graphnotes = graphnotes;
			_storage.markers = markers;
			_storage.threed = threed;
		}
		#region element interface

		public ReportElements ElementCode{ get { return ReportElements.Locations; } }

		/// <summary>
		/// Deserializes the options from the stream's current position. Save writes an integer
		/// element code first, so the stream must already be past that code when this runs.
		/// </summary>
		public void Load(FileStream fs)
		{
			BinaryFormatter bf = new BinaryFormatter();
			bf.Binder = new ReportDataBinder();
			_storage = (Report_Locations_Storage)(bf).Deserialize(fs);
              
		}

		/// <summary>
		/// The writer is not disposed, because disposing it would close the stream that later
		/// elements are saved to.
		/// </summary>
		public void Save(FileStream fs)
		{
			BinaryWriter bw = new BinaryWriter(fs);
			// element name to tell what kind of data storage to use
			bw.Write((int)ElementCode);
			
			BinaryFormatter bf = new  BinaryFormatter();
			bf.Serialize(fs, this._storage);
		}

		public void RenderTo(IARGDocument doc)
		{
			// Each locations section starts on a new page, and the headline is printed only when
			// it is non-empty.
			doc.ForcePageBreak();

			// print a headline
			if(_storage.HeadLine.Length > 0)
			{
				Report_Text txt = new Report_Text("", _storage.HeadLine, 
					com.PrineRex.DocumentInterface.FontType.Heading20, 
					Report_Text_Storage.LinkTypes.Static);
				txt.RenderTo(doc);
			}
			StringCollection colls = Site.LocationList(_storage.DataPath);

			// total counts every location, including skipped ones. With 10 locations of which one
			// is skipped, the last progress value is 9/10*100 = 90.
			int total = colls.Count, counter = 0;
			string lastsitepath = "";

			foreach(string loc in colls)
			{
				string sitepath = DirectoryRelated.GetPath(loc);
				// Site notes render when this location's directory differs from the previous one,
				// so a site whose locations are adjacent in the list gets its notes once, before
				// its first location.
				if(sitepath != lastsitepath)
				{
					RenderSiteNotes(sitepath, doc);
					lastsitepath = sitepath;
				}
				
				// check to see if it is the "Outside Air" Location, skip it if so
				bool Process = true;
				// Case-insensitive test for a name that begins with "out", such as "Outside Air";
				// any other name starting with those letters is skipped too.
				if(DirectoryRelated.GetLocationName(loc).ToLower().IndexOf("out") == 0)
					Process = false;

				if(Process)
				{
					// process this file..
					// track progress
					float fper = (float)(++counter) / total * 100.0f;
					_percent = (int)(fper);

					// print table..			
					int numpoints;
					// numpoints is 0 when the data table cannot be read, which also keeps
					// statistics from rendering below.
					RenderLocationTable(loc, doc, out numpoints);
					if(_storage.textnotes)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Text, doc);
					if(_storage.wordnotes)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Report, doc);
					// Statistics need at least two data rows.
					if(_storage.statistics && numpoints > 1)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Stats, doc);
					if(_storage.events)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Event, doc);
					if(_storage.photonotes)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Photos, doc);
					if(_storage.drawingnotes)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Drawing, doc);
					if(_storage.graphnotes)
						RenderNotes(loc, com.PrineRex.FileLocation.Notes.NoteType.Graph, doc);
					// -1 tells RenderGraph to plot each data column as its own line instead of a
					// single axis.
					if(_storage.chart)
						RenderGraph(loc, -1, doc);
				}
			}
		}
		/// <summary>
		/// Adds the location's data table under a heading, condensed when a point limit applies and
		/// split when wide. numpoints returns the row count before condensing so RenderTo can
		/// decide on statistics.
		/// </summary>
		public void RenderLocationTable(string path, IARGDocument doc, out int numpoints)
		{
			// assume nothing
			numpoints = 0;

			// check data
			DataTable SourceTable = (new Location()).SafeReadSingleDataTable(path);
			// An unreadable table adds nothing, not even the heading.
			if(SourceTable == null)
				return;
			// calculate number of points, for statistics maybe
			numpoints = SourceTable.Rows.Count;

			// prepare data
			int ccount = SourceTable.Columns.Count;
			int limit = _storage.limit;
			string footnote = "";
			int maxrow = SourceTable.Rows.Count;
			
			// Condensing happens only when the rows exceed twice the limit, which makes modulus at
			// least 2. With limit 100, 1000 rows give modulus 10 and a condensed table, while 150
			// rows are shown in full.
			if(_storage.limit > 1)
			{
				int modulus = 0;
				modulus = numpoints / limit;
				if(numpoints > (limit * 2))
				{
					SourceTable = DataRelated.CondenseData(SourceTable, modulus, _storage.avgpoints);
					maxrow = SourceTable.Rows.Count;
					footnote = "* Data displayed was condensed";
					if(_storage.avgpoints)
						footnote += " and averaged";
					footnote += ".";
				}
			}

			string locname = StringRelated.SensibleLocationName(path);
			doc.AddHeading("Location detail for " + locname, FontType.Heading16);
			
			float[] ColWidths = new float[] {1.5f};

			// try to split tables if necessary
			int splitval = 8;
			// Tables with more than 8 columns are passed to SplitTable with 8 only when they have
			// fewer than 200 rows; larger tables go out whole. The condensing footnote is repeated
			// on every split table.
			if(ccount > splitval && maxrow < 200)
			{
				DataTable[] newtables = (DataRelated.SplitTable(SourceTable,1,splitval));
				foreach(DataTable dt in newtables)
				{
					doc.AddTable(dt, ColWidths, footnote);
					doc.AddParagraphBreak();
				}
			}
			else
				doc.AddTable(SourceTable, ColWidths, footnote);
			doc.AddParagraphBreak();
			doc.AddParagraphBreak();
		}
		/// <summary>
		/// Renders a site's own note files, found by extension, under one heading; a site with none
		/// of them adds nothing.
		/// </summary>
		public void RenderSiteNotes(string sitepath, IARGDocument doc)
		{
			string[] txtnotes = Notes.FindSiteNotes(sitepath, ".txt");
			string[] phonotes = Notes.FindSiteNotes(sitepath, ".jpg");
			string[] drwnotes = Notes.FindSiteNotes(sitepath, ".drw");
			string[] bmphotes = Notes.FindSiteNotes(sitepath, ".bmp");
			string[] wordnotes = Notes.FindSiteNotes(sitepath, ".rtf");
			if((txtnotes.Length + phonotes.Length + bmphotes.Length + drwnotes.Length + wordnotes.Length) <= 0)
				return;

			// Trace: C:\Sites\Plant1\ drops its trailing backslash; the last backslash is then at
			// index 8, so the heading reads "Site Notes: Plant1".
			string sitename = sitepath;
			if(sitename.EndsWith("\\"))
				sitename = sitename.Substring(0, sitename.Length - 1);
			int i = sitename.LastIndexOf('\\');
			if(i > 0)
				sitename = sitename.Substring(i + 1);

			doc.AddHeading("Site Notes: " + sitename, FontType.Heading16);

			// Text Notes
			foreach(string one in txtnotes)
				RenderNotes(one, com.PrineRex.FileLocation.Notes.NoteType.Text, doc);
			
			// Photonotes	
			foreach(string one in phonotes)
			{
				// .jpg files are added straight from disk as images, .drw and .bmp files go
				// through RenderNotes as drawings, and .rtf files are inserted as whole sections
				// titled Field Form.
				doc.AddImage(one, false);
				doc.AddParagraphBreak();
			}
			// Drawing notes
			foreach(string one in drwnotes)
			{
				RenderNotes(one, com.PrineRex.FileLocation.Notes.NoteType.Drawing, doc);
			}
			// Drawing notes
			foreach(string one in bmphotes)
			{
				RenderNotes(one, com.PrineRex.FileLocation.Notes.NoteType.Drawing, doc);
			}
			// Word notes
			foreach(string one in wordnotes)
			{
				doc.AddSectionFile(one, "Field Form", FontType.Heading16);
			}
		}
		/// <summary>
		/// Renders one kind of note for a location or note file path. Each branch needs type to
		/// match and, except for statistics, the notes to contain that kind. Any exception is
		/// swallowed, so a failing note keeps whatever it already added and the report continues.
		/// </summary>
		public void RenderNotes(string path, com.PrineRex.FileLocation.Notes.NoteType type, IARGDocument doc)
		{
			try
			{
				Notes ourNotes = new Notes(path);
				string locname = StringRelated.SensibleLocationName(path);
				// Removes site_note from the title so site-level note files show a shorter name.
				locname = locname.Replace("site_note", "");
				string stext = "";

				// print text note if it has one
				if(Notes.NoteType.Text == type && ourNotes.HasType(Notes.NoteType.Text))
				{
					stext = ourNotes.GetNoteAsString(type);
					if(stext.Length > 0)
						doc.AddSection(stext, "Text Note " + locname, FontType.Heading16);
				}
				if(Notes.NoteType.Report == type && ourNotes.HasType(Notes.NoteType.Report))
				{
					doc.AddHeading("Field Form " + locname, FontType.Heading16);

					foreach(string form in ourNotes.FindReportNotes())
					{
						doc.AddSectionFile(form, null, FontType.Normal);
					}
				}
				// Statistics come from the location's data table rather than the notes. stext is
				// still empty in this branch, so the section carries only its title ahead of the
				// statistics table.
				if(Notes.NoteType.Stats == type)
				{
					DataTable SourceTable = (new Location()).SafeReadSingleDataTable(path); 
					if(SourceTable != null)
					{
						string footer;
						DataTable statisticstable = DataRelated.ArgStatsTable(SourceTable, out footer);
						doc.AddSection(stext, "Trend Log Statistics " + locname, FontType.Heading16);
						doc.AddTable(statisticstable, null, footer);
					}
				}
				if(Notes.NoteType.Photos == type && ourNotes.HasType(Notes.NoteType.Photos))
				{
					doc.AddHeading("Photo " + locname, FontType.Heading16);

					PhotoNotePack[] pics = ourNotes.GetPhotoNotes();
					foreach(PhotoNotePack one in pics)
					{
						// Photos without an image are skipped. Caption and timestamp are optional,
						// and DateTime.MinValue is treated as no timestamp.
						if(one.image != null)
						{
							doc.AddImage(one.image);
							if(one.caption != null)
								doc.AddParagraph(one.caption, FontType.Normal);
							if(one.timestamp != DateTime.MinValue)
								doc.AddParagraph("Photo taken: " + StringRelated.FormatDateTime(one.timestamp), FontType.Normal);
							doc.AddParagraphBreak();
						}
					}
				}
				if(Notes.NoteType.Drawing == type && ourNotes.HasType(Notes.NoteType.Drawing))
				{
					doc.AddHeading("Drawing " + locname, FontType.Heading16);
					System.Drawing.Image drawing = ourNotes.GetDrawingNote();
					if(drawing != null)
					{
						doc.AddImage(drawing);
						doc.AddParagraphBreak();
					}
				}
				// Report Graphs
				if(Notes.NoteType.Graph == type && ourNotes.HasType(Notes.NoteType.Graph))
				{
					// A graph failure is caught here, leaving the heading and any graphs already
					// added.
					try
					{
						doc.AddHeading("Graph File " + locname, FontType.Heading16);
						System.Drawing.Image[] graphs = ourNotes.GetGraphNotes();
						foreach(System.Drawing.Image g in graphs)
						{
							if(g != null)
							{
								doc.AddImage(g);
								doc.AddParagraphBreak();
							}
						}
					}
					catch { }
				}
				if(Notes.NoteType.Event == type && ourNotes.HasType(Notes.NoteType.Event))
				{
					stext = ourNotes.GetNoteAsString(type);
					if(stext.Length > 0)
						doc.AddSection(stext, "Event Note " + locname, FontType.Heading16);
				}
			}
			catch(Exception)
			{
			}
		}
		/// <summary>
		/// Builds one or more charts for a location off screen, exports each as a bitmap and adds
		/// them all under one headline. A plotaxes of 0 or more plots that single axis; a negative
		/// value plots each data column as a line. Errors are swallowed, so a failed chart leaves
		/// the document without graphs.
		/// </summary>
		public void RenderGraph(string path, int plotaxes, IARGDocument doc)
		{
			// render a graph
			try
			{
				DataTable SourceTable = (new Location()).SafeReadSingleDataTable(path);
				Notes ourNotes = new Notes(path);
				string locname = StringRelated.SensibleLocationName(path);

				ErrorLogger newlogger = new ErrorLogger(false);
				Configuration dispcfg = new Configuration(null);
				// The marker, 3-D and legend options are saved and overridden with this element's
				// settings, with the legend turned off; they are restored after the charts are
				// built.
				bool oldshowmarks = dispcfg.GRAPHOPTIONS.Show_Markers;
				bool oldthreed = dispcfg.GRAPHOPTIONS.Three_Dimensional_Effect;
				GraphOptions.LegendMode oldlegend = dispcfg.GRAPHOPTIONS.ShowLegend;
				dispcfg.GRAPHOPTIONS.Show_Markers = _storage.markers;
				dispcfg.GRAPHOPTIONS.Three_Dimensional_Effect = _storage.threed;
				dispcfg.GRAPHOPTIONS.ShowLegend = GraphOptions.LegendMode.Never;
				
				// Tables with 5 rows or fewer get no chart.
				if(SourceTable != null && SourceTable.Rows.Count > 5)
				{
					ArrayList bitmaps = new ArrayList();
					ArrayList alarmtips = new ArrayList();
					ArrayList captions = new ArrayList();

					if(Report_Locations_Storage.ChartType.Strip == _storage.charttype)
					{
						DataTable[] tables;
						// Strip charts split tables of more than 3 columns by passing 3 to
						// SplitTable; tables of up to 3 columns are charted whole.
						if(SourceTable.Columns.Count > 3)
							tables = DataRelated.SplitTable(SourceTable, 1, 3);
						else
							tables = new DataTable[]{ SourceTable };

						foreach(DataTable tab in tables)
						{
							DataTable datatable = DataRelated.CleanUp_NA_Data(tab, false);
						
							captions.Add(locname);
							StripGraph newchart = new StripGraph(newlogger, datatable, locname, ourNotes, RenderModeType.FromARG);
							newchart.Show();
							newchart.Chart.Dock = DockStyle.None;
							newchart.Chart.Size = GraphSize.StripChartSize;
							
							if(_storage.events)
								newchart.DoAddEvents();

							newchart.AutoScaleAxes();

							// Bitmaps go to a temp folder under the user's application data
							// folder, which is created if missing. They are named by _loccount so
							// earlier exports are not overwritten.
							string ourtemp = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\temp\\";
							Directory.CreateDirectory(ourtemp);
							ourtemp += "location_";
							ourtemp += _loccount.ToString();
							ourtemp += ".bmp";
							_loccount++;
							newchart.Chart.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bmp, ourtemp);
							// cleanup
							newchart.IgnoreChanges();
							newchart.Close();

							bitmaps.Add(ourtemp);
							// An empty tip keeps alarmtips aligned with bitmaps and captions, one
							// entry per chart.
							alarmtips.Add("");
						}
					}
					if(Report_Locations_Storage.ChartType.XY == _storage.charttype)
					{
						DataTable[] tables = DataRelated.SplitTable(SourceTable, 1, 2);

						foreach(DataTable tab in tables)
						{
							DataTable datatable = DataRelated.CleanUp_NA_Data(tab, false);

							// axis keeps 0 when plotaxes is negative, and plotlines then lists the
							// line columns from 1 up.
							int[] axis = new int[1];
							if(plotaxes >= 0)
								axis[0] = plotaxes;
							int lineplots = datatable.Columns.Count - 2;
							if(lineplots < 0)
								lineplots = 0;
							if(lineplots > 9)
								lineplots = 9;
							int[] plotlines = new int[0];
							// choose whether to plot a single axis or multiple lines
							if(plotaxes < 0)
							{
								plotlines = new int[lineplots];
								for(int i = 0; i < lineplots; i++)
									plotlines[i] = i + 1;
							}
							// finalize the chart..
							string lx = "";
							try
							{
								// The caption falls back to an empty string when the table has no
								// second column.
								lx = datatable.Columns[1].ColumnName.ToString();
							}
							catch{}

							captions.Add(lx);
							XYGraph newchart = new XYGraph(newlogger, datatable, axis, plotlines, locname, ourNotes, RenderModeType.FromARG);
							newchart.Show();
							newchart.Chart.Dock = DockStyle.None;
							newchart.Chart.Size = GraphSize.TrendChartSize;
							// view too many lines, make the chart wider..
							if(plotlines.Length > 6)
							{
								System.Drawing.Size temp = GraphSize.TrendChartSize;
								temp.Width += (50 * plotlines.Length - 5);
								newchart.Chart.Size = temp;
							}
							if(_storage.events)
								newchart.DoAddEvents();
							newchart.AutoScaleAxes();

							string alarmdata = null;
							string alarmtip;
							// No alarm data is passed, and an empty or null tip is stored as an
							// empty string.
							newchart.AutoAddAlarms(alarmdata, out alarmtip);

							string ourtemp = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\temp\\";
							Directory.CreateDirectory(ourtemp);
							ourtemp += "location_";
							ourtemp += _loccount.ToString();
							ourtemp += ".bmp";
							_loccount++;
							newchart.Chart.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bmp, ourtemp);
							// cleanup
							newchart.IgnoreChanges();
							newchart.Close();

							bitmaps.Add(ourtemp);
							if(alarmtip != null && alarmtip.Length > 0)
								alarmtips.Add(alarmtip);
							else
								alarmtips.Add("");
						}
					}
					string[] tips = StringRelated.ArrayListToStringArray(alarmtips);
					string[] pics = StringRelated.ArrayListToStringArray(bitmaps);
					string[] capt = StringRelated.ArrayListToStringArray(captions);

					string headline = "Graphs for " + locname;
					// The three arrays are parallel, one entry per exported bitmap.
					doc.AddImages(headline, pics, tips, capt, 
								  true, GraphSize.GraphScaling);
				}
				// reset properties
				dispcfg.GRAPHOPTIONS.Show_Markers = oldshowmarks;
				dispcfg.GRAPHOPTIONS.Three_Dimensional_Effect = oldthreed;
				dispcfg.GRAPHOPTIONS.ShowLegend = oldlegend;
			}
			catch(Exception)
			{
			}
		}
		public string Name { get { return "Data: Site/Location Detail"; } }
		public string Description 
		{ 
			get 
			{ 
				string result = "Detailed data for all Locations contained within the Site will be included in your report.";
				string itemtext = "";
				if(_storage.textnotes) itemtext += "Text Notes, ";
				if(_storage.photonotes) itemtext += "Photo Notes, ";
				if(_storage.drawingnotes) itemtext += "Drawing Notes, ";
				if(_storage.statistics) itemtext += "Trend Log Stats, ";
				if(_storage.events) itemtext += "Events, ";
				if(_storage.alarms) itemtext += "Alarms, ";
				if(_storage.wordnotes) itemtext += "Field Forms, ";
				if(_storage.graphnotes) itemtext += "Graph Files, ";
				
				// Trailing commas and spaces are trimmed, so text notes plus events give "Text
				// Notes, Events".
				char[] clean = new char[2]{' ', ','};
				itemtext = itemtext.TrimEnd(clean);
				
				string datatext = "All data points will be shown in a table.";
				if(_storage.limit > 1)
				{
					datatext = "Data points will be limited to " + _storage.limit.ToString() + " points";
				}
				if(_storage.avgpoints)
				{
					datatext += " with averaging";
				}
				datatext += ".";

				string charttext = "No chart included.";
				if(_storage.chart)
				{
					if(_storage.charttype == Report_Locations_Storage.ChartType.Strip)
						charttext = "Strip Graph included ";
					if(_storage.charttype == Report_Locations_Storage.ChartType.XY)
						charttext = "Trend Graph included ";
					// With markers and 3-D, an XY chart reads "Trend Graph included with markers,
					// 3-D effect"; with markers only, trimming leaves "with markers".
					if(_storage.markers || _storage.threed)
						charttext += "with ";
					if(_storage.markers)
						charttext += "markers, ";
					if(_storage.threed)
						charttext += "3-D effect ";
					charttext = charttext.TrimEnd(clean);
				}

				result += "\n\n" + "The following location elements will be included: ";
				result += itemtext + "\n\n" + datatext + "\n" + charttext + "\n";
				return result;
			}
		}
		/// <summary>
		/// Only the headline takes substitutions. It is passed by reference so the result is
		/// written back into storage.
		/// </summary>
		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}
		public int PercentComplete
		{
			get
			{
				return _percent;
			}
		}
		#endregion
	}
}
