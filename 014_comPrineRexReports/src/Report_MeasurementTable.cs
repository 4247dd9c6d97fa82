/*
 * For the site folder in DataPath, builds one statistics table per wanted measurement parameter
 * across all locations and writes them after a forced page break. The first loop reads each
 * location's data, computes statistics and adds a row to each wanted parameter's table, creating
 * the table the first time that parameter appears. The second loop writes, per parameter, a
 * heading, optional particle-size text, the table and an optional bar chart. Load also accepts the
 * older storage type.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.IO;
using com.PrineRex.DocumentInterface;
using com.PrineRex.FileLocation;
using com.PrineRex.Graph;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// One table per measurement parameter: the average, minimum and maximum of that parameter at
	/// every location of the site. The storage's tips hold the parameters chosen (all when empty).
	/// </summary>
	public class Report_MeasurementTable : IReportElement
	{
		private LicenseType _licensemode;
		/// <summary>
		/// Set during the location loop of RenderTo and left at its last value, which is below 100,
		/// when the loop ends.
		/// </summary>
		private int _percent;
		private Report_MeasurementTable_Storage_New _storage = new Report_MeasurementTable_Storage_New();

		public Report_MeasurementTable()
		{
		}

		public Report_MeasurementTable(string[] parameters, bool includebarchart)
		{
			_storage.tips = parameters;
			_storage.includebarchart = includebarchart;
		}

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.MeasurementParameter; } }

		/// <summary>
		/// Reads the current storage or the older one it replaced.
		/// </summary>
		public void Load(FileStream fs)
		{
			object o = ReportStorageIO.Load(fs);
			// An older storage object is copied field by field into the new type, so a Save after
			// Load writes only the new type.
			Report_MeasurementTable_Storage old = o as Report_MeasurementTable_Storage;
			if (old != null)
			{
				_storage = new Report_MeasurementTable_Storage_New();
				_storage.headline = old.headline;
				_storage.site = old.site;
				_storage.tips = old.tips;
				_storage.includebarchart = old.includebarchart;
			}
			else
			{
				_storage = (Report_MeasurementTable_Storage_New)o;
			}
		}

		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		private bool Wanted(string parameter)
		{
			if (_storage.tips == null || _storage.tips.Length == 0)
			{
				return true;
			}
			// Column names ("CO2 (1)") are matched to the chosen names through the sensor aliases.
			return Array.IndexOf(_storage.tips, parameter) >= 0 || Array.IndexOf(_storage.tips, AutoAxisStandards.FindKeyByAlias(Shared.Sensors.Sensors.NormalizeSensorName(parameter))) >= 0;
		}

		public void RenderTo(IARGDocument doc)
		{
			doc.ForcePageBreak();
			if (_storage.headline.Length > 0)
			{
				doc.AddHeading(_storage.headline, FontType.Heading2);
			}

			// parameter name -> table of per-location statistics, in the order first seen
			Hashtable tables = new Hashtable();
			// Keeps, per parameter, the sensor property of the first location that had that
			// parameter; later locations are not consulted.
			Hashtable sensors = new Hashtable();
			// Hashtable keeps no order, so this list holds the first-seen order used for output.
			ArrayList order = new ArrayList();
			StringCollection locs = Site.LocationList(_storage.DataPath);
			int count = 0;
			foreach (string loc in locs)
			{
				// Computed before the location is read, so with 4 locations the values are 0, 25,
				// 50 and 75.
				_percent = 100 * count++ / locs.Count;
				DataTable source = new Location().SafeReadSingleDataTable(loc);
				// A location that cannot be read or has no rows adds no row to any table.
				if (source == null || source.Rows.Count == 0)
				{
					continue;
				}
				DataTable stats = DataRelated.TableStatistics(source);
				string locname = StringRelated.SensibleLocationName(loc);
				// Column 0 is skipped; rows 0, 1 and 2 of the statistics are copied below into
				// Average, Minimum and Maximum.
				for (int c = 1; c < stats.Columns.Count; c++)
				{
					string param = stats.Columns[c].ColumnName;
					if (!Wanted(param))
					{
						continue;
					}
					DataTable t = (DataTable)tables[param];
					if (t == null)
					{
						t = new DataTable(param);
						t.Columns.Add("Location", typeof(string));
						t.Columns.Add("Average", typeof(double));
						t.Columns.Add("Minimum", typeof(double));
						t.Columns.Add("Maximum", typeof(double));
						// "0.##" shows at most two decimals, so 3.14159 would appear as 3.14.
						t.ExtendedProperties.Add("Format_Average", "0.##");
						t.ExtendedProperties.Add("Format_Minimum", "0.##");
						t.ExtendedProperties.Add("Format_Maximum", "0.##");
						tables[param] = t;
						sensors[param] = source.ExtendedProperties["Sensor_" + param];
						order.Add(param);
					}
					t.Rows.Add(locname, stats.Rows[0][c], stats.Rows[1][c], stats.Rows[2][c]);
				}
			}

			foreach (string param in order)
			{
				doc.AddHeading(param, FontType.Heading3);
				// The particle-size text may be RTF or plain and goes before the table; null or
				// empty adds nothing.
				string particle = ParticulateManager.GetParticleSizeDescription(param);
				if (particle != null && particle.Length > 0)
				{
					if (RTFConverter.IsRTF(particle))
					{
						doc.AddSectionRTF(particle, null, FontType.Normal);
					}
					else
					{
						doc.AddParagraph(particle, FontType.Normal);
					}
				}
				doc.AddTable((DataTable)tables[param], null, "");
				// There is no chart when the first location gave no sensor property for the
				// parameter, even with bar charts on.
				if (_storage.includebarchart && sensors[param] != null)
				{
					RenderBarChart(param, (DataTable)tables[param], sensors[param].ToString(), doc);
				}
			}
		}

		/// <summary>
		/// Bar chart of the location averages, exported as a bitmap into the document.
		/// </summary>
		private void RenderBarChart(string param, DataTable stats, string sensor, IARGDocument doc)
		{
			// Any failure while building or exporting the chart is logged when a logger exists,
			// and the table stays without a chart.
			try
			{
				DataTable bars = new DataTable(param);
				bars.Columns.Add("Location", typeof(string));
				bars.Columns.Add(param, typeof(double));
				bars.ExtendedProperties.Add("Sensor_" + param, sensor);
				foreach (DataRow r in stats.Rows)
				{
					bars.Rows.Add(r[0], r[1]);
				}
				BarChart chart = new BarChart(new ErrorLogger(false), bars, param, param, null, RenderModeType.FromARG);
				chart.Show();
				chart.Chart.Dock = System.Windows.Forms.DockStyle.None;
				chart.Chart.Size = GraphSize.BarChartSize;
				chart.AutoScaleAxes();
				chart.AutoAddAlarms(null);
				string temp = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\temp\\";
				Directory.CreateDirectory(temp);
				// The file name comes from the parameter's hash code, so within a run the same
				// parameter overwrites one bitmap in the temp folder.
				temp += "parameter_" + Math.Abs(param.GetHashCode()).ToString() + ".bmp";
				chart.Chart.Export(SoftwareFX.ChartFX.Wrapper.FileFormat.Bmp, temp);
				// The chart form is shown only so it can be laid out and exported, then closed
				// before the saved bitmap is added.
				chart.IgnoreChanges();
				chart.Close();
				doc.AddImage(temp, true, GraphSize.GraphScaling);
			}
			catch (Exception e)
			{
				if (doc.Logger != null)
				{
					doc.Logger.Add("Unable to render bar chart for " + param, e, ErrorLogger.ErrorType.Error, "REPORT_MEASUREMENT_RENDER");
				}
			}
		}

		public string Name { get { return "Data: Measurement Parameters"; } }
		public string Description
		{
			get
			{
				if (_storage.tips == null || _storage.tips.Length == 0)
				{
					return "A table of every measured parameter (average, minimum, maximum per Location) will be included in your report.";
				}
				return "A table per parameter (average, minimum, maximum per Location) will be included in your report for: " + string.Join(", ", _storage.tips) + ".";
			}
		}

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}

		public int PercentComplete { get { return _percent; } }
	}
}
