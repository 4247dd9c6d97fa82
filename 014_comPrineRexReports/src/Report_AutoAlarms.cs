/*
 * Stores only the name of an alarm standard. Rendering adds nothing to the document and instead
 * makes that name the default standard in AutoAxisStandards, so graphs rendered after this element
 * pick it up. Where the element sits in the report's order therefore decides which graphs it
 * affects.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Graph;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_AutoAlarms_Storage : IReportData
	{
		public string standardname = "";

		/// <summary>
		/// There is no headline or data path: both getters return empty and the setters discard the
		/// value.
		/// </summary>
		public string HeadLine { get { return ""; } set { } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// Selects the alarm standard the graphs of the elements after it draw their alarm lines from.
	/// </summary>
	public class Report_AutoAlarms : IReportElement
	{
		private LicenseType _licensemode;
		private Report_AutoAlarms_Storage _storage = new Report_AutoAlarms_Storage();

		public Report_AutoAlarms()
		{
		}

		public Report_AutoAlarms(string standardname)
		{
			_storage.standardname = standardname;
		}

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.AutoAlarmData; } }

		public void Load(FileStream fs) { _storage = (Report_AutoAlarms_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			AutoAxisStandards.SetDefaultStandard(_storage.standardname);
		}

		public string Name { get { return "Alarm Standard: " + _storage.standardname; } }
		public string Description { get { return "Graphs of the elements below this one show the alarm lines and zones of the standard \"" + _storage.standardname + "\"."; } }
		/// <summary>
		/// Nothing to substitute; the standard name is used as stored.
		/// </summary>
		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode) { }
		public int PercentComplete { get { return 0; } }
	}
}
