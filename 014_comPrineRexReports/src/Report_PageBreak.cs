/*
 * A report element with no settings that only forces a page break when rendered. Its storage
 * reports an empty headline and path and discards anything assigned to them. It still loads and
 * saves through ReportStorageIO so that it keeps its place in a saved report.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_PageBreak_Storage : IReportData
	{
		/// <summary>
		/// The setters throw values away, so a substitution or edit never changes what this element
		/// reports.
		/// </summary>
		public string HeadLine { get { return ""; } set { } }
		public string DataPath { get { return ""; } set { } }
	}

	public class Report_PageBreak : IReportElement
	{
		private LicenseType _licensemode;
		private Report_PageBreak_Storage _storage = new Report_PageBreak_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.PageBreak; } }

		public void Load(FileStream fs) { _storage = (Report_PageBreak_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			doc.ForcePageBreak();
		}

		public string Name { get { return "Page Break"; } }
		public string Description { get { return "The next element starts on a new page (when automatic page breaks are on in Advanced Options)."; } }
		/// <summary>
		/// There is no text to substitute.
		/// </summary>
		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode) { }
		public int PercentComplete { get { return 0; } }
	}
}
