/*
 * Holds a headline and a site data path and renders a summary of each location at that path. First
 * comes an optional heading, then, for each location in turn, a condensed table, a statistics
 * note, a text note, a graph and a page break. Load replaces the whole storage object with the
 * deserialized one, and Save writes it tagged with ElementCode. DoSubstitutions edits the headline
 * in place.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;
using com.PrineRex.FileLocation;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_OnePage_Storage : IReportData
	{
		/// <summary>
		/// Kept as public fields rather than auto-properties so DoSubstitutions can pass headline
		/// by ref, which C# does not allow for properties.
		/// </summary>
		public string headline = "One Page Summary";
		public string sitepath = "";

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return sitepath; } set { sitepath = value; } }
	}

	/// <summary>
	/// A short summary per location: its data table (condensed to 25 averaged rows), statistics,
	/// text note and trend graph. Also the body of the quick report.
	/// </summary>
	public class Report_OnePage : IReportElement
	{
		private LicenseType _licensemode;
		private int _percent;
		/// <summary>
		/// Replaced, not filled in, by Load, so any reference taken from Storage before a Load
		/// points at the old object.
		/// </summary>
		private Report_OnePage_Storage _storage = new Report_OnePage_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.OnePage; } }

		public void Load(FileStream fs) { _storage = (Report_OnePage_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			// An empty headline, including one emptied by substitution, leaves out the heading
			// entirely.
			if (_storage.headline.Length > 0)
			{
				doc.AddHeading(_storage.headline, FontType.Heading1);
			}

			// One Report_Locations instance renders every location and gets this element's license
			// mode before any rendering.
			Report_Locations detail = new Report_Locations(25, true, true, false, false, true, true, false,
				false, false, false, false, Report_Locations_Storage.ChartType.XY);
			detail.LicenseMode = _licensemode;

			System.Collections.Specialized.StringCollection locs = Site.LocationList(_storage.DataPath);
			int count = 0;
			foreach (string loc in locs)
			{
				// Taken before the location is rendered, so with 4 locations it reads 0, 25, 50
				// and 75 and never reaches 100 inside the loop. An empty list skips the loop, so
				// the division by zero never happens.
				_percent = 100 * count++ / locs.Count;
				int numpoints;
				detail.RenderLocationTable(loc, doc, out numpoints);
				// numpoints is only known after RenderLocationTable has run, so the table must
				// come first. Statistics are left out for zero or one point.
				if (numpoints > 1)
				{
					detail.RenderNotes(loc, Notes.NoteType.Stats, doc);
				}
				detail.RenderNotes(loc, Notes.NoteType.Text, doc);
				detail.RenderGraph(loc, -1, doc);
				// Runs after every location, the last one included.
				doc.ForcePageBreak();
			}
		}

		public string Name { get { return "Data: One Page Summary"; } }
		public string Description { get { return "A one page summary of each Location (condensed data table, statistics, text note and trend graph) will be included in your report."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}

		public int PercentComplete { get { return _percent; } }
	}
}
