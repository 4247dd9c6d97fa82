/*
 * Keeps a legacy linked-file report element readable. The constructor or Load fills a
 * Report_LinkedFile_Storage, and only Name and Description read it back. Save and RenderTo throw,
 * so the element can be listed and described in an existing report but never written or rendered.
 * DoSubstitutions does nothing and progress stays at zero.
 */
using System;
using System.Windows.Forms;
using System.IO;
using com.PrineRex.FileLocation;
using com.PrineRex.Graph;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;
using com.PrineRex.Shared.Location;
using System.Runtime.Serialization.Formatters.Binary;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for Report_LinkedFile.
	/// </summary>
	public class Report_LinkedFile: IReportElement
	{
		#region data storage

		// Storage container
		private Report_LinkedFile_Storage _storage = new Report_LinkedFile_Storage();

		// License type
		private LicenseType _licensemode = LicenseType.Unknown;
		public IReportData Storage { get { return _storage; } }
		public LicenseType LicenseMode { get { return _licensemode; } set { _licensemode = value; } }
		
		#endregion

		public Report_LinkedFile(string filename, string headline, com.PrineRex.DocumentInterface.FontType headstyle, 
			com.PrineRex.DocumentInterface.FontType bodystyle)
		{
			_storage.headline = headline;
			_storage.headlinestyle = headstyle;
			_storage.bodystyle = bodystyle;
			_storage.filename = filename;
		}
		public Report_LinkedFile()
		{
		}
		#region element interface
		public ReportElements ElementCode { get { return ReportElements.LinkedFile; } }
		/// <summary>
		/// Replaces the whole storage object with one deserialized from the stream's current
		/// position, using ReportDataBinder as the type binder; if the object read is not a
		/// Report_LinkedFile_Storage, the cast throws.
		/// </summary>
		public void Load(FileStream fs)
		{
			BinaryFormatter bf = new BinaryFormatter();
			bf.Binder = new ReportDataBinder();
			_storage = (Report_LinkedFile_Storage)(bf).Deserialize(fs);
              
		}
		/// <summary>
		/// Always throws, so saving a report that holds this element raises an exception.
		/// </summary>
		public void Save(FileStream fs)
		{
			throw new Exception("Obsolete function called!");
		}
		public void RenderTo(IARGDocument doc)
		{
			throw new Exception("Obsolete function called!");
		}
		public string Name { get { return "Text, Prompted: (Obsolete)" + _storage.HeadLine; } }
		public string Description
		{
			get
			{
				// Shows only the last path segment: C:\Notes\Cat\ loses its trailing backslash and
				// becomes C:\Notes\Cat; the last backslash is at index 8, so Cat is shown.
				string dispfile = _storage.filename;
				// remove ending slashes if they're there
				while(dispfile.EndsWith("\\"))
					dispfile = dispfile.Remove(dispfile.Length - 1, 1);
				// check for leading path...
				int dx = dispfile.LastIndexOf("\\");
				// A backslash at index 0 is not cut, so \Cat is shown as written.
				if(dx > 0)
					dispfile = dispfile.Substring(dx + 1);

				return "When the report is generated, you will be prompted to select a specific text block within the selected category \"" + dispfile + "\".";
			}
		}
		public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
		{
		}
		public int PercentComplete
		{
			get
			{
				return 0;
			}
		}
		#endregion
	}
}
