using System;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Storage of the obsolete linked-file element, kept so old templates still load.
	/// </summary>
	[Serializable]
	public class Report_LinkedFile_Storage : IReportData
	{
		public string headline = "";
		public string filename = "";
		public FontType headlinestyle = FontType.Heading2;
		public FontType bodystyle = FontType.Normal;

		public string HeadLine { get { return headline; } set { headline = value; } }
		public string DataPath { get { return ""; } set { } }
	}
}
