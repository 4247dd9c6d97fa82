/*
 * Holds the serializable options of a measurement table report element: a headline, a site exposed
 * as DataPath, an array of tips and a bar chart flag.
 */
using System;
using System.Windows.Forms;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using com.PrineRex.FileLocation;
using com.PrineRex.Graph;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;
using com.PrineRex.Shared.Location;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Summary description for Report_MeasurementTable.
	/// </summary>
	[Serializable()]
	public class Report_MeasurementTable_Storage: IReportData
	{
		public string headline = "Detailed Measurement/Parameter Info";
		public string site = "";
		public string[] tips;
		/// <summary>
		/// Marked optional so serialized data written without this field still deserializes; the
		/// field is then left false.
		/// </summary>
		[OptionalField]
		public bool includebarchart = false;
		
		public void Strip() { }
		public string HeadLine
		{
			get { return headline; }
			set { headline = value; }
		}
		public string DataPath
		{
			get { return site; }
			set {site = value; }
		}
	}
}
