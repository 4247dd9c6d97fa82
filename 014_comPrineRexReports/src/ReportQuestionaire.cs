using System;
using System.Collections;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Xml;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Guided template wizard: walks the questions of a questionnaire file (one
	/// ReportBuilderGenericWindow per question, Back and skips honoured) and saves a template
	/// built from the answers.
	/// </summary>
	public class ReportQuestionaire
	{
		private ErrorLogger _logger;
		private LicenseType _licensemode;
		private string _templatename = null;

		public ReportQuestionaire(ErrorLogger logger, LicenseType lic)
		{
			_logger = logger;
			_licensemode = lic;
		}

		/// <summary>
		/// Folder of the questionnaire and the RTF pages its questions show.
		/// </summary>
		public static string QuestionairePath
		{
			get
			{
				string p = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
				p += "\\PrineRex\\Advanced Report Generator\\Questionaire\\";
				p = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Questionaire", p);
				if (!p.EndsWith("\\")) { p += "\\"; }
				return p;
			}
		}

		/// <summary>
		/// Template file written by the last completed run.
		/// </summary>
		public string ReportTemplateName
		{
			get { return _templatename; }
		}

		/// <summary>
		/// Asks every question; false when the file can't be read or the user cancels.
		/// </summary>
		public bool RunQuestionaire(string path)
		{
			XmlDocument doc = new XmlDocument();
			try
			{
				doc.Load(path);
			}
			catch (Exception e)
			{
				_logger.Add("Unable to load questionaire " + path, e, ErrorLogger.ErrorType.Error, "ReportQuestionaire");
				MessageBox.Show("The guided template wizard could not find its questions (" + path + ").", "Guided Template Wizard", MessageBoxButtons.OK, MessageBoxIcon.Stop);
				return false;
			}

			ArrayList questions = new ArrayList();
			foreach (XmlNode n in doc.DocumentElement.ChildNodes)
			{
				if (n.NodeType == XmlNodeType.Element)
				{
					questions.Add(n);
				}
			}

			NameValueCollection values = new NameValueCollection();
			Stack history = new Stack();
			int i = 0;
			while (i < questions.Count)
			{
				ReportBuilderGenericWindow w = new ReportBuilderGenericWindow((XmlNode)questions[i], ref values, _licensemode);
				DialogResult r = w.ShowDialog();
				if (r == DialogResult.Yes)
				{
					history.Push(i);
					i += 1 + w.SkipSteps;
				}
				else if (r == DialogResult.No)
				{
					if (history.Count > 0)
					{
						i = (int)history.Pop();
					}
				}
				else
				{
					return false;
				}
			}

			string title = "Guided Report";
			if (doc.DocumentElement.Attributes["title"] != null)
			{
				title = doc.DocumentElement.Attributes["title"].Value;
			}
			ReportFile rf = BuildTemplate(questions, values, title);
			string filename = ReportFile.MakeGoodTemplateName(rf.Description);
			if (!rf.Save(filename))
			{
				return false;
			}
			_templatename = filename;
			return true;
		}

		/// <summary>
		/// One element per answer, in question order: text blocks (or a prompted block of the
		/// category), equipment, sensor tip parameters, prompted blocks per category; list and
		/// radio answers become text variables of the same name. Site and location detail follow.
		/// </summary>
		private ReportFile BuildTemplate(ArrayList questions, NameValueCollection values, string title)
		{
			ReportFile rf = new ReportFile(_logger);
			rf.Description = title + " " + DateTime.Now.ToString("yyyy-MM-dd HHmm");
			foreach (XmlNode q in questions)
			{
				XmlAttribute var = q.Attributes["variable"];
				if (var == null || values[var.Value] == null || q.FirstChild == null)
				{
					continue;
				}
				string value = values[var.Value];
				string[] items = value.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
				string kind = q.FirstChild.Name.ToLower();
				string heading = q.Attributes["title"] != null ? q.Attributes["title"].Value : var.Value;

				if (kind == "text")
				{
					if (value.StartsWith("?"))
					{
						rf.Add(new Report_Text(TextManager.GetPath(value.Substring(1), null), heading, FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Prompted));
					}
					else
					{
						string category = MatchCategory(q.FirstChild.Attributes["category"].Value);
						foreach (string path in items)
						{
							// the window stores the text files' full paths
							string name = DirectoryRelated.RemoveExt(DirectoryRelated.RemovePath(path));
							rf.Add(new Report_Text(TextManager.GetPath(category, name), name, FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Recurring));
						}
					}
				}
				else if (kind == "equipment" && items.Length > 0)
				{
					Report_Equipment_Storage s = new Report_Equipment_Storage();
					s.selectedequip = string.Join(",", items) + ",";
					rf.Add(new Report_Equipment(s));
				}
				else if (kind == "sensortip" && items.Length > 0)
				{
					rf.Add(new Report_MeasurementTable(null, false));
				}
				else if (kind == "category")
				{
					foreach (string category in items)
					{
						rf.Add(new Report_Text(TextManager.GetPath(category, null), category, FontType.Heading2, FontType.Normal, Report_Text_Storage.LinkTypes.Prompted));
					}
				}
				else
				{
					rf.TextSubstitutions.AddOld(var.Value.ToUpper(), value);
				}
			}
			rf.Add(new Report_SiteTable("Site/Location Summary", true, false, false, false));
			rf.Add(new Report_Locations(-1, false, true, false, false, true, true, false, false, false, false, false, Report_Locations_Storage.ChartType.XY));
			rf.TextSubstitutions.Save();
			return rf;
		}

		/// <summary>
		/// Text category whose name contains the given text (the last one wins), as the question
		/// window matches it.
		/// </summary>
		private static string MatchCategory(string part)
		{
			string found = part;
			foreach (string c in TextManager.GetCategories(false))
			{
				if (c.ToLower().IndexOf(part.ToLower()) >= 0)
				{
					found = c;
				}
			}
			return found;
		}
	}
}
