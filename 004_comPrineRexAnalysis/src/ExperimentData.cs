/*
 * Collects one experiment run into five ExpDataStore sections plus a title and timestamp, and
 * writes them out as an XML string, an RTF report or a CSV file. Each writer walks a section's
 * Keys in insertion order and asks that store to render each entry: XMLData for XML, FormattedData
 * for RTF and CSV. Summary and details always appear, warnings and heading data only when they
 * hold entries, and none of the writers outputs SetupData. ExtractData goes the other way and
 * rebuilds a store from data elements in XML.
 */
using System;
using com.PrineRex.DocumentInterface;
using RTFDocument = com.PrineRex.DocumentInterface.RTFDocument;
using FontType = com.PrineRex.DocumentInterface.FontType;
using XmlNode = System.Xml.XmlNode;
using XmlDocument = System.Xml.XmlDocument;
using System.Collections;


using com.PrineRex.Utilities;

namespace com.PrineRex.Analysis
{
	public class ExperimentData
	{
		/// <summary>
		/// Set when the object is built; the writers use whatever value this holds at the moment
		/// they run.
		/// </summary>
		private System.DateTime _timestamp = System.DateTime.Now;
		public System.DateTime TimeStamp{get{return _timestamp;} set{_timestamp = value;}}

		private string _title = "";
		public string Title{get{return _title;} set{_title = value;}}

		// Store the data here.
		public ExpDataStore HeadingData = new ExpDataStore();
		public ExpDataStore SetupData = new ExpDataStore();
		public ExpDataStore ResultsSummary = new ExpDataStore();
		public ExpDataStore ResultsDetail = new ExpDataStore();
		public ExpDataStore Warnings = new ExpDataStore();

		public ExperimentData()
		{
		}

		public string GetResultsXML()
		{
			// The datetime attribute is short time followed by short date, both in the current
			// culture.
			string xmldata_s = "<results desc=\"" + Title + "\" "
				+ "datetime=\"" + TimeStamp.ToShortTimeString() + " " + TimeStamp.ToShortDateString() + "\">";

			// Summary
			string summ = "<summary desc=\"Summary\">";
			for (int i=0; i<ResultsSummary.Keys.Count; i++)
			{
				string key = ResultsSummary.Keys[i];
				string xml = ResultsSummary.XMLData(key);
				summ += xml;
			}
			summ += "</summary>";

			// Details
			string dets = "<details desc=\"Detail\">";
			for (int i=0; i<ResultsDetail.Keys.Count; i++)
			{
				string key = ResultsDetail.Keys[i];
				string xml = ResultsDetail.XMLData(key);
				dets += xml;
			}
			dets += "</details>";

			// Warnings
			string warns = "";
			// An empty warnings section is left out entirely, unlike summary and details, which
			// are written even with no entries.
			if (Warnings.Keys.Count > 0)
			{
				warns = "<warnings desc=\"Warnings and Errors\">";
				for (int i=0; i<Warnings.Keys.Count; i++)
				{
					string key = Warnings.Keys[i];
					string xml = Warnings.XMLData(key);
					warns += xml;
				}
				warns += "</warnings>";
			}

			// Heading
			string headers = "";
			if (HeadingData.Keys.Count > 0)
			{
				headers = "<heading desc=\"Operator Data\">";
				for (int i=0; i<HeadingData.Keys.Count; i++)
				{
					string key = HeadingData.Keys[i];
					string xml = HeadingData.XMLData(key);
					headers += xml;
				}
				headers += "</heading>";
			}


			// Result XML file
			xmldata_s += summ;
			xmldata_s += dets;
			xmldata_s += warns;
			xmldata_s += headers;
			xmldata_s += "</results>";

			return xmldata_s;
		}

		
		public bool WriteResultRTF(string destname)
		{
			RTFDocument newdoc = new RTFDocument();

			try
			{
				
				// Results RTF document
				newdoc.StartNewDocument(null);

				newdoc.AddParagraphText("VentCal Results", FontType.EmphasisS2);
				newdoc.AddParagraphBreak();

				// Summary
				newdoc.AddParagraphText("Summary", FontType.EmphasisS3 );
				for (int i=0; i<ResultsSummary.Keys.Count; i++)
				{
					string key = ResultsSummary.Keys[i];
					string data = ResultsSummary.FormattedData(key,false);
					newdoc.AddParagraphText(data,FontType.Normal);
				}
				newdoc.AddParagraphBreak();

				// Details
				newdoc.AddParagraphText("Details",FontType.EmphasisS3 );
				for (int i=0; i<ResultsDetail.Keys.Count; i++)
				{
					string key = ResultsDetail.Keys[i];
					string data = ResultsDetail.FormattedData(key,false);
					newdoc.AddParagraphText(data,FontType.Normal);
				}
				newdoc.AddParagraphBreak();

				// Warnings
				if (Warnings.Keys.Count > 0)
				{
					newdoc.AddParagraphText("Warning and Errors",FontType.EmphasisS3 );
					for (int i=0; i<Warnings.Keys.Count; i++)
					{
						string key = Warnings.Keys[i];
						string data = Warnings.FormattedData(key,false);
						newdoc.AddParagraphText(data,FontType.Normal);
					}
				}
				// This break is added even when there are no warnings, so the spacing before the
				// heading section does not change.
				newdoc.AddParagraphBreak();

				// Heading
				if (HeadingData.Keys.Count > 0)
				{
					newdoc.AddParagraphText("Operator Data",FontType.EmphasisS3 );
					for (int i=0; i<HeadingData.Keys.Count; i++)
					{
						string key = HeadingData.Keys[i];
						// Each paragraph is FormattedData's text form, name=value unit.
						string data = HeadingData.FormattedData(key,false);
						newdoc.AddParagraphText(data,FontType.Normal);
					}
				}

				// Any failure while building or saving, a bad path included, returns false instead
				// of throwing.
				newdoc.Save(destname);
				return true;
			}
			catch
			{
				return false;
			}

		}

		public bool WriteResultCSV(string destname)
		{
			System.Collections.ArrayList textlines = new ArrayList();

			try
			{
				string line = "";
				textlines.Add("\"VentCal Results\"");
				textlines.Add("");

				// Summary
				textlines.Add("\"Summary\"");
				for (int i=0; i<ResultsSummary.Keys.Count; i++)
				{
					string key = ResultsSummary.Keys[i];
					string data = ResultsSummary.FormattedData(key,true);
					// Each row is the quoted key followed by FormattedData's CSV form, e.g.
					// "Flow",3.5,"L/min".
					line = "\"" + key + "\",";
					line += data;
					textlines.Add(line);
				}

				textlines.Add("");

				// Details
				textlines.Add("\"Details\"");
				for (int i=0; i<ResultsDetail.Keys.Count; i++)
				{
					string key = ResultsDetail.Keys[i];
					string data = ResultsDetail.FormattedData(key,true);
					line = "\"" + key + "\",";
					line += data;
					textlines.Add(line);
				}
				textlines.Add("");

				// Warnings
				if (Warnings.Keys.Count > 0)
				{
					textlines.Add("\"Warnings and Errors\"");
					for (int i=0; i<Warnings.Keys.Count; i++)
					{
						string key = Warnings.Keys[i];
						string data = Warnings.FormattedData(key,true);
						line = "\"" + key + "\",";
						line += data;
						textlines.Add(line);
					}
				}
				// A blank line is added even when the warnings section was skipped.
				textlines.Add("");

				// Heading
				if (HeadingData.Keys.Count > 0)
				{
					textlines.Add("\"Operator Data\"");
					for (int i=0; i<HeadingData.Keys.Count; i++)
					{
						string key = HeadingData.Keys[i];
						string data = HeadingData.FormattedData(key,true);
						line = "\"" + key + "\",";
						line += data;
						textlines.Add(line);
					}
				}

				string[] x = new string[textlines.Count];
				for (int i=0; i<textlines.Count; i++)
					x[i] = (string) textlines[i];
				FileRelated.WriteTextFile(destname,x,false);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Expects a root element whose children are each data elements with name, type and unit
		/// attributes, as XMLData writes them; the full results XML fails here because its summary
		/// and details children have no name attribute.
		/// </summary>
		public static ExpDataStore ExtractData(string xml)
		{
			ExpDataStore expdata = new ExpDataStore();

			try
			{
				XmlDocument xd = new XmlDocument();
				xd.LoadXml(xml);
				foreach (XmlNode node in xd.DocumentElement.ChildNodes)
				{
					// A child missing any of the three attributes, or a non-element child such as
					// a comment, throws, and the whole call then returns null rather than a
					// partial store.
					string name = node.Attributes["name"].Value;
					string type = node.Attributes["type"].Value;
					string unit = node.Attributes["unit"].Value;
					string data = node.InnerText;
					// Entries with an empty name are skipped; dec -1 means doubles later render
					// with plain ToString, not the N format.
					if (name.Length>0)
						expdata.ConvertAndAdd(name,data,type,unit,-1);
				}
				return expdata;
			}
			catch(Exception)
			{
				return null;
			}
		}
	}
}
