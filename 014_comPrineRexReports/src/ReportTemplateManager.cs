using System;
using System.Collections;
using System.IO;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// A report template on disk.
	/// </summary>
	public class ReportTemplateInfo
	{
		public string desc;
		public string path;

		public ReportTemplateInfo(string desc, string path)
		{
			this.desc = desc;
			this.path = path;
		}
	}

	/// <summary>
	/// Finds the report templates (.gwr) in the template folder.
	/// </summary>
	public class ReportTemplateManager
	{
		public static string ReportTemplatePath
		{
			get
			{
				string p = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
				p += "\\PrineRex\\Advanced Report Generator\\Data\\";
				p = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Templates", p);
				if (!p.EndsWith("\\")) { p += "\\"; }
				return p;
			}
		}

		/// <summary>
		/// Templates sorted by description; an empty array when there are none.
		/// </summary>
		public static ReportTemplateInfo[] GetTemplates()
		{
			ArrayList list = new ArrayList();
			string path = ReportTemplatePath;
			if (Directory.Exists(path))
			{
				foreach (string file in Directory.GetFiles(path, "*.gwr"))
				{
					string desc = ReportFile.GetDescription(file);
					if (desc.Length > 0)
					{
						list.Add(new ReportTemplateInfo(desc, file));
					}
				}
			}
			ReportTemplateInfo[] infos = (ReportTemplateInfo[])list.ToArray(typeof(ReportTemplateInfo));
			Array.Sort(infos, delegate(ReportTemplateInfo a, ReportTemplateInfo b) { return string.Compare(a.desc, b.desc, StringComparison.CurrentCultureIgnoreCase); });
			return infos;
		}
	}
}
