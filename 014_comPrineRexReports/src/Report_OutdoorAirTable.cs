/*
 * Renders a table of the average, minimum and maximum of each column of the site's outdoor air
 * location. It finds that location's path, reads its single data table and computes statistics
 * over it. It then turns the statistics into one row per data column. When no outdoor location is
 * found or nothing can be read, a single explanatory paragraph replaces the table.
 */
using System;
using System.Data;
using System.IO;
using com.PrineRex.DocumentInterface;
using com.PrineRex.FileLocation;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_OutdoorAirTable_Storage : IReportData
	{
		public string headline = "Outdoor Air";
		public string sitepath = "";

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return sitepath; } set { sitepath = value; } }
	}

	/// <summary>
	/// Statistics (average, minimum, maximum) of the site's outdoor air location.
	/// </summary>
	public class Report_OutdoorAirTable : IReportElement
	{
		private LicenseType _licensemode;
		private Report_OutdoorAirTable_Storage _storage = new Report_OutdoorAirTable_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.OutdoorAirTable; } }

		public void Load(FileStream fs) { _storage = (Report_OutdoorAirTable_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			if (_storage.headline.Length > 0)
			{
				// One heading level below the one-page summary's Heading1.
				doc.AddHeading(_storage.headline, FontType.Heading2);
			}

			// A null path leaves outdoor null, so both a missing location and a null read reach
			// the same message below.
			string outdoorpath = Site.FindOutdoorAir(_storage.DataPath);
			DataTable outdoor = null;
			if (outdoorpath != null)
			{
				outdoor = new Location().SafeReadSingleDataTable(outdoorpath);
			}
			if (outdoor == null)
			{
				doc.AddParagraph("No outdoor air location was found for this site.", FontType.Normal);
				return;
			}

			// Rows 0-2 of the statistics are average, minimum and maximum.
			DataTable stats = DataRelated.TableStatistics(outdoor);
			DataTable table = new DataTable("Outdoor Air");
			table.Columns.Add("Parameter", typeof(string));
			table.Columns.Add("Average", typeof(double));
			table.Columns.Add("Minimum", typeof(double));
			table.Columns.Add("Maximum", typeof(double));
			// Each key pairs "Format_" with a column name and gives that column the format "0.##".
			// For example, 21.456 shows as "21.46" and 20.0 as "20".
			table.ExtendedProperties.Add("Format_Average", "0.##");
			table.ExtendedProperties.Add("Format_Minimum", "0.##");
			table.ExtendedProperties.Add("Format_Maximum", "0.##");
			// Starts at 1, so statistics column 0 gives no row. This loop turns the columns into
			// rows: statistics columns (X, Temp, RH) become the rows Temp and RH.
			for (int c = 1; c < stats.Columns.Count; c++)
			{
				table.Rows.Add(stats.Columns[c].ColumnName, stats.Rows[0][c], stats.Rows[1][c], stats.Rows[2][c]);
			}
			// The location name paragraph goes out before the table.
			doc.AddParagraph("Outdoor air location: " + StringRelated.SensibleLocationName(outdoorpath), FontType.Normal);
			doc.AddTable(table, null, "");
		}

		public string Name { get { return "Data: Outdoor Air"; } }
		public string Description { get { return "A table of the outdoor air statistics (average, minimum, maximum) of the Site will be included in your report."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}

		/// <summary>
		/// Rendering is a single pass with no progress reporting, so this stays 0.
		/// </summary>
		public int PercentComplete { get { return 0; } }
	}
}
