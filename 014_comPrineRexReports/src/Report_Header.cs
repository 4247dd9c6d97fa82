/*
 * Keeps a single header text, starting as the <<HEADER>> marker, and renders nothing in RenderTo.
 * DoSubstitutions passes that text by reference, so the stored value may change after the call.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_Header_Storage : IReportData
	{
		/// <summary>
		/// The only field with content; HeadLine and DataPath below return empty and discard what
		/// they are given.
		/// </summary>
		public string col1 = "<<HEADER>>";

		public string HeadLine { get { return ""; } set { } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// The page header; the generator sets it on the document from this storage.
	/// </summary>
	public class Report_Header : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Header_Storage _storage = new Report_Header_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Header; } }

		public void Load(FileStream fs) { _storage = (Report_Header_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			// Set by the generator for every page.
		}

		public string Name { get { return "Page Header"; } }
		public string Description { get { return "The header text from the Company Info Editor at the top of every page."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.col1, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
