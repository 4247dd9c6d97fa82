/*
 * Turns an alarm report XML string into text lines and counts of set and tripped alarms, all built
 * in the constructor. Each child of the root element is a probe and gives a header line. Each of
 * that probe's children is one alarm setting and gives an indented line. A blank line follows
 * every probe.
 */
using System;
using System.Xml;
using System.Collections;

namespace com.PrineRex.Utilities
{
	public class AlarmReportDecode
	{
		ArrayList report = new ArrayList();
		private int _numalarmsettings=0;
		private int _numtripped=0;

		public string[] Report
		{
			get{return StringRelated.ArrayListToStringArray(report);}
		}

		public int NumAlarmsSet
		{
			get{return _numalarmsettings;}
		}

		public int NumAlarmsTripped
		{
			get{return _numtripped;}
		}

		public AlarmReportDecode(string s)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(s);

				_numalarmsettings = 0;
				_numtripped = 0;

				string ent;
				foreach (XmlNode node in doc.DocumentElement.ChildNodes)
				{
					// A missing attribute throws here and is caught below, so the report keeps the
					// lines built so far and gains an error line.
					ent = node.Attributes["probename"].Value;
					ent+=" ID=";
					ent+=node.Attributes["probeid"].Value;
					ent+=" (";
					ent+=node.Attributes["serialnum"].Value;
					ent+=")";
					report.Add(ent);

					foreach(XmlNode pnode in node.ChildNodes)
					{
						string status = pnode.Attributes["status"].Value;
						string sensor = pnode.Attributes["parameter"].Value;
						string units = pnode.Attributes["unit"].Value;
						string comptype = pnode.Attributes["type"].Value;
						string point = pnode.Attributes["setpoint"].Value;
						string val = pnode.Attributes["value"].Value.Trim();
						string datatime = pnode.Attributes["data"].Value;
						ent ="  " + status + " @ " + val + " " + units + " for: " + datatime;
						_numalarmsettings++;
						report.Add(ent);
						// Any status without "OK" in any case counts as tripped, so both "ok" and
						// "Not OK" count as not tripped.
						if (status.ToUpper().IndexOf("OK") < 0)
							_numtripped++;
					}

					if (node.ChildNodes.Count==0)
					{
						ent = "No alarms set for any of this probe's parameters.";
						report.Add(ent);
					}
					report.Add(" ");
				}
			}
			catch (Exception e)
			{
				report.Add("An error occurred while preparing the alarm report: " + e.ToString());
			}
		}
	}
}
