using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Serialized in templates: field names stay as they are.
	/// </summary>
	[Serializable()]
	public class Report_Cover_Storage : IReportData
	{
		public string logofilename = "<<COMPANYLOGOPATH>>";
		public string companyname = "<<COMPANY>>";
		public string title = "<<REPORTTITLE>>";
		public string covertext = "<<COVERPAGE>>";

		public string HeadLine { get { return ""; } set { } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// The cover page; the generator writes it from this storage before the other elements.
	/// </summary>
	public class Report_Cover : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Cover_Storage _storage = new Report_Cover_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Cover; } }

		public void Load(FileStream fs) { _storage = (Report_Cover_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			// Written by the generator as the first page.
		}

		public string Name { get { return "Cover Page"; } }
		public string Description { get { return "A cover page with your company name, logo, the report title and cover text from the Company Info Editor."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.logofilename, mode);
			subs.Process(ref _storage.companyname, mode);
			subs.Process(ref _storage.title, mode);
			subs.Process(ref _storage.covertext, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
