/*
 * Renders an optional Heading2 headline, then the calibration information that CalibrationInfo
 * builds for the site path in DataPath, logging through the document's logger. Only the headline
 * goes through text substitution; the site path is set through DataPath.
 */
using System;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	[Serializable()]
	public class Report_Calibration_Storage : IReportData
	{
		public string headline = "Calibration";
		public string sitepath = "";

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return sitepath; } set { sitepath = value; } }
	}

	/// <summary>
	/// The calibration notes and calibration files of the site's locations.
	/// </summary>
	public class Report_Calibration : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Calibration_Storage _storage = new Report_Calibration_Storage();

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Calibration; } }

		public void Load(FileStream fs) { _storage = (Report_Calibration_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		public void RenderTo(IARGDocument doc)
		{
			// An empty headline, for example one that substitution cleared, skips the heading, but
			// the calibration info is still rendered.
			if (_storage.headline.Length > 0)
			{
				doc.AddHeading(_storage.headline, FontType.Heading2);
			}
			// DataPath returns sitepath, so this is the same value as _storage.sitepath.
			CalibrationInfo.RenderInfo(doc, _storage.DataPath, doc.Logger);
		}

		public string Name { get { return "Data: Calibration"; } }
		public string Description { get { return "Any dated calibration entries of the Locations will be included in your report."; } }

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
