/*
 * Turns calibration XML into plain objects and back. CalibrationDecode parses a document whose
 * root children are probes, and each probe parses its "parameters" and "calpoints" children into
 * item objects held in ArrayLists and exposed as fresh typed arrays. Adjustment history entries
 * are read per XML node into CalibrationHistoryAdjustment, collected in
 * CalibrationHistoryAdjustmentList, sorted by date with CalHistorySort, and compared to give
 * per-step offsets. MakeNode writes an adjustment back as an "adjust" element with a packed 64-bit
 * calid. OEMDecode reads per-sensor pass/fail status into three parallel lists.
 */
using System;
using System.Xml;
using System.Collections;
using com.PrineRex.Shared;
using com.PrineRex.Shared.Sensors;
using System.Windows.Forms;





namespace com.PrineRex.Utilities
{
	#region Decoding of Calibration History
	public class CalibrationCalPointItemDecode
	{
		/// <summary>
		/// Fields left at these sentinel values (-1, MinValue) mean the matching child element was
		/// absent or failed to parse.
		/// </summary>
		public int sensornum = -1;
		public CalType caltype;
		public bool calibrated = false;
		public DateTime date = DateTime.MinValue;
		public double setpoint = double.MinValue;
		public double errorpoint = double.MinValue;
		public double temperature = double.MinValue;
		public int stabtime = -1;
		public long gwserialnum = -1;		
		public int unitnum = -1;
		public int index = -1;

		public CalibrationCalPointItemDecode(XmlNode node)
		{			
			// The "mode" and "sensornum" attributes are required. A missing one throws out of the
			// constructor, and inside CalibrationDecode that clears every probe.
			string mode     = node.Attributes["mode"].Value;
			caltype         = CalibrationDecode.GetType(mode);
            sensornum       = int.Parse(node.Attributes["sensornum"].Value);
			
			foreach(XmlNode n in node.ChildNodes)
			{
				// Every child must carry a "name" attribute. This read sits outside the try, so a
				// child without one throws. Value parse failures below are swallowed per child,
				// leaving the field at its default.
				string name = n.Attributes["name"].Value;
				string _v = n.InnerText;
				try
				{
					if(name.ToLower().CompareTo("calibrated")==0)				
						calibrated = bool.Parse(_v);					
					
					if(name.ToLower().CompareTo("date")==0)				
                        date       = Parser.AutoDate(_v);
					
					if(name.ToLower().CompareTo("setpoint")==0)				
                        setpoint   = Parser.WolfCoreDouble(_v);					
					
					if(name.ToLower().CompareTo("errorpoint")==0)				
						errorpoint = Parser.WolfCoreDouble(_v);					
					
					if(name.ToLower().CompareTo("temperature")==0)				
						temperature= Parser.WolfCoreDouble(_v);						

					if(name.ToLower().CompareTo("stabtime")==0)				
						stabtime   = int.Parse(_v);						
					
					// The child named "unitcode" fills unitnum.
					if(name.ToLower().CompareTo("unitcode")==0)				
						unitnum    = int.Parse(_v);						
					
					if(name.ToLower().CompareTo("index")==0)				
						index=int.Parse(_v);					

					if(name.ToLower().CompareTo("gwserialnum")==0)				
                        gwserialnum=long.Parse(_v);				
				}
				catch
				{
				}	
			}
		}
	}

    public class CalHistorySort : System.Collections.IComparer
    {

        public CalHistorySort()
        {

        }
        /// <summary>
        /// Orders adjustments by date, earliest first. Any object that is not a
        /// CalibrationHistoryAdjustment throws InvalidCastException during the sort.
        /// </summary>
        int System.Collections.IComparer.Compare(object x, object y)
        {
            CalibrationHistoryAdjustment X = (CalibrationHistoryAdjustment)x;
            CalibrationHistoryAdjustment Y = (CalibrationHistoryAdjustment)y;

            if (X.date < Y.date)
                return -1;
            else if (X.date == Y.date)
                return 0;
            else if (X.date > Y.date)
                return 1;
            return 0;
        }
    }


	public class CalibrationParameterItemDecode
	{		
		/// <summary>
		/// Used only to turn sensornum into a display name. Each instance builds its own lookup.
		/// </summary>
		private Sensors _sensors = new Sensors();

		public CalibrationParameterItemDecode()
		{

		}

		public CalibrationParameterItemDecode(XmlNode node)
		{
			// All reads share one try, so the first failure stops the rest. For example, if
			// "unitcode" fails to parse, sensornum, sensorname and lastcaldate are set, while
			// stabtime, gwserial, low and high keep their defaults (low and high stay 0).
			try
			{
				sensornum    = int.Parse(node.Attributes["sensornum"].Value);
				sensorname   = _sensors.LookupSensorName(sensornum);
                lastcaldate  = Parser.AutoDate(node.Attributes["lastcaldate"].Value);
				unitcode     = int.Parse(node.Attributes["unitcode"].Value);
				stabtime     = int.Parse(node.Attributes["stabtime"].Value);
                low          = Parser.WolfCoreDouble(node.Attributes["low"].Value);
                high         = Parser.WolfCoreDouble(node.Attributes["high"].Value);									
                // gwserialnum is optional. It is parsed only when present and non-empty, otherwise
                // gwserial stays -1.
                if((node.Attributes["gwserialnum"]!=null)&&
                   (node.Attributes["gwserialnum"].Value.Length>0))
                    gwserial = long.Parse(node.Attributes["gwserialnum"].Value);
			}
			catch
			{
			}
		}

		public int sensornum         = -1;
		public DateTime lastcaldate  = DateTime.MinValue;
		public string sensorname     = "";
		public int unitcode          = -1;
		public int stabtime          = -1;
        public double low;
        public double high;
		public long gwserial         = -1;
	}

	public class CalibrationProbeDecode
	{		
		public CalibrationProbeDecode(XmlNode node)
		{
			// These four attributes are required, and a missing one throws to the caller.
			// "probemodel" is optional and leaves probeModel at -1.
			probeid    = int.Parse(node.Attributes["probeid"].Value);
			probename  = node.Attributes["probename"].Value;
			serialnum  = node.Attributes["serialnum"].Value;
			factorycaldate = Parser.AutoDate(node.Attributes["factorycaldate"].Value);
            if(node.Attributes["probemodel"]!=null)
                probeModel = int.Parse(node.Attributes["probemodel"].Value);

			foreach(XmlNode n in node.ChildNodes)
			{
				// Child names are matched case-sensitively. Children other than "parameters" and
				// "calpoints" are ignored, and items keep document order.
				if(n.Name.CompareTo("parameters")==0)
				{
					//READ PARAMETERS
					foreach(XmlNode q in n.ChildNodes)
					{
						CalibrationParameterItemDecode p = new CalibrationParameterItemDecode(q);
						_paramitems.Add(p);
					}
				}

				if(n.Name.CompareTo("calpoints")==0)
				{
					//READ CAL POINTS
					foreach(XmlNode q in n.ChildNodes)
					{
						CalibrationCalPointItemDecode cp = new CalibrationCalPointItemDecode(q);
						_calitems.Add(cp);
					}
				}
			}
		}

		/// <summary>
		/// Each call copies the list into a new array, so changing the array does not change the
		/// probe.
		/// </summary>
		public CalibrationParameterItemDecode[] Parameters
		{
			get
			{
				CalibrationParameterItemDecode[] list = new CalibrationParameterItemDecode[_paramitems.Count];
				for(int i=0;i<_paramitems.Count;i++)
					list[i] = (CalibrationParameterItemDecode)_paramitems[i];
				return(list);
			}
		}

		public CalibrationCalPointItemDecode[] CalItems
		{
			get
			{
				CalibrationCalPointItemDecode[] list = new CalibrationCalPointItemDecode[_calitems.Count];
				for(int i=0;i<_calitems.Count;i++)
					list[i] = (CalibrationCalPointItemDecode)_calitems[i];
				return(list);
			}
		}

		public int probeid                      = -1;
		public string probename                 = "";
		public string serialnum                 = "";
		public DateTime factorycaldate          = DateTime.MinValue;
        public int probeModel = -1;

		private ArrayList _paramitems = new ArrayList();
		private ArrayList _calitems   = new ArrayList();
	}

	
	public class CalibrationParameterDecode
	{		
		public CalibrationParameterDecode(XmlNode parameternode)
		{
			// Every child node becomes an item with no name check. Parse errors inside an item are
			// swallowed there, so this loop does not stop on bad attributes.
			foreach(XmlNode n in parameternode.ChildNodes)
			{
				CalibrationParameterItemDecode item = new CalibrationParameterItemDecode(n);
				_items.Add(item);
			}
		}

		public CalibrationParameterItemDecode[] Items
		{
			get
			{
				CalibrationParameterItemDecode[] list = new CalibrationParameterItemDecode[_items.Count];
				for(int i=0;i<_items.Count;i++)
					list[i] = (CalibrationParameterItemDecode)_items[i];
				return(list);
			}
		}
		private ArrayList _items = new ArrayList();
	}

	public class CalibrationDecode
	{
        /// <summary>
        /// The match ignores case and surrounding spaces, so " User " gives CalType.User.
        /// Unrecognised text gives CalType.None, and a null mode throws.
        /// </summary>
        public static CalType GetType(string mode) 
		{
            CalType type    = CalType.None;
			string _mode    = mode.ToLower().Trim();

            if(_mode.CompareTo("factory") == 0)   type = CalType.Factory;
            if(_mode.CompareTo("user") == 0)      type = CalType.User;
            if(_mode.CompareTo("nist") == 0)      type = CalType.NIST;
            if (_mode.CompareTo("callabnist") == 0) type = CalType.CalLabNIST;
            if (_mode.CompareTo("callab") == 0)   type = CalType.CalLab;

			return type;
		}

        /// <summary>
        /// The reverse of GetType. CalType.None or any other value gives an empty string, and the
        /// five named types round-trip through GetType.
        /// </summary>
        public static string GetString(CalType type)
        {
            string strType = "";

            if (type == CalType.CalLab) strType = "CalLab";
            if (type == CalType.Factory) strType = "Factory";
            if (type == CalType.User) strType = "User";
            if (type == CalType.CalLabNIST) strType = "CalLabNIST";
            if (type == CalType.NIST) strType = "NIST";
            
            return strType;
        }
		/// <summary>
		/// Every child of the root element is read as a probe. Any parse error clears the
		/// whole list, so a result is all probes or none.
		/// </summary>
		public CalibrationDecode(string data)
		{
			try
			{
				XmlDocument doc = new XmlDocument();
				doc.LoadXml(data);

				// DocumentElement is the root element, so an XML declaration or comment placed
				// before it is skipped.
				foreach(XmlNode n in doc.DocumentElement)
				{
					CalibrationProbeDecode item = new CalibrationProbeDecode(n);						
					_probes.Add(item);					
				}	
			}
			catch(Exception)
			{
				_probes.Clear();				
			}
		}

		
		public CalibrationProbeDecode[] Probes
		{
			get
			{
				CalibrationProbeDecode[] list = new CalibrationProbeDecode[_probes.Count];
				for(int i=0;i<_probes.Count;i++)
					list[i] = (CalibrationProbeDecode)_probes[i];
				return(list);
			}
		}

		/// <summary>
		/// Linear search in document order, returning the first probe with the id, or null when
		/// none matches.
		/// </summary>
		public CalibrationProbeDecode GetProbeByID(int probeid)
		{
			for(int i=0;i<_probes.Count;i++)
			{
				CalibrationProbeDecode p = (CalibrationProbeDecode)_probes[i];
				if(p.probeid == probeid)
					return p;
			}
			return null;
		}
		private ArrayList _probes                         = new ArrayList();
	}

	public class CalibrationHistory
	{		
		private ArrayList _adjustments = new ArrayList();

		public CalibrationHistory()
		{

		}

		public CalibrationHistory(XmlNode node)
		{			
			// Each child becomes an adjustment. Its constructor guards every attribute separately,
			// so a malformed entry still gets added with default fields.
			foreach(XmlNode n in node.ChildNodes)
			{
				CalibrationHistoryAdjustment cha = new CalibrationHistoryAdjustment(n);
				_adjustments.Add(cha);
			}
		}

		public CalibrationHistoryAdjustment[] Adjustments
		{
			get
			{
				CalibrationHistoryAdjustment[] list = new CalibrationHistoryAdjustment[_adjustments.Count];
				for(int i=0;i<_adjustments.Count;i++)
					list[i] = (CalibrationHistoryAdjustment)_adjustments[i];
				return(list);
			}
		}
	}

	#region CalibrationHistoryAdjustmentList
	public class CalibrationHistoryAdjustmentList
	{
		private ArrayList _items = new ArrayList();
		public CalibrationHistoryAdjustmentList() 
		{
		}

        public int Count
        {
            get
            {
                return _items.Count;
            }
        }

        public CalibrationHistoryAdjustment GetAdj(int i)
        {
            return((CalibrationHistoryAdjustment)_items[i]);
        }
       
        /// <summary>
        /// Positions used by CalculateOffset and GetAdj change after sorting, so sort before
        /// computing offsets.
        /// </summary>
        public void Sort()
        {
            _items.Sort(new CalHistorySort());

        }

        public void Add(CalibrationHistoryAdjustment adj)
        {
            _items.Add(adj);           
        }

        /// <summary>
        /// Gives the change an adjustment made relative to the nearest earlier entry at a lower
        /// position with the same index. When there is none, it returns the adjustment's own offset
        /// as relative to factory calibration. For example, with position 0 (index 1, offset 0.2),
        /// position 1 (index 2) and position 2 (index 1, offset 0.5), calling it for 2 returns 0.3
        /// "from Previous User Cal".
        /// </summary>
        public double CalculateOffset(int currentpos,out string info)
        {
            info ="<error>";
            try
            {
                CalibrationHistoryAdjustment adj = (CalibrationHistoryAdjustment)_items[currentpos];
                // Position 0 is taken as factory-relative whatever its index.
                if (currentpos == 0)
                {
                    info = "from Factory Cal";
                    return adj.offset;
                }
                int sensor = adj.index;

                CalibrationHistoryAdjustment prev = null;
                for (int i = currentpos - 1; i >= 0; i--)
                {
                    CalibrationHistoryAdjustment tadj = (CalibrationHistoryAdjustment)_items[i];
                    if (tadj.index == sensor)
                    {
                        prev = tadj;
                        break;
                    }
                }

                if (prev != null)
                {
                    info = "from Previous User Cal";
                    return adj.offset - prev.offset;

                }
                else
                {
                    info = "from Factory Cal";
                    return adj.offset;
                }
            }
            catch
            {
            }

            // Reached only when an exception was caught, such as an out-of-range position. Info
            // then stays "<error>" and the result is -1.
            return -1;
        }
	}
	#endregion

	
	#region OEMDecode
	
	public class OEMDecode
	{
        /// <summary>
        /// Three parallel lists where entry i of each belongs to the same sensor. A row is appended
        /// to all three only after all its attributes parse.
        /// </summary>
        private ArrayList _oemstatuslist = new ArrayList();
		private ArrayList _sensorlist    = new ArrayList();
		private ArrayList _gwseriallist  = new ArrayList();

		public OEMDecode(string data)
		{
			try 
			{
				XmlDocument doc = new XmlDocument();						
				doc.LoadXml(data);

				// ChildNodes[0] is the document's first node, so the data must begin with the root
				// element itself. A failed row stops the loop, but rows already read are kept.
				foreach(XmlNode n in doc.ChildNodes[0])
				{
					int sensor  = int.Parse(n.Attributes["sensorcode"].Value);
					long gw     = long.Parse(n.Attributes["gwserialnum"].Value);
					string stat = n.Attributes["status"].Value;
					_oemstatuslist.Add(stat);
					_sensorlist.Add(sensor);	
					_gwseriallist.Add(gw);
				}									
			}
			catch(Exception) 
			{				
			}
		}
		

		public int NumberOfOEMSensors()
		{
            return _oemstatuslist.Count;
		}

		/// <summary>
		/// An empty list counts as not passed. Otherwise every status must equal "ok", ignoring
		/// case.
		/// </summary>
		public bool AllOEMPointsPassed()
		{
			
            if(_oemstatuslist.Count>0)			
			{
                for(int i=0;i<_oemstatuslist.Count;i++)
				{
                    string stat = (string)_oemstatuslist[i];
					if(stat.ToLower().CompareTo("ok")!=0)
						return(false);
				}
				return(true);
			}
			return(false);
		}



	
        /// <summary>
        /// Builds a text list of failing sensors with their gateway serials. For example, failures
        /// for sensor 3 (gateway 100) and sensor 5 (gateway 200) give " Sensor 3 (100) , Sensor 5
        /// (200) ". It returns "" when nothing fails or nothing was read.
        /// </summary>
        public string OEMPointsFail()
        {
            if(_oemstatuslist.Count>0)			
            {
                string list = "";
                for (int i = 0; i < _oemstatuslist.Count; i++)
                {
                    string stat = (string)_oemstatuslist[i];
                    if (stat.ToLower().CompareTo("ok") != 0)
                    {
						string sensor = _sensorlist[i].ToString();
						string gw     = _gwseriallist[i].ToString();
                        if (list.Length > 0)
                            list += ",";
						list         += " Sensor ";
						list         += sensor;
						list         += " (";
						list         += gw;
						list         += ") ";
                    }
                }
                return(list);
            }
            return("");
        }
	}
	#endregion

	public class CalibrationHistoryAdjustment : object
	{
        /// <summary>
        /// Stays 0 when the node has no parseable "calid". MakeNode replaces it with a freshly
        /// generated value.
        /// </summary>
        public ulong calid;
        public string label;
		public DateTime date    = DateTime.MinValue;
		public double offset    = double.MinValue;
		public double setpoint  = double.MinValue;
		public int index        = int.MinValue;
		
		public CalibrationHistoryAdjustment()
		{
		}

		/// <summary>
		/// Each attribute is parsed in its own try, so one bad attribute does not lose the others.
		/// Failed fields keep their initial values.
		/// </summary>
		public CalibrationHistoryAdjustment(XmlNode node)
		{
			try
			{
				date   = Parser.AutoDate(node.Attributes["date"].Value);
			}
			catch
			{
			}
			try
			{
				offset = Parser.WolfCoreDouble(node.Attributes["offset"].Value);
			}
			catch
			{
			}
			try
			{
				setpoint= Parser.WolfCoreDouble(node.Attributes["setpoint"].Value);
			}
			catch
			{
			}
			try
			{
				index   = int.Parse(node.Attributes["index"].Value);
			}
			catch
			{
			}

            try // will be null on old calhistory files
            {
                calid = ulong.Parse(node.Attributes["calid"].Value);
            }
            catch
            {
            }

            try // will be null on old calhistory files
            {
               label = node.Attributes["label"].Value;
            }
            catch
            {
                label = null;
            }
		}

		public XmlNode MakeNode(XmlDocument doc, int probeid, int sensor)
		{
			XmlNode n = doc.CreateElement("adjust");
			
			XmlAttribute a = doc.CreateAttribute("date");
			// Written with the current culture's short date and time formats, which drop seconds.
			// Reading it back depends on Parser.AutoDate accepting that format.
			a.Value        = date.ToShortDateString()+" "+date.ToShortTimeString();
			n.Attributes.Append(a);


			a              = doc.CreateAttribute("offset");
			// offset and setpoint use the current culture's number format.
			a.Value        = offset.ToString();
			n.Attributes.Append(a);

			a              = doc.CreateAttribute("setpoint");
			a.Value        = setpoint.ToString();
			n.Attributes.Append(a);

			a              = doc.CreateAttribute("index");
			a.Value        = index.ToString();
			n.Attributes.Append(a);

            // Runs before calid is written, so the stored id comes from the arguments, the field
            // index and the current date, not from any calid read earlier.
            GenerateID(probeid, sensor, index);

			a              = doc.CreateAttribute("calid");
			a.Value        = calid.ToString();
			n.Attributes.Append(a);

            if(label!=null)
            {
                a              = doc.CreateAttribute("label");
                a.Value        = label;
                n.Attributes.Append(a);
            }

			// The element is created by doc but not inserted, so the caller must append it.
			return n;
		}

        /// <summary>
        /// Packs fields into one ulong by shift and OR: probe id from bit 60, index from bit 56,
        /// normalised sensor code from bit 40, day of year from bit 24, year minus 2000 from bit
        /// 16, and minutes since midnight in the low bits. For example, 13:30 gives 810. Each value
        /// must fit below the next field's start, such as probeid 0–15 and index 0–15, or its bits
        /// mix into neighbouring fields.
        /// </summary>
        public void GenerateID(int probeid, int sensor, int index)
        {
            ulong bits_probeid  = ((ulong)probeid   << 60);
            ulong bits_index    = ((ulong)index     << 56);
            ulong bits_sensor   = ((ulong)Sensors.NormalizeSensorCode(sensor) << 40);			
            ulong bits_date     = ((ulong)date.DayOfYear    << 24);
            ulong bits_year     = ((ulong)date.Year-2000    << 16);
            // TotalMinutes is truncated by the cast, so seconds are lost.
            ulong bits_time     = (ulong)date.TimeOfDay.TotalMinutes;

            calid = (bits_probeid | bits_index  | bits_sensor | bits_date | bits_year | bits_time);
        }

        public void DecodeID(ulong id)
        {

        }
	}

	
	public class CalParameterSort : IComparer
	{

		public CalParameterSort()
		{
		}

		/// <summary>
		/// Sorts parameter XML nodes by unitcode, then by sensornum, both ascending. For example,
		/// (unit 2, sensor 1) comes before (unit 2, sensor 4), which comes before (unit 3, sensor
		/// 0). A missing or unparseable attribute makes the pair compare equal.
		/// </summary>
		int IComparer.Compare(object x, object y)
		{
			try
			{				
				XmlNode xn = (XmlNode)x;
				XmlNode yn = (XmlNode)y;

				int xunit   = int.Parse(xn.Attributes["unitcode"].Value);
				int yunit   = int.Parse(yn.Attributes["unitcode"].Value);
				
                if (xunit < yunit)
                    return -1;
                else if (xunit > yunit)
                    return 1;

				int xsensor = int.Parse(xn.Attributes["sensornum"].Value);
				int ysensor = int.Parse(yn.Attributes["sensornum"].Value);

                if (xsensor < ysensor)
                    return -1;
                else if (xsensor > ysensor)
                    return 1;
			}
			catch
			{
			}

			return 0;
		}
	}
	#endregion
}
