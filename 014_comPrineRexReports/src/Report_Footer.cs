/*
 * Holds the footer text and whether page numbers are shown. RenderTo adds nothing to the document,
 * so this element only supplies text for substitution and a description for the element list.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_Footer_Storage : IReportData
	{
		/// <summary>
		/// Starts as a &lt;&lt;...&gt;&gt; marker that DoSubstitutions hands to the substitutions.
		/// </summary>
		public string text = "<<FOOTER>>";
		public bool showpagenums = true;

		public string HeadLine { get { return ""; } set { } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// The page footer, with or without page numbers; the generator sets it on the document.
	/// </summary>
	public class Report_Footer : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Footer_Storage _storage = new Report_Footer_Storage();

		public Report_Footer()
		{
		}

		/// <summary>
		/// The parameterless constructor keeps page numbers on; this one lets the caller switch
		/// them off.
		/// </summary>
		public Report_Footer(bool showpagenums)
		{
			_storage.showpagenums = showpagenums;
		}

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Footer; } }

		public void Load(FileStream fs) { _storage = (Report_Footer_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			// Set by the generator for every page.
		}

		public string Name { get { return "Page Footer"; } }
		public string Description
		{
			get
			{
				string s = "The footer text from the Company Info Editor at the bottom of every page";
				// With page numbers on, the description ends "... at the bottom of every page,
				// with page numbers."
				if (_storage.showpagenums)
				{
					s += ", with page numbers";
				}
				return s + ".";
			}
		}

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.text, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
