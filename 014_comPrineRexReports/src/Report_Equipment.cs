/*
 * Renders the chosen equipment models, and optionally sensor specification files, from
 * comma-separated selections kept in the storage. For each model, the description goes in as an
 * RTF or plain section under a Heading3 with the model name, followed by its photo when photos are
 * on. Next comes any custom text as a paragraph. Last, when sensors is set, one file section is
 * added per sensor whose spec file exists.
 */
using System;
using System.Drawing;
using System.IO;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Serialized in templates: field names stay as they are. Selections are comma-separated lists.
	/// </summary>
	[Serializable()]
	public class Report_Equipment_Storage : IReportData
	{
		public string headline = "Equipment Used";
		public string custom = "";
		public bool photos = false;
		public string selectedequip = "";
		public string selectedsensors = "";
		public bool sensors = false;

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return ""; } set { } }
	}

	/// <summary>
	/// The equipment (and electrochemical sensors) used for the survey, with descriptions and photos.
	/// </summary>
	public class Report_Equipment : IReportElement
	{
		private LicenseType _licensemode;
		private Report_Equipment_Storage _storage = new Report_Equipment_Storage();

		public Report_Equipment()
		{
		}

		public Report_Equipment(Report_Equipment_Storage storage)
		{
			_storage = storage;
		}

		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		public ReportElements ElementCode { get { return ReportElements.Equipment; } }

		public void Load(FileStream fs) { _storage = (Report_Equipment_Storage)ReportStorageIO.Load(fs); }
		public void Save(FileStream fs) { ReportStorageIO.Save(fs, ElementCode, _storage); }

		/// <summary>
		/// Null becomes an empty list and empty entries are dropped, so "A,,B," yields A and B and
		/// a trailing comma adds nothing.
		/// </summary>
		private static string[] Split(string list)
		{
			return (list ?? "").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
		}

		public void RenderTo(IARGDocument doc)
		{
			if (_storage.headline.Length > 0)
			{
				doc.AddHeading(_storage.headline, FontType.Heading2);
			}

			Equipment equipment = new Equipment();
			foreach (string model in Split(_storage.selectedequip))
			{
				string desc = equipment.GetDescription(model);
				// A description may be stored as RTF or as plain text, so the matching section
				// call is chosen for each model.
				if (RTFConverter.IsRTF(desc))
				{
					doc.AddSectionRTF(desc, model, FontType.Heading3);
				}
				else
				{
					doc.AddSection(desc, model, FontType.Heading3);
				}
				if (_storage.photos)
				{
					Image photo = equipment.GetPhoto(model);
					// A model without a photo is skipped silently.
					if (photo != null)
					{
						doc.AddImage(photo);
					}
				}
			}

			if (_storage.custom.Length > 0)
			{
				doc.AddParagraph(_storage.custom, FontType.Normal);
			}

			if (_storage.sensors)
			{
				ElectroChemicalSensors sensors = new ElectroChemicalSensors();
				foreach (string sensor in Split(_storage.selectedsensors))
				{
					string spec = sensors.GetSpecPath(sensor);
					// A sensor with no spec path, or whose file is missing, is left out without a
					// log entry.
					if (spec != null && File.Exists(spec))
					{
						doc.AddSectionFile(spec, sensor, FontType.Heading3);
					}
				}
			}
		}

		public string Name { get { return "Equipment"; } }
		public string Description
		{
			get
			{
				// Only trailing commas are trimmed for display, so "A,B," reads A,B. Sensors are
				// listed only when sensors is on and the list is not empty.
				string s = "The equipment used for the survey will be included in your report: " + _storage.selectedequip.TrimEnd(',');
				if (_storage.sensors && _storage.selectedsensors.Length > 0)
				{
					s += ". Sensors: " + _storage.selectedsensors.TrimEnd(',');
				}
				return s + ".";
			}
		}

		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
			subs.Process(ref _storage.headline, mode);
			subs.Process(ref _storage.custom, mode);
		}

		public int PercentComplete { get { return 0; } }
	}
}
