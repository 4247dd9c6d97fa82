/*
 * Decodes calibration XML into plain objects. CalibrationDecode holds probes, and each
 * CalibrationProbeDecode holds parameter items and calibration points read from its "parameters"
 * and "calpoints" children. Numeric fields start at sentinels such as -1 or MinValue, which remain
 * when an attribute is missing or fails to parse. CalibrationHistoryAdjustmentList works out each
 * adjustment's offset relative to the previous one with the same index, and OEMDecode reports
 * whether every per-sensor status is "ok".
 */
using System;
using System.Xml;
using System.Collections;

using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Utilities
{

	public class CalibrationCalPointItemDecode
	{
		public CalType caltype;
		public bool calibrated;
		public int sensornum =-1;
		public DateTime date = DateTime.MinValue;
		public double setpoint = Double.MinValue;
		public double errorpoint = double.MinValue;
		public double temperature = double.MinValue;
		public int stabtime = -1;
		public int unitnum = -1;
		public int index = -1;
		public long gwserialnum = -1;

		public CalibrationCalPointItemDecode(XmlNode node)
		{
			// The mode and sensornum attributes are read outside any try, so a point without them
			// throws, and through CalibrationDecode that clears every probe.
			string typ = node.Attributes["mode"].Value;
			this.caltype = CalibrationDecode.GetType(typ);

			sensornum = Int32.Parse(node.Attributes["sensornum"].Value);

			foreach(XmlNode item in node.ChildNodes)
			{
				string name = item.Attributes["name"].Value;
				string value = item.InnerText;
				// Children are matched by their name attribute without regard to case. A value
				// that fails to parse leaves that field at its initial value, and the other
				// children are still read. A child with no name attribute throws before this try.
				try
				{
					if (name.ToLower().CompareTo("calibrated")==0)
						this.calibrated = Boolean.Parse(value);

					if (name.ToLower().CompareTo("date")==0)
						this.date = Parser.AutoDate(value);

					if (name.ToLower().CompareTo("setpoint")==0)
						this.setpoint = Parser.WolfCoreDouble(value);

					if (name.ToLower().CompareTo("errorpoint")==0)
						this.errorpoint = Parser.WolfCoreDouble(value);

					if (name.ToLower().CompareTo("temperature")==0)
						this.temperature = Parser.WolfCoreDouble(value);

					if (name.ToLower().CompareTo("stabtime")==0)
						this.stabtime = Int32.Parse(value);

					if (name.ToLower().CompareTo("unitcode")==0)
						this.unitnum = Int32.Parse(value);

					if (name.ToLower().CompareTo("index")==0)
						this.index = Int32.Parse(value);

					if (name.ToLower().CompareTo("gwserialnum")==0)
						this.gwserialnum = Int64.Parse(value);

				}
				catch
				{
				}

			}

		}

	}
	public class CalHistorySort : IComparer  
	{
		/// <summary>
		/// Orders adjustments by date, oldest first, for CalibrationHistoryAdjustmentList.Sort.
		/// </summary>
		int IComparer.Compare( Object x, Object  y )  
		{
			CalibrationHistoryAdjustment f1 = (CalibrationHistoryAdjustment)x;
			CalibrationHistoryAdjustment  f2 = (CalibrationHistoryAdjustment) y;

			if (f1.date < f2.date)
				return -1;
			if (f1.date == f2.date)
				return 0;
			if (f1.date > f2.date)
				return 1;

			return 0;       
		}

	}

	public class CalibrationParameterItemDecode
	{
		public int sensornum =-1;
		public DateTime lastcaldate = DateTime.MinValue;
		public double low;
		public double high;
		public string sensorname="";
		public int unitcode=-1;
		public int stabtime = -1;
		public long gwserial = -1;

		/// <summary>
		/// Used only to look up sensorname from sensornum.
		/// </summary>
		Sensors _sensors = new Sensors();

		public CalibrationParameterItemDecode()
		{
		}
		public CalibrationParameterItemDecode(XmlNode node)
		{
			// The attributes are read in order inside one try, so the first missing or bad one
			// leaves it and every later field unset. For example, a bad unitcode leaves stabtime,
			// gwserial, and low and high at 0.
			try
			{
				sensornum = Int32.Parse(node.Attributes["sensornum"].Value);
				sensorname = _sensors.LookupSensorName(sensornum);
				lastcaldate = Parser.AutoDate(node.Attributes["lastcaldate"].Value);
				unitcode = Int32.Parse(node.Attributes["unitcode"].Value);
				stabtime = Int32.Parse(node.Attributes["stabtime"].Value);
				low = Parser.WolfCoreDouble (node.Attributes["low"].Value);
				high = Parser.WolfCoreDouble (node.Attributes["high"].Value);
				gwserial = Int64.Parse(node.Attributes["gwserialnum"].Value);

			}
			catch
			{
			}
		}


	}

	public class CalibrationProbeDecode
	{
		public CalibrationParameterItemDecode[] Parameters
		{
			get
			{
				// Each of these getters copies the list into a new typed array, so adding or
				// removing array entries leaves the stored list unchanged.
				CalibrationParameterItemDecode[] ss = new CalibrationParameterItemDecode[_paramitems.Count];
				for (int i=0;i<_paramitems.Count;i++)
					ss[i] = (CalibrationParameterItemDecode)_paramitems[i];
				return ss;
			}
		}


		public CalibrationCalPointItemDecode[] CalItems
		{
			get
			{
				CalibrationCalPointItemDecode[] ss = new CalibrationCalPointItemDecode[_calitems.Count];
				for (int i=0;i<_calitems.Count;i++)
					ss[i] = (CalibrationCalPointItemDecode)_calitems[i];
				return ss;
			}
		}


		public int probeid = -1;
		public string probename="";
		public string serialnum="";
		public DateTime factorycaldate = DateTime.MinValue;
		public int probeModel=-1;

		ArrayList _paramitems = new ArrayList();
		ArrayList _calitems = new ArrayList();

		public CalibrationProbeDecode(XmlNode node)
		{
			// probeid, probename, serialnum and factorycaldate are required, and a missing one
			// throws out of the constructor. probemodel is optional and stays -1 when absent.
			probeid = Int32.Parse(node.Attributes["probeid"].Value);
			probename = node.Attributes["probename"].Value;
			serialnum = node.Attributes["serialnum"].Value;
			factorycaldate = Parser.AutoDate(node.Attributes["factorycaldate"].Value);

			if (node.Attributes["probemodel"] != null)
				probeModel = Int32.Parse(node.Attributes["probemodel"].Value);


			foreach (XmlNode item in node.ChildNodes)
			{
				// Child names are matched case-sensitively, and other children are ignored.
				if (item.Name.CompareTo("parameters")==0)
				{
					foreach (XmlNode pn in item.ChildNodes)
					{
						CalibrationParameterItemDecode p = new CalibrationParameterItemDecode(pn);
						_paramitems.Add(p);
					}
				}
				if (item.Name.CompareTo("calpoints")==0)
				{
					foreach (XmlNode pn in item.ChildNodes)
					{
						CalibrationCalPointItemDecode p = new CalibrationCalPointItemDecode(pn);
						_calitems.Add(p);
					}
				}
			}
		}
	}

	public class CalibrationParameterDecode
	{
		ArrayList _items = new ArrayList();

		public CalibrationParameterDecode(XmlNode parameternode)
		{
			foreach (XmlNode item in parameternode.ChildNodes)
			{
				CalibrationParameterItemDecode p = new CalibrationParameterItemDecode(item);
				_items.Add(p);
			}
		}

		public CalibrationParameterItemDecode[] Items
		{
			get
			{
				CalibrationParameterItemDecode[] ss = new CalibrationParameterItemDecode[_items.Count];
				for (int i=0;i<_items.Count;i++)
					ss[i] = (CalibrationParameterItemDecode)_items[i];
				return ss;
			}
		}

	}

	public class CalibrationDecode
	{
		ArrayList _probes = new ArrayList();

		

		/// <summary>
		/// Maps a trimmed mode string to a CalType without regard to case, and unknown text gives
		/// CalType.None. GetString does the reverse and returns an empty string for None.
		/// </summary>
		public static CalType GetType(string mode)
		{
			CalType typ = CalType.None;
			string m = mode.ToLower().Trim();
			if (m.CompareTo("factory")==0)
				typ = CalType.Factory;
			if (m.CompareTo("user")==0)
				typ = CalType.User;
			if (m.CompareTo("nist")==0)
				typ = CalType.NIST;
			if (m.CompareTo("callabnist")==0)
				typ = CalType.CalLabNIST;
			if (m.CompareTo("callab")==0)
				typ = CalType.CalLab;
			
			return typ;		
		}

		public static string GetString(CalType type)
		{
			string s = "";
			if (type == CalType.CalLab)
				s = "CalLab";
			if (type == CalType.Factory)
				s = "Factory";
			if (type == CalType.User)
				s = "User";
			if (type == CalType.CalLabNIST)
				s = "CalLabNIST";
			if (type == CalType.NIST)
				s = "NIST";
		
			return s;		
		}

		public CalibrationProbeDecode[] Probes
		{
			get
			{
				CalibrationProbeDecode[] ss = new CalibrationProbeDecode[_probes.Count];
				for (int i=0;i<_probes.Count;i++)
					ss[i] = (CalibrationProbeDecode)_probes[i];
				return ss;
			}
		}

		/// <summary>
		/// Returns the first probe with that id, or null if there is none.
		/// </summary>
		public CalibrationProbeDecode GetProbeByID(int probeid)
		{
			foreach(CalibrationProbeDecode item in _probes)
			{
				if (item.probeid == probeid)
					return item;
			}
			return null;
		}


		/// <summary>
		/// Any failure clears every probe, so the result is all or nothing; the probes are children
		/// of the root element of the document.
		/// </summary>
		public CalibrationDecode(string data)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(data);

				foreach(XmlNode item in doc.DocumentElement)
				{
					CalibrationProbeDecode probe = new CalibrationProbeDecode(item);
					this._probes.Add(probe);
				}
			}
			catch (Exception )
			{
				this._probes.Clear();
			}
		}
	}

	public class CalibrationHistory
	{
		ArrayList _adjustments = new ArrayList();

		public CalibrationHistory()
		{
		}

		public CalibrationHistory(XmlNode node)
		{
			foreach(XmlNode item in node.ChildNodes)
			{
				_adjustments.Add(new CalibrationHistoryAdjustment(item));
			}
		}

		public CalibrationHistoryAdjustment[] Adjustments
		{
			get
			{
				CalibrationHistoryAdjustment[] ss = new CalibrationHistoryAdjustment[_adjustments.Count];
				for (int i=0;i<_adjustments.Count;i++)
					ss[i] = (CalibrationHistoryAdjustment)_adjustments[i];
				return ss;
			}
		}
	}

	public class CalibrationHistoryAdjustmentList
	{
		ArrayList _items = new ArrayList();

		public CalibrationHistoryAdjustmentList()
		{
		}

		public int Count
		{
			get{return _items.Count;}
		} 

		public CalibrationHistoryAdjustment GetAdj(int i)
		{
			return (CalibrationHistoryAdjustment)_items[i];
		}

		public void Sort()
		{
			_items.Sort(new CalHistorySort());
		}

		public void Add(CalibrationHistoryAdjustment adj)
		{
			_items.Add(adj);
		}

		/// <summary>
		/// Position 0 returns its own offset. Otherwise the method searches backward for the
		/// nearest earlier item with the same index and returns the difference, or the raw offset
		/// when none is found. For example, offsets 0.5 then 0.8 for one index give 0.3 at the
		/// second. Results follow the list's current order, which is date order after Sort. An
		/// out-of-range position returns -1 and leaves info as "&lt;error&gt;".
		/// </summary>
		public double CalculateOffset(int currentpos,out string info)
		{
			info = "<error>";
			try
			{

				//this calculation is designed to undo all cal user cals up to the point for
				//each individual calpoint.

				CalibrationHistoryAdjustment currentx = (CalibrationHistoryAdjustment)_items[currentpos];
				if (currentpos == 0)
				{
					info = "from Factory Cal";
					return currentx.offset;	//initial.
				}

				int gwserialnum = currentx.index;
				
				CalibrationHistoryAdjustment backcal = null;

				for (int i=currentpos-1;i>=0;i--)
				{
					CalibrationHistoryAdjustment junk = (CalibrationHistoryAdjustment)_items[i];
					if (junk.index==gwserialnum)
					{
						backcal = junk;
						break;
					}
				}

				if (backcal != null)
				{
					info = "from Previous User Cal";
					return currentx.offset-backcal.offset;
				}
				else
				{
					info="from Factory Cal";
					return currentx.offset;
				}
				
			}
			catch
			{
			}
			return -1;

		}
	}

	public class OEMDecode
	{
		ArrayList _oemstatuslist = new ArrayList();
		ArrayList _sensorlist = new ArrayList();
		ArrayList _gwseriallist = new ArrayList();
		public OEMDecode(string data)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(data);

				// The three lists are filled together, so index i in each refers to the same
				// sensor. A parse failure stops reading and keeps the entries already added.
				foreach(XmlNode item in doc.ChildNodes[0])
				{
					int sensor = Int32.Parse(item.Attributes["sensorcode"].Value);
					long gwserial = Int64.Parse(item.Attributes["gwserialnum"].Value);
					string val = item.Attributes["status"].Value;
					_oemstatuslist.Add(val);
					_sensorlist.Add(sensor);
					_gwseriallist.Add(gwserial);
				}

			}
			catch (Exception )
			{
			}
		}

		public int NumberOfOEMSensors()
		{
			return _oemstatuslist.Count;
		}
		public bool AllOEMPointsPassed()
		{
			// An empty status list counts as not passed.
			if (_oemstatuslist.Count > 0)
			{
				for (int i=0;i<_oemstatuslist.Count;i++)
				{
					if (((string)_oemstatuslist[i]).ToLower().CompareTo("ok") != 0)
						return false;
				}
				return true;
			}
			return false;
		}

		/// <summary>
		/// Lists each failing sensor as " Sensor 12 (345) ", with commas between entries, and
		/// returns an empty string when none fail.
		/// </summary>
		public string OEMPointsFail()
		{
			if (_oemstatuslist.Count > 0)
			{
				string msg = "";
				for (int i=0;i<_oemstatuslist.Count;i++)
				{
					if (((string)_oemstatuslist[i]).ToLower().CompareTo("ok") != 0)
					{
						string x = ((int)_sensorlist[i]).ToString();
						string s = ((long)_gwseriallist[i]).ToString();
						if (msg.Length > 0)
							msg+=",";
						msg+=" Sensor ";
						msg+=x;
						msg+=" (";
						msg+=s;
						msg+=") ";
					}
				}
				return msg;
			}
			return "";
		}

	}
}
