/*
 * Places one picture file in the document, with the headline above it in the chosen heading style
 * when the headline is not empty. A missing file does not stop the report: the picture is skipped
 * and, if the document has a logger, an error entry is added. Only the headline takes part in text
 * substitution; the file name is used as stored.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_Image_Storage : IReportData
	{
		public string headline = "";
		public string filename = "";
		/// <summary>
		/// Stays Heading2 unless the three-argument constructor sets it.
		/// </summary>
		public FontType headlinestyle = FontType.Heading2;

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// A picture file, with an optional headline above it.
	/// </summary>
	public class Report_Image : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Image_Storage _storage = new Report_Image_Storage();

		public Report_Image()
		{
		}

		public Report_Image(string headline, string filename, FontType headstyle)
		{
			_storage.headline = headline;
			_storage.filename = filename;
			_storage.headlinestyle = headstyle;
		}

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Image; } }

		public void Load(FileStream fs) { _storage = (Report_Image_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			if (_storage.headline.Length > 0)
			{
				doc.AddHeading(_storage.headline, _storage.headlinestyle);
			}
			// File.Exists returns false for a null or empty name, so an element with no file
			// chosen only logs.
			if (File.Exists(_storage.filename))
			{
				doc.AddImage(_storage.filename, false);
			}
			else if (doc.Logger != null)
			{
				doc.Logger.Add("Image not found: " + _storage.filename, Utilities.ErrorLogger.ErrorType.Error, "REPORT_IMAGE_RENDER");
			}
		}

		/// <summary>
		/// Shows only the file name part; a path ending in site.jpg gives "Image: site.jpg".
		/// </summary>
		public string Name { get { return "Image: " + Path.GetFileName(_storage.filename); } }
		public string Description { get { return "The picture " + _storage.filename + " will be included in your report."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
