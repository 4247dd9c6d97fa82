using System;
using System.Xml;
using System.Windows.Forms;
using System.Collections;
using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Inteprets the XML file it is given, and returns strings that represent the history of adjustments as read from the sensors.
	/// </summary>
	public class CalibrationInfo
	{
		private XmlDocument _xmldoc = new XmlDocument();
		
		/// <summary>
		/// Builds the probes/probe/parameters/parameter document from a decode; a negative
		/// filterprobeid keeps every probe, otherwise only the matching probeid is written.
		/// </summary>
		public CalibrationInfo(CalibrationDecode decode, int filterprobeid)
		{
			XmlElement parent = _xmldoc.CreateElement("probes");
			_xmldoc.AppendChild(parent);

			foreach(CalibrationProbeDecode probedecode in decode.Probes)
			{
				if (probedecode.probeid==filterprobeid || filterprobeid<0)
				{
					XmlElement probe = _xmldoc.CreateElement("probe");
					XmlAttribute att = _xmldoc.CreateAttribute("probeid");
					att.Value = probedecode.probeid.ToString();
					probe.Attributes.Append(att);
					att = _xmldoc.CreateAttribute("probename");
					att.Value = probedecode.probename;
					probe.Attributes.Append(att);
					att = _xmldoc.CreateAttribute("serialnum");
					att.Value = probedecode.serialnum;
					probe.Attributes.Append(att);

					parent.AppendChild(probe);

					XmlElement parameters = _xmldoc.CreateElement("parameters");
					probe.AppendChild(parameters);

					// filter gathers each distinct sensornum once; serialfilter keeps the
					// gwserialnum of the first cal item seen for that sensor, later items with
					// other serials are ignored.
					Hashtable filter = new Hashtable();
					Hashtable serialfilter = new Hashtable();
					foreach(CalibrationCalPointItemDecode calitem in probedecode.CalItems)
					{
						int sensornum = calitem.sensornum;
						if (!filter.Contains(sensornum))
						{
							filter.Add(sensornum, sensornum);
						}
						if (!serialfilter.Contains(sensornum))
						{
							serialfilter.Add(sensornum, calitem.gwserialnum);
						}
					}
					// Hashtable key order is not insertion order, so parameter elements can come
					// out in any sensor order; GetTextSummary sorts them again with
					// CalParameterSort.
					foreach(int sensornum in filter.Keys)
					{
						XmlElement parameter = _xmldoc.CreateElement("parameter");
						XmlElement setpoints = _xmldoc.CreateElement("setpoints");
						parameter.AppendChild(setpoints);
						att = _xmldoc.CreateAttribute("sensornum");
						att.Value = sensornum.ToString();
						parameter.Attributes.Append(att);
						// The cast to long throws if the stored serial is not a boxed long, and
						// then the parameter simply gets no gwserialnum attribute.
						try
						{
							
							att = _xmldoc.CreateAttribute("gwserialnum");
							att.Value = ((long)serialfilter[sensornum]).ToString();
							parameter.Attributes.Append(att);
						}
						catch{}
						int mostrecentunitcode = -1;						
						DateTime mostrecentdate = DateTime.MinValue;
						int bestcaltype = 0;
						foreach (CalibrationCalPointItemDecode calitem in probedecode.CalItems)
						{
							if (calitem.sensornum==sensornum)
							{
								// Ranks cal types Factory=1, NIST=2, CalLab=3, CalLabNIST=4; User
								// and anything else stay 0 and never set the recommended mode,
								// date or unit.
								int priority = 0;
								if (calitem.caltype==CalType.Factory) {priority = 1;};
								if (calitem.caltype==CalType.NIST) {priority =2;};
								if (calitem.caltype==CalType.CalLab) {priority = 3;};
								if (calitem.caltype==CalType.CalLabNIST) {priority = 4;};
								// Date and unit code are only taken when a strictly higher rank
								// appears, so among items of equal rank the first one wins; e.g.
								// Factory then NIST keeps the NIST unit.
								if (priority>bestcaltype)
								{
									bestcaltype = priority;
									if (calitem.date>mostrecentdate) {mostrecentdate = calitem.date;};
									mostrecentunitcode = calitem.unitnum;
								}

								string caltype = "";
								if (calitem.caltype==CalType.Factory) {caltype = "Factory";};
								if (calitem.caltype==CalType.NIST) {caltype = "NIST";};
								if (calitem.caltype==CalType.CalLab) {caltype = "CalLab";};
								if (calitem.caltype==CalType.CalLabNIST) {caltype = "CalLabNIST";};
								// User items give an empty caltype here and are left out of
								// setpoints; they are written under history further down.
								if (caltype.Length!=0)
								{
									XmlElement setpoint = _xmldoc.CreateElement("setpoint");
									setpoints.AppendChild(setpoint);
									att = _xmldoc.CreateAttribute("index");
									att.Value = calitem.index.ToString();
									setpoint.Attributes.Append(att);
									att = _xmldoc.CreateAttribute("mode");
									att.Value = caltype;
									setpoint.Attributes.Append(att);
									att = _xmldoc.CreateAttribute("value");
									att.Value = calitem.setpoint.ToString();
									setpoint.Attributes.Append(att);
								}
							}
						}

						// With no ranked item, mode is the string for CalType.None, factorycaldate
						// is DateTime.MinValue as a short date and unitcode is -1.
						CalType recommendedtype = CalType.None;
						if (bestcaltype==1) {recommendedtype = CalType.Factory;};
						if (bestcaltype==2) {recommendedtype = CalType.NIST;};
						if (bestcaltype==3) {recommendedtype = CalType.CalLab;};
						if (bestcaltype==4) {recommendedtype = CalType.CalLabNIST;};
						att = _xmldoc.CreateAttribute("mode");
						att.Value = CalibrationDecode.GetString(recommendedtype);
						parameter.Attributes.Append(att);
						att = _xmldoc.CreateAttribute("factorycaldate");
						att.Value = mostrecentdate.ToShortDateString();
						parameter.Attributes.Append(att);
						att = _xmldoc.CreateAttribute("unitcode");
						att.Value = mostrecentunitcode.ToString();
						parameter.Attributes.Append(att);
						
						parameters.AppendChild(parameter);

						XmlElement history = _xmldoc.CreateElement("history");
						parameter.AppendChild(history);
						foreach (CalibrationCalPointItemDecode calitem in probedecode.CalItems)
						{
							if (sensornum==calitem.sensornum && calitem.caltype==CalType.User)
							{
								CalibrationHistoryAdjustment historyadj = new CalibrationHistoryAdjustment();
								historyadj.date = calitem.date;
								historyadj.index = calitem.index;
								// Offset is setpoint minus measured error point, e.g. setpoint
								// 20.9 and errorpoint 20.5 give an offset of 0.4.
								historyadj.offset = (calitem.setpoint - calitem.errorpoint);
								historyadj.setpoint = calitem.setpoint;
								// A CO2 user setpoint of 1.01 or less is stored as 0; the offset
								// above still uses the original setpoint.
								if (Sensors.IsCO2(sensornum) && calitem.setpoint <= 1.01)
								{
									historyadj.setpoint = 0;//assume the user did an ambient cal
								}
								XmlNode adjustnode = historyadj.MakeNode(_xmldoc, probedecode.probeid, sensornum);
								history.AppendChild(adjustnode);
							}
						}
					}
				}
			}
		}

		public CalibrationInfo(System.IO.Stream fs)
		{
			_xmldoc.Load(fs);
		}
		
		public CalibrationInfo(string path)
		{
			_xmldoc.Load(path);
		}

		/// <summary>
		/// Takes the given document as it is, so later AddAdjustment calls change the caller's
		/// document too.
		/// </summary>
		public CalibrationInfo(XmlDocument doc)
		{
			_xmldoc = doc;
		}

		/// <summary>
		/// Save the contents of this calibration file to the specified document
		/// </summary>
		/// <param name="path">The full path and filename of the file to create</param>
		/// <returns>True if successful, false otherwise</returns>
		public bool Save(string path)
		{
			try
			{
				_xmldoc.Save(path);
				return true;
			}
			catch
			{
			}
			return false;
		}

		/// <summary>
		/// This will find the <paramref name="XmlNode"/> that represents the selected <paramref name="probeid"/> and <paramref name="sensorcode"/>
		/// </summary>
		/// <param name="probeid">The probeid that the node represents</param>
		/// <param name="sensorcode">The sensor number -- this will reference itself to lookup a sensorcode from file</param>
		/// <returns>An <code>XmlNode</code> object, or null if the node is not found</returns>
		protected XmlNode FindParameterNode(int probeid, int sensorcode)
		{
			try
			{
				foreach(XmlNode node in _xmldoc.DocumentElement.ChildNodes)
				{
					if (int.Parse(node.Attributes["probeid"].Value)==probeid)
					{
						foreach(XmlNode parameter in node.FirstChild.ChildNodes)
						{
							if (int.Parse(parameter.Attributes["sensornum"].Value)==sensorcode)
							{
								return parameter;
							}
						}
					}
				}
			}
			catch
			{
			}	
			return null;
		}

		/// <summary>
		/// Adds a factory reset.  This should be used when a sensor sends the user adj calibration history start but doesnt send factory reset before it.
		/// It (usually) indicates that a factory reset had occured but the confirmation passthru responses had been corrupted on the way down.
		/// Add 1 factoryreset for every user adj on the sensor
		/// </summary>
		public void AddFactoryReset(int probeid, int sensorcode, bool ondate, DateTime date, int offsetcount)
		{
			for (int off = 0; off < offsetcount; off++)
			{
				// The one-minute shift places the estimated reset just after the given date, e.g.
				// 10:00 becomes 10:01, so it sorts after that adjustment.
				TimeSpan timespan = new TimeSpan(0,1,0);
				CalibrationHistoryAdjustment historyadj = new CalibrationHistoryAdjustment();
				historyadj.offset = 0;
				historyadj.date = date;
				if (!ondate){
					historyadj.date = date + timespan;
				}
				historyadj.index = 0;
				historyadj.label = "Clear User Cal";
				if (!ondate)
				{
					historyadj.label = "Clear User Cal ** date is estimated ** ";
				}                
				historyadj.setpoint = 0;
				AddAdjustment(probeid, sensorcode, historyadj);
			}
		}

		/// <summary>
		/// This will add an "adjust" node to the specified parameter
		/// </summary>
		/// <param name="probeid">For the probe with this probeid</param>
		/// <param name="sensorcode">The sensorcode (a number from 1-89 -- which is then looked up in the sensors dictionary)</param>
		/// <param name="historyadj">The element containing the properties to add to the XML file for matching this calibration.</param>
		public void AddAdjustment(int probeid, int sensorcode, CalibrationHistoryAdjustment historyadj)
		{
			XmlNode node = FindParameterNode(probeid, sensorcode);
			if (node!=null)
			{
				XmlElement adjust = _xmldoc.CreateElement("adjust");
				XmlNode historynode = node["history"];
				if (historynode==null)
				{
					historynode = _xmldoc.CreateElement("history");
					node.AppendChild(historynode);
				}

				historynode.AppendChild(adjust);
				XmlAttribute att = _xmldoc.CreateAttribute("date");
				// Date is written as short date plus short time, so seconds are dropped and the
				// text follows the current culture.
				att.Value = historyadj.date.ToShortDateString() + " " + historyadj.date.ToShortTimeString();
				adjust.Attributes.Append(att);

				att = _xmldoc.CreateAttribute("offset");
				att.Value = historyadj.offset.ToString();
				adjust.Attributes.Append(att);

				att = _xmldoc.CreateAttribute("setpoint");
				att.Value = historyadj.setpoint.ToString();
				adjust.Attributes.Append(att);

				att = _xmldoc.CreateAttribute("index");
				att.Value = historyadj.index.ToString();
				adjust.Attributes.Append(att);

				att = _xmldoc.CreateAttribute("calid");
				att.Value = historyadj.calid.ToString();
				adjust.Attributes.Append(att);

				if (historyadj.label!=null)
				{
					att = _xmldoc.CreateAttribute("label");
					att.Value = historyadj.label;
					adjust.Attributes.Append(att);
				}
			}
		}

		/// <summary>
		/// Gets the probeinfo (probe name and number)
		/// </summary>
		/// <returns></returns>
		public ProbeInfo[] GetProbeInfo()
		{
			ProbeInfo[] infolist = new ProbeInfo[_xmldoc.DocumentElement.ChildNodes.Count];

			try
			{
				int count = 0;
				foreach(XmlNode node in _xmldoc.DocumentElement.ChildNodes)
				{
					int probeid = int.Parse(node.Attributes["probeid"].Value);
					string probename = node.Attributes["probename"].Value;
					string serialnum = node.Attributes["serialnum"].Value;
					// Any serial containing "00-00" is treated as blank.
					if (serialnum.IndexOf("00-00")>=0) {serialnum = "";};
			
					infolist[count] = new ProbeInfo();
					infolist[count].id = probeid;
					infolist[count].name = probename;
					infolist[count].serial = serialnum;

					count++;
				}
				return infolist;

			}
			catch(Exception)
			{
			}

			return null;

		}
		
		/// <summary>
		/// This will stuff the list of probe names and serial numbers into a combobox dropdown
		/// </summary>
		/// <param name="combo">A <code>ComboBox</code> control</param>
		/// <returns>True if successful, false otherwise</returns>
		public bool PopulateProbeDropDown(ref ComboBox combo,out ProbeInfo[] infolist)
		{
	
			infolist = GetProbeInfo();
			
			try
			{
				if (infolist!=null)
				{
					int count = 0;
					foreach (ProbeInfo item in infolist)
					{
						string probename = item.name;
						string serialnum = item.serial;
						if (serialnum.IndexOf("00-00")>=0) {serialnum = "";};
					
						if (combo!=null)
						{
							if (serialnum.Length>0)
							{
								combo.Items.Add(probename + " (" + serialnum + ")");
							}
							else
							{
								combo.Items.Add(probename);
							}
						}
		
						count++;
					}
					return true;
				}
			}
			catch(Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// This generates a text summary of the information in the XML document for a particular probe id, returning a string containing newlines
		/// </summary>
		/// <param name="probeid">The probe record to generate the summary for</param>
		/// <param name="supressemptycals">Suppresses the fixed calibration message when the summary is empty</param>
		/// <param name="latestdate">An out date representing the latest cal info of any type</param>
		/// <returns>A string containing the text summary, or an error message</returns>
		protected string GetTextSummary(int probeid, bool supressemptycals, int probemodel, out DateTime latestdate)
		{
			latestdate = DateTime.MinValue;

			if (com.PrineRex.Shared.DSII.DSIIConstants.IsBLEProbe(probemodel))
			{
				return "Calibration Summary for BLE-Only probes cannot be displayed in this software version. Please connect probe via cable to access calibration data.";
			}
			try 
			{
				string retval="";
				foreach(XmlNode node in _xmldoc.DocumentElement.ChildNodes)
				{
					if (int.Parse(node.Attributes["probeid"].Value)==probeid)
					{
						ArrayList list = new ArrayList();
						foreach(XmlNode parameter in node.FirstChild.ChildNodes)
						{
							list.Add(parameter);
						}
						list.Sort(new CalParameterSort());

						for(int i=0;i<list.Count;i++)
						{
							XmlNode parameter = (XmlNode)list[i];
							int unitcode = int.Parse(parameter.Attributes["unitcode"].Value);
							int sensornum = int.Parse(parameter.Attributes["sensornum"].Value);
							// CO2 parameters are left out of the summary entirely.
							if (!Sensors.IsCO2Parameter(sensornum))//__suppress CO2 for FC, its everywhere and slows things down - now suppressed in shortify as well
							{
								DateTime factorycaldate = Parser.AutoDate(parameter.Attributes["factorycaldate"].Value);
		
								//if unit has serial number then place it here
								string mode = parameter.Attributes["mode"].Value;
								string serialnum = "";
								try
								{
									long serialnumber = long.Parse(parameter.Attributes["gwserialnum"].Value);                          
									// The serial is shown only when it lies in 1000..50000; any
									// other value or a parse failure leaves it off.
									if (serialnumber >= 1000 && serialnumber <= 50000)
									{
										serialnum = " (s/n " + serialnumber.ToString() + ") ";
									}
									
								}
								catch
								{
								}

								Sensors sensors = new Sensors();
								Units units = new Units();
								string unitname = units.LookupUnitName(unitcode);
								string msg = sensors.LookupSensorName(sensornum) + serialnum + " (" + mode + " cal on ";
								msg += factorycaldate.ToShortDateString() + ")";
								
								if (factorycaldate>latestdate) {latestdate = factorycaldate;};
		
								retval += msg + "\r\n";
	
								try
								{
									string modeold = "";
									try
									{
										foreach(XmlNode setpoint in parameter["setpoints"].ChildNodes)
										{
											double value = Parser.WolfCoreDouble(setpoint.Attributes["value"].Value);
											int index = int.Parse(setpoint.Attributes["index"].Value);
											mode = setpoint.Attributes["mode"].Value;
											string indexstring = index.ToString();
											if (index==0) {indexstring = "(Low) ";};
											// Index labels depend on the setpoint count: with 2 or
											// 4 points index 1 is High; with 3 or 6, index 1 is
											// Medium and index 2 High; other indexes stay as
											// numbers.
											if (parameter["setpoints"].ChildNodes.Count==2 || parameter["setpoints"].ChildNodes.Count==4)
											{
												if(index==1) {indexstring = "(High) ";};
											}
											
											if (parameter["setpoints"].ChildNodes.Count==3 || parameter["setpoints"].ChildNodes.Count==6)
											{
												if(index==1) {indexstring = "(Medium) ";};
												if(index==2) {indexstring = "(High) ";};
											}
		
											// The mode prefix is printed only when the mode
											// changes from the previous setpoint; later values
											// with the same mode are joined with a comma.
											if (mode.CompareTo(modeold)!=0)
											{
												modeold = mode;
												mode += " set points = ";
											}
											else
											{
												mode = "";
												retval  += ", ";
											}
											if (sensornum==5)//__suppress low-med-high data for speed
											{
												indexstring = "";
											}
											if (Sensors.IsDifferentialPressure(sensornum))
											{
												indexstring = "";
											}
											if (Sensors.IsBarometricPressure(sensornum))
											{
												indexstring = "";
											}

											if (Sensors.IsDifferentialTemperature(sensornum))
											{
												indexstring = "";
											}
											if (Sensors.IsReferenceTemperature(sensornum))
											{
												indexstring = "";
											}
											
											
											retval+= mode + indexstring + sensors.FormatValBasedOnSensor(value, sensornum, false) + unitname + " ";
										}
									}
									catch
									{
									}
									retval+="\r\n";
								}
								catch
								{
								}
		
								CalibrationHistoryAdjustmentList adjustlist = new CalibrationHistoryAdjustmentList();
								// Throws when the parameter has no history element, and the outer
								// catch then returns null for the whole probe.
								foreach(object obj in parameter["history"].ChildNodes)
								{
									CalibrationHistoryAdjustment adjust = new CalibrationHistoryAdjustment((XmlNode)obj);
									adjustlist.Add(adjust);
								}

								// Sorted before CalculateOffset, which is given the position i1 in
								// this sorted list.
								adjustlist.Sort();

								for(int i1=0;i1<adjustlist.Count;i1++)
								{
									CalibrationHistoryAdjustment adjust = adjustlist.GetAdj(i1);
									string whichway = "";
									double ofs = adjustlist.CalculateOffset(i1, out whichway);
									string indexstring = adjust.index.ToString("N0");
									if (adjust.index==0) {indexstring = "(Low)";};
									// Unlike setpoints, history labels index 1 as High no matter
									// how many points there are.
									if (adjust.index==1) {indexstring = "(High)";};
									string labeltag = "";
									if (adjust.label!=null)
									{
										labeltag = " (" + adjust.label + ")";
									}
									msg = "::User cal " + indexstring + " @" + sensors.FormatValBasedOnSensor(adjust.setpoint, sensornum, true) + unitname + " offset= " + sensors.FormatValBasedOnSensor(ofs, sensornum, true) + unitname + " " + whichway + " on " + adjust.date.ToShortDateString() + " " + adjust.date.ToShortTimeString() + labeltag;
									retval+= msg + "\r\n";
									if (adjust.date>latestdate) {latestdate = adjust.date;};
								}
								retval+="____________________________\r\n";
							}
						}
					}
				}
				
				// A blank summary becomes the fixed-calibration text unless suppressed; the BLE
				// text and null returns skip this.
				if (retval.Trim().Length==0 && !supressemptycals)
				{
					retval = "Probe calibration is fixed and can not be displayed.";
				}
				return retval;
			}
			catch
			{
			}
			return null;
		}

		/// <summary>
		/// This generates a text summary of the information in the XML document for a particular probe id, updating a textbox control.
		/// </summary>
		/// <param name="text">A <code>TextBox</code> control</param>
		/// <param name="probeid">The probe record to generate the summary for</param>
		/// <returns></returns>
		public bool PopulateTextControl(TextBox text, int probeid, int probemodel)
		{
			DateTime latestdate;
			string retval = GetTextSummary(probeid, false, probemodel, out latestdate);
			if (retval==null) {return false;};
			// This check only matters when a caller asks for suppression, since GetTextSummary
			// already fills a blank result here with suppression off.
			if (retval.Trim().Length==0)
			{
				retval = "Probe calibration is fixed and can not be displayed.";
			}
            text.Text = retval;
            
            
			return true;
		}

		/// <summary>
		/// This generates a list of all the probes found in the XML file, with their serial numbers where present
		/// </summary>
		/// <returns></returns>
		public ArrayList GetUniqueEquipment()
		{
			ArrayList retval = new ArrayList();
			//this will present a unique list of equipment
			//if a probe is first seen without a serial number, denote so by adding to no number list
			//if a probe has a serial number (and had been seen before without sn, then just display as a number)

			ArrayList noserial = new ArrayList();

			try
			{

				ProbeInfo[] infolist = GetProbeInfo();
				if (infolist!=null)
				{
					foreach (ProbeInfo p in infolist)
					{
						string probename = p.name.Trim();
						string serialnum = p.serial.Trim();

						//any probe name starting with "internal" is reported as the internal probe
						if (probename.ToLower().IndexOf("internal")==0)
						{
							probename = "Internal Probe";
						}

						//this is the list where this probe has no serial number, if the list
						//already contains this item, do not add it...
						if (!noserial.Contains(probename))
						{
							noserial.Add(probename);
						}

						string retvalitem;
						if (serialnum.Length>0)
						{
							retvalitem = probename + " (" + serialnum + ")";
							if (!retval.Contains(retvalitem))
							{
								retval.Add(retvalitem);
							}
						}
						else
						{
							retvalitem = probename;
							if (!retval.Contains(retvalitem))
							{
								retval.Add(retvalitem);
							}
						}
					}
				}
	
			}
			catch
			{
			}
			return retval;
		}

		/// <summary>
		/// This returns a long string that represents the contents of the calibration file as a report with newlines
		/// </summary>
		/// <param name="suppressemptycals"></param>
		/// <returns></returns>
		public string ExportFullCalibrationReport(bool suppressemptycals)
		{
			try
			{
					
				DateTime ignorethis;
				string retval = "";

				string headerofconcern = "";
				ProbeInfo[] infolist = GetProbeInfo();
				if (infolist!=null)
				{
					int count = 0;
					foreach (ProbeInfo item in infolist)
					{
						string body = GetTextSummary(item.id, suppressemptycals, item.probemodelnum, out ignorethis);
						// A null body throws here, so one failing probe turns the whole report
						// into the error text.
						if (body.Length>0)
						{
							string probename = item.name;
							string serialnum = item.serial;
							if (serialnum.IndexOf("00-00")>=0) {serialnum = "";};

							if (serialnum.Length>0)
							{					
								headerofconcern = probename + " (" + serialnum + ")";
							}
							else
							{
								headerofconcern = probename;
							}

							retval += headerofconcern;
							retval += "\r\n\r\n";
							retval += body;
							retval += "\r\n\r\n";
						}

						count = count + 1;
					}
				}
				return retval;
			}
			catch
			{
			}
			return "An error occured generating the calibration report.";
		}

		/// <summary>
		/// This will export the calibration report, but split the results into <paramref name="headings"/> and <paramref name="bodies"/>
		/// </summary>
		/// <param name="headings">Is an out param, set to the titlebar text for the dropdowns</param>
		/// <param name="bodies">Is an out param, set to the textbox info of the dropdown</param>
		/// <param name="suppressemptycals">will suppress cal info on a dropdown that doesnt contain any cal info.</param>
		/// <returns>True if successful, false otherwise</returns>
		public bool ExportFullCalibrationReport(out string[] headings, out string[] bodies, bool suppressemptycals, bool appendlatestdatetoheading)
		{
			headings = null;
			bodies = null;

			try
			{
				ArrayList Listheadings = new ArrayList();
				ArrayList Listbodies = new ArrayList();

				string headerofconcern = "";
				ProbeInfo[] infolist = GetProbeInfo();
				if (infolist!=null)
				{
					foreach (ProbeInfo item in infolist)
					{
						DateTime latestdate;
						string body = GetTextSummary(item.id, suppressemptycals, item.probemodelnum, out latestdate);
						// A null body throws and the method returns false with headings and bodies
						// left null.
						if (body.Length>0)
						{							
							string probename = item.name;
							string serialnum = item.serial;
							if (serialnum.IndexOf("00-00")>=0) {serialnum = "";};

							if (serialnum.Length>0)
							{					
								headerofconcern = probename + " (" + serialnum + ")";
							}
							else
							{
								headerofconcern = probename;
							}
							// A header with no dated cal keeps DateTime.MinValue as latestdate and
							// gets no date suffix.
							if (appendlatestdatetoheading && latestdate>DateTime.MinValue)
							{
								headerofconcern += " latest adjustment on " + StringRelated.FormatDate(latestdate);
							}
							Listheadings.Add(headerofconcern);
							Listbodies.Add(body);
						}
					}
				}
				headings = StringRelated.ArrayListToStringArray(Listheadings);
				bodies = StringRelated.ArrayListToStringArray(Listbodies);

				return true;
			}
			catch(Exception)
			{
			}
			return false;
		}

		/// <summary>
		/// This takes a path on disk to a calibration file, and joins the contents of that file with another calibration file it is called on (into memory)
		/// </summary>
		/// <param name="path">The path to the calibration file to consolidate with</param>
		/// <returns></returns>
		public bool ConsolidateWith(string path, string label)
		{
			try
			{
				CalibrationInfo info = new CalibrationInfo(path);

				foreach(XmlNode probenode1 in _xmldoc.DocumentElement.ChildNodes)
				{
				
					int probeid1 = int.Parse(probenode1.Attributes["probeid"].Value);
				
					foreach(XmlNode parameter1 in probenode1.FirstChild.ChildNodes)
					{
						int sensornum1 = int.Parse(parameter1.Attributes["sensornum"].Value);

						int historynodecount1 = 0;
						int historynodecount2 = 0;

						// Defaults to 2 when there is no setpoints element; the count sets how
						// many resets are added below.
						int setpointnodecount1 = 2;

						XmlNodeList history1 = null;
						foreach(XmlNode child1 in parameter1.ChildNodes)
						{
							if (child1.Name.CompareTo("history")==0)
							{
								history1 = child1.ChildNodes;
							}
							if (child1.Name.CompareTo("setpoints")==0)
							{
								setpointnodecount1 = child1.ChildNodes.Count;
							}
						}

						ArrayList list1 = new ArrayList();
						if (history1!=null)
						{
							foreach(XmlNode node in history1)
							{
								historynodecount1++;

								CalibrationHistoryAdjustment history = new CalibrationHistoryAdjustment(node);
								list1.Add(history.calid);
								// The label overwrites any existing label on this document's
								// history entries; the catch adds the attribute when it is
								// missing.
								if (label!=null)
								{
									try
									{
										node.Attributes["label"].Value = label;
									}
									catch
									{
										XmlAttribute att = _xmldoc.CreateAttribute("label");
										att.Value = label;
										node.Attributes.Append(att);
									}
								}
							}
						}

						DateTime mostrecentdate2 = DateTime.MinValue;
						XmlNode param2 = info.FindParameterNode(probeid1, sensornum1);
						XmlNodeList history2 = null;
						if (param2!=null)
						{
							foreach(XmlNode node in param2.ChildNodes)
							{
								if (node.Name.CompareTo("history")==0)
								{
									history2 = node.ChildNodes;
								}
							}
						}

						if (history2!=null)
						{
							foreach(XmlNode node in history2)
							{
								historynodecount2++;

								CalibrationHistoryAdjustment adj = new CalibrationHistoryAdjustment(node);
								bool canadd = true;
								if (adj.date>mostrecentdate2) {mostrecentdate2 = adj.date;};

								for (int i1=0;i1<list1.Count;i1++)
								{
									// Unboxing to ulong throws unless calid is a ulong, which
									// makes the whole merge return false.
									if ((ulong)list1[i1]==adj.calid)
									{
										canadd = false;
									}
								}

								if (canadd)
								{
									AddAdjustment(probeid1, sensornum1, adj);
								}
							}
						}
						// When the other file holds more entries, one estimated reset per setpoint
						// is added, dated one minute after that file's latest entry.
						if (historynodecount1<historynodecount2)
						{
							AddFactoryReset(probeid1,sensornum1, false, mostrecentdate2, setpointnodecount1);
						}
					}
				}
				return true;
			}
			catch
			{
			}
			return false;
		}
	}

}
