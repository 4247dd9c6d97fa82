/*
 * Supplies the setup query form for operator information and stores the answers as the heading
 * section of the attached ExperimentData.
 */
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace com.PrineRex.Analysis
{
	public class ExperimentHeader : IExperiment
	{
		public ExperimentHeader()
		{
			
		}

		//*** This comes from the interface definition
		public string GetQueryXML
		{
			get
			{
				string xml = "<query caption=\"Information\" heading=\"Setup\" instructions=\"This is where instructions will go\">";
				// Builds ten optional string fields, field0 through field9, all with the same
				// description.
				for (int i=0; i<10; i++)
				{
					string fieldname = "field" + i.ToString();
					string fielddesc = "Optional information";
					xml += "<field name =\"";
					xml += fieldname;
					xml += "\" desc=\"";
					xml += fielddesc;
					xml += "\" type=\"string\"></field>";
				}
				xml += "</query>";
				return xml;
			}
		}

		//*** This comes from the interface definition
		public StringCollection Process()
		{
			return null;
		}

		//*** This comes from the interface definition
		private ExperimentData _expdata; 
		public ExperimentData Data{get{return _expdata;} set{_expdata = value;}}

		public StringCollection ValidateAndExtractUserInput(string xmlinput)
		{
			StringCollection sc = new StringCollection();

			try
			{
				// Data must be set first, or this throws and the method returns null; if
				// ExtractData fails, HeadingData becomes null and the empty collection is still
				// returned.
				_expdata.HeadingData = ExperimentData.ExtractData(xmlinput);
				return sc;
			}
			catch
			{
				return null;
			}
		}
	}
}
