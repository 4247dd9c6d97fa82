/*
 * Holds a report template in memory as an ordered list of elements, together with its description,
 * page setup and text substitutions, and stores it in a binary .gwr file. Save writes a header (id
 * string, version, description, four margins, landscape flag, element count) and then lets each
 * element write itself. Load reads the header through ReadHeader, then reads an int code before
 * each element, creates the matching class with CreateElement and lets that element read its
 * storage, so each element's Save has to write its code first. Page setup for new reports comes
 * from the registry, and each setter writes its value back there.
 */
using System;
using System.Collections;
using System.Drawing.Printing;
using System.IO;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Page setup of a report. A new report starts from the last page setup chosen.
	/// </summary>
	public class ReportSetup
	{
		private Margins _margins;
		private bool _landscape;

		public ReportSetup()
		{
			// The value is stored as "left,right,top,bottom". A string that does not split into
			// exactly four parts keeps the 100,100,100,100 default set just below.
			string m = (string)RegistryRelated.GetRENTALIXRegistryItem("ARGPageMargins", "100,100,100,100");
			string[] parts = m.Split(',');
			_margins = new Margins(100, 100, 100, 100);
			if (parts.Length == 4)
			{
				_margins = new Margins(int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2]), int.Parse(parts[3]));
			}
			// Stored as an int, where nonzero means landscape; the default 0 means portrait.
			_landscape = ((int)RegistryRelated.GetRENTALIXRegistryItem("ARGLandscape", 0)) != 0;
		}

		/// <summary>
		/// Used by Load. It takes the template's own setup without reading the registry, so opening
		/// a template leaves the remembered last setup as it is.
		/// </summary>
		internal ReportSetup(Margins margins, bool landscape)
		{
			_margins = margins;
			_landscape = landscape;
		}

		/// <summary>
		/// Margins in 0.01 inch.
		/// </summary>
		public Margins PageMargins
		{
			get { return _margins; }
			set
			{
				_margins = value;
				// Writes the margins in the same left,right,top,bottom order the parameterless
				// constructor parses, so the next new report starts from them.
				RegistryRelated.WriteRENTALIXRegistryItem("ARGPageMargins", value.Left + "," + value.Right + "," + value.Top + "," + value.Bottom);
			}
		}

		public bool Landscape
		{
			get { return _landscape; }
			set
			{
				_landscape = value;
				RegistryRelated.WriteRENTALIXRegistryItem("ARGLandscape", value ? 1 : 0);
			}
		}
	}

	/// <summary>
	/// A report template: its description, page setup and report elements, kept in a .gwr file as
	/// [header][element count] then per element [int ElementCode][serialized storage].
	/// </summary>
	public class ReportFile
	{
		/// <summary>
		/// Must be the first string of every template; ReadHeader rejects any file that starts with
		/// anything else.
		/// </summary>
		private const string _FILEID = "ARG Report Template";
		/// <summary>
		/// Written right after the file id; ReadHeader reads this value only to move past it.
		/// </summary>
		private const int _VERSION = 1;

		/// <summary>
		/// Holds IReportElement objects. Their order is the order in which they are saved, loaded
		/// and listed by Names.
		/// </summary>
		private ArrayList _elements = new ArrayList();
		private ErrorLogger _logger;
		private string _description = "New Report";
		private string _wordname = "";
		private string _datapath = "";
		private bool _quickreportmode = false;
		/// <summary>
		/// Starts from the last page setup remembered in the registry; Load replaces it with the
		/// template's own setup.
		/// </summary>
		private ReportSetup _setup = new ReportSetup();
		private Substitutions _substitutions = new Substitutions();

		public ReportFile(ErrorLogger logger)
		{
			_logger = logger;
		}

		#region Properties
		public string Description
		{
			get { return _description; }
			set { _description = value; }
		}

		/// <summary>
		/// Output document (.doc or .rtf).
		/// </summary>
		public string WordName
		{
			get { return _wordname; }
			set { _wordname = value; }
		}

		/// <summary>
		/// Site or location the report is generated from.
		/// </summary>
		public string DataPath
		{
			get { return _datapath; }
			set { _datapath = value; }
		}

		public bool QuickReportMode
		{
			get { return _quickreportmode; }
			set { _quickreportmode = value; }
		}

		public ReportSetup Setup
		{
			get { return _setup; }
		}

		public Substitutions TextSubstitutions
		{
			get { return _substitutions; }
		}

		/// <summary>
		/// Element names in list order, so each index matches the positions that Update, Delete and
		/// GetElement take.
		/// </summary>
		public string[] Names
		{
			get
			{
				string[] names = new string[_elements.Count];
				for (int i = 0; i < _elements.Count; i++)
				{
					names[i] = ((IReportElement)_elements[i]).Name;
				}
				return names;
			}
		}
		#endregion

		#region Elements
		public void Add(IReportElement element)
		{
			_elements.Add(element);
		}

		/// <summary>
		/// A pos outside 0..Count-1 is ignored without an error, as in Delete.
		/// </summary>
		public void Update(IReportElement element, int pos)
		{
			if (pos >= 0 && pos < _elements.Count)
			{
				_elements[pos] = element;
			}
		}

		public void Delete(int pos)
		{
			if (pos >= 0 && pos < _elements.Count)
			{
				_elements.RemoveAt(pos);
			}
		}

		/// <summary>
		/// Swaps pos with pos-1; pos 0 or a pos past the end does nothing. With elements A,B,C,
		/// MoveItemUp(2) gives A,C,B.
		/// </summary>
		public void MoveItemUp(int pos)
		{
			if (pos > 0 && pos < _elements.Count)
			{
				object o = _elements[pos];
				_elements[pos] = _elements[pos - 1];
				_elements[pos - 1] = o;
			}
		}

		/// <summary>
		/// Swaps pos with pos+1; the last position and out-of-range values do nothing.
		/// </summary>
		public void MoveItemDown(int pos)
		{
			if (pos >= 0 && pos < _elements.Count - 1)
			{
				object o = _elements[pos];
				_elements[pos] = _elements[pos + 1];
				_elements[pos + 1] = o;
			}
		}

		/// <summary>
		/// Element at pos, or null when pos is outside the list.
		/// </summary>
		public IReportElement GetElement(int pos)
		{
			if (pos >= 0 && pos < _elements.Count)
			{
				return (IReportElement)_elements[pos];
			}
			return null;
		}

		/// <summary>
		/// Returns the live list, not a copy, so changes made through it change the report.
		/// </summary>
		public ArrayList GetElements()
		{
			return _elements;
		}

		public int GetElementCount()
		{
			return _elements.Count;
		}

		/// <summary>
		/// Uses is, so subclasses of Report_Text are included, unlike FindTypePos.
		/// </summary>
		public ArrayList GetTextElements()
		{
			ArrayList list = new ArrayList();
			foreach (IReportElement e in _elements)
			{
				if (e is Report_Text)
				{
					list.Add(e);
				}
			}
			return list;
		}

		/// <summary>
		/// First element of the type, or null.
		/// </summary>
		public IReportElement FindType(Type t)
		{
			int pos = FindTypePos(t);
			return pos >= 0 ? (IReportElement)_elements[pos] : null;
		}

		/// <summary>
		/// Position of the first element of the type, or -1.
		/// </summary>
		public int FindTypePos(Type t)
		{
			// Compares exact runtime types, so an element of a class derived from t is not found.
			for (int i = 0; i < _elements.Count; i++)
			{
				if (_elements[i].GetType() == t)
				{
					return i;
				}
			}
			return -1;
		}
		#endregion

		#region Substitutions and data
		/// <summary>
		/// Scan and Replace both go over the elements in list order and share the report's one
		/// Substitutions object.
		/// </summary>
		public void ScanSubstitutions()
		{
			foreach (IReportElement e in _elements)
			{
				e.DoSubstitutions(_substitutions, SubstitutionMode.Scan);
			}
		}

		public void ReplaceSubstitutions()
		{
			foreach (IReportElement e in _elements)
			{
				e.DoSubstitutions(_substitutions, SubstitutionMode.Replace);
			}
		}

		/// <summary>
		/// Points every element at the report's data source.
		/// </summary>
		public void FillSites()
		{
			// A null or empty DataPath leaves each element's own data path unchanged.
			if (_datapath == null || _datapath.Length == 0)
			{
				return;
			}
			foreach (IReportElement e in _elements)
			{
				e.Storage.DataPath = _datapath;
			}
		}
		#endregion

		#region Load and Save
		/// <summary>
		/// Creates the element class for a stored element code.
		/// </summary>
		private static IReportElement CreateElement(ReportElements code)
		{
			// A code with no case here gives null, which Load turns into an InvalidDataException.
			switch (code)
			{
				case ReportElements.Header: return new Report_Header();
				case ReportElements.Footer: return new Report_Footer();
				case ReportElements.Cover: return new Report_Cover();
				case ReportElements.TextBlock: return new Report_TextBlock();
				case ReportElements.Locations: return new Report_Locations();
				case ReportElements.SiteTable: return new Report_SiteTable();
				case ReportElements.PageBreak: return new Report_PageBreak();
				case ReportElements.OutdoorAirTable: return new Report_OutdoorAirTable();
				case ReportElements.MeasurementParameter: return new Report_MeasurementTable();
				case ReportElements.Calibration: return new Report_Calibration();
				case ReportElements.Equipment: return new Report_Equipment();
				case ReportElements.LinkedFile: return new Report_LinkedFile();
				case ReportElements.Image: return new Report_Image();
				case ReportElements.AutoAlarmData: return new Report_AutoAlarms();
				case ReportElements.Text: return new Report_Text();
				case ReportElements.LEED: return new Report_LEED();
				case ReportElements.WELL: return new Report_WELL();
				case ReportElements.OnePage: return new Report_OnePage();
			}
			return null;
		}

		private static void ReadHeader(BinaryReader br, out string description, out Margins margins, out bool landscape)
		{
			// Checks the id before reading anything else, so a file of another kind fails at once.
			if (br.ReadString() != _FILEID)
			{
				throw new InvalidDataException("Not a report template.");
			}
			br.ReadInt32();
			description = br.ReadString();
			// Reads the margins in the order Save writes them: left, right, top, bottom.
			margins = new Margins(br.ReadInt32(), br.ReadInt32(), br.ReadInt32(), br.ReadInt32());
			landscape = br.ReadBoolean();
		}

		public bool Load(string filename)
		{
			try
			{
				using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read))
				{
					BinaryReader br = new BinaryReader(fs);
					string description;
					Margins margins;
					bool landscape;
					ReadHeader(br, out description, out margins, out landscape);

					// Elements go into a fresh list, and the fields are set only after all of them
					// are read, so a load that fails part way leaves the current report unchanged.
					ArrayList elements = new ArrayList();
					int count = br.ReadInt32();
					for (int i = 0; i < count; i++)
					{
						// The code is read here; the element's own Load then reads only its
						// storage.
						ReportElements code = (ReportElements)br.ReadInt32();
						IReportElement element = CreateElement(code);
						if (element == null)
						{
							throw new InvalidDataException("Unknown report element " + (int)code);
						}
						element.Load(fs);
						elements.Add(element);
					}

					_description = description;
					_setup = new ReportSetup(margins, landscape);
					_elements = elements;
				}
				return true;
			}
			catch (Exception e)
			{
				// Any failure is logged when a logger was given and is reported as false; no
				// exception leaves Load.
				if (_logger != null)
				{
					_logger.Add("Unable to load template " + filename, e, ErrorLogger.ErrorType.Error, "ReportFile:Load");
				}
			}
			return false;
		}

		public bool Save(string filename)
		{
			try
			{
				// Creates the template folder if needed. FileMode.Create then overwrites any file
				// of the same name.
				Directory.CreateDirectory(Path.GetDirectoryName(filename));
				using (FileStream fs = new FileStream(filename, FileMode.Create))
				{
					BinaryWriter bw = new BinaryWriter(fs);
					bw.Write(_FILEID);
					bw.Write(_VERSION);
					bw.Write(_description);
					Margins m = _setup.PageMargins;
					bw.Write(m.Left);
					bw.Write(m.Right);
					bw.Write(m.Top);
					bw.Write(m.Bottom);
					bw.Write(_setup.Landscape);
					bw.Write(_elements.Count);
					// Flushes the header written through the BinaryWriter before the elements
					// write straight to the FileStream, so the bytes stay in order.
					bw.Flush();
					foreach (IReportElement e in _elements)
					{
						e.Save(fs);
					}
				}
				return true;
			}
			catch (Exception e)
			{
				if (_logger != null)
				{
					_logger.Add("Unable to save template " + filename, e, ErrorLogger.ErrorType.Error, "ReportFile:Save");
				}
			}
			return false;
		}

		/// <summary>
		/// Description stored in a template file, or "" when it can't be read.
		/// </summary>
		public static string GetDescription(string filename)
		{
			// Reads only the header and not the elements. GetTemplates skips a file whose
			// description comes back empty.
			try
			{
				using (FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read))
				{
					string description;
					Margins margins;
					bool landscape;
					ReadHeader(new BinaryReader(fs), out description, out margins, out landscape);
					return description;
				}
			}
			catch
			{
			}
			return "";
		}

		/// <summary>
		/// Template file for a description: the description with characters a file name can't
		/// hold replaced by '_', in the template folder.
		/// </summary>
		public static string MakeGoodTemplateName(string description)
		{
			// Example: " Q1: Site/Area " trims to "Q1: Site/Area" and becomes "Q1_ Site_Area",
			// giving the template folder path followed by Q1_ Site_Area.gwr.
			string name = description.Trim();
			foreach (char c in Path.GetInvalidFileNameChars())
			{
				name = name.Replace(c, '_');
			}
			// Replaces the path separators and the drive colon explicitly as well, so the name
			// cannot point into another folder.
			name = name.Replace('\\', '_').Replace('/', '_').Replace(':', '_');
			// A description that is empty or only spaces would leave no name, so "Report" is used.
			if (name.Length == 0)
			{
				name = "Report";
			}
			return ReportTemplateManager.ReportTemplatePath + name + ".gwr";
		}
		#endregion
	}
}
