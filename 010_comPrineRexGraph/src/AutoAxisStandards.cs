/*
 * Keeps a named set of alarm standards as seven parallel lists: name, alias, description, color
 * name, min, max and value type. A set is loaded from or saved to an XML file in the axes folder,
 * and its entries are drawn onto a ChartFX chart's Y axis. Entries are tied together only by their
 * shared list index, which Add, the path constructor and Save all keep in step. AutoAddToChart
 * maps a sensor axis name to a parameter key through the built-in alias table and visits every
 * entry with that name through FindMatch. It shifts limits by an outdoor-air reading where the
 * value type asks for it, then adds a single line or a labelled band. Static helpers keep the
 * default standard name in the registry, list standard files and create the default ventilation
 * standard.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Xml;
using SoftwareFX.ChartFX.Wrapper;
using Registry = com.PrineRex.Utilities.RegistryRelated;

namespace com.PrineRex.Graph
{
	public class AutoAxisStandards
	{
        /// <summary>
        /// Scans entries from startat onward for the first name equal to name ignoring case, then
        /// fills the outs from that index. Color and value type are found by their stored strings
        /// in GetAlarmColors and GetValueTypes. It returns false when startat is past the end or
        /// nothing matches. It also returns false when any step throws, for example when a color
        /// string is not a key and unboxing the null lookup fails. On false the outs keep the
        /// defaults below.
        /// </summary>
        protected bool FindMatch(int startat, String name, out string desc, out Color color, out Double min, out Double max, out ValueType value)
        {
            // double.MinValue is the "no limit" marker for both min and max, the same value Save
            // and AutoAddToChart test for.
            desc = "";
            color = Color.Red;
            min = double.MinValue;
            max = double.MinValue;
            value = ValueType.Measured;

            try
            {
                if (startat >= _names.Count) return false;
                for (int i = startat; i < _names.Count; i++)
                {
                    String available = (String)_names[i];
                    if (name.ToLower().CompareTo(available.ToLower()) == 0)
                    {
                        desc = (String)_desc[i];
                        String col = (String)_color[i];
                        color = (Color)GetAlarmColors()[col];
                        min = (Double)_mins[i];
                        max = (Double)_maxs[i];
                        String val = (String)_valuetypes[i];
                        value = (ValueType)GetValueTypes()[val];
                        return true;
                    }							
                }
            }
            catch(Exception) {}

            return false;
        }

        /// <summary>
        /// Appends one entry to all seven lists at once so a single index describes it; call order
        /// sets the order Save writes and AutoAddToChart draws in. For FindMatch to accept the
        /// entry, color must be a key of GetAlarmColors and vt a key of GetValueTypes.
        /// </summary>
        public void  Add(String name, string alias, string desc, string color, Double min, Double max, string vt)
        {
            _names.Add(name);
            _aliases.Add(alias);
            _desc.Add(desc);
            _maxs.Add(max);
            _mins.Add(min);
            _color.Add(color);
            _valuetypes.Add(vt);
        }
        
        public Double[] Minimums
        {
            // Copies the boxed doubles into a new array in entry order; the other accessors below
            // do the same for their lists.
            get { int c = _mins.Count;  Double [] d = new Double[c];for (int i = 0; i < c; i++) d[i] = (Double)_mins[i];return d;  }
        }
        public Double[] Maximums
        {
            get { int c = _maxs.Count; Double[] d = new Double[c]; for (int i = 0; i < c; i++) d[i] = (Double)_maxs[i]; return d; }
        }
        public String[] Names
        {
            get { int c = _names.Count; String[] d = new String[c]; for (int i = 0; i < c; i++) d[i] = (String)_names[i]; return d; }
        }
        public String[] Descriptions
        {
            get { int c = _desc.Count; String[] d = new String[c]; for (int i = 0; i < c; i++) d[i] = (String)_desc[i]; return d; }
        }
        public String[] Colors
        {
            get { int c = _color.Count; String[] d = new String[c]; for (int i = 0; i < c; i++) d[i] = (String)_color[i]; return d; }
        }
        public string [] Aliases
        {
            get { int c = _aliases.Count; String[] d = new String[c]; for (int i = 0; i < c; i++) d[i] = (String)_aliases[i]; return d; }
        }
        public string[] ValueTypes
        {
            get { int c = _valuetypes.Count; String[] d = new String[c]; for (int i = 0; i < c; i++) d[i] = (String)_valuetypes[i]; return d; }
        }
        
        /// <summary>
        /// Reads the standard name from the registry item "DefaultAlarmStandard". When it is empty
        /// and the flag is set, the first file GetStandards returns is used instead; that is a path
        /// from Directory.GetFiles, not a bare name. Any exception, including GetStandards
        /// returning null, gives an empty string, and null is never returned.
        /// </summary>
        public static string GetDefaultStandard(bool returndefaultifnotsetset)
        {
            string s = (String)Registry.GetRENTALIXRegistryItem("DefaultAlarmStandard", "");
            try
            {
                if (s.Length <= 0)
                {
                    if (returndefaultifnotsetset)  // fall back to the first available standard
                    {
                        String[] fs = GetStandards();
                        if (fs.Length > 0)
                            s = fs[0];
                    }
                }
            }
            catch
            {
                s = "";
            }
            if (s == null) s = "";
            return s;
        }
        public static void SetDefaultStandard(string stndname)
        {
            // Stores the name under the same registry item GetDefaultStandard reads.
            Registry.WriteRENTALIXRegistryItem("DefaultAlarmStandard", stndname);
        }
        
        /// <summary>
        /// Parallel lists indexed by entry; every writer adds to all seven together so their counts
        /// stay equal. Mins and maxs hold boxed doubles, the rest hold strings.
        /// </summary>
        private ArrayList _mins = new ArrayList();
        private ArrayList _maxs = new ArrayList();
        private ArrayList _names = new ArrayList();
        private ArrayList _aliases = new ArrayList();
        private ArrayList _desc = new ArrayList();
        private ArrayList _color = new ArrayList();
        private ArrayList _valuetypes = new ArrayList();

		/// <summary>
		/// Empty set, filled through Add as CreateDefaultStandards does.
		/// </summary>
		public AutoAxisStandards()
		{
		}
        /// <summary>
        /// Reads a file in the layout Save writes: each child of the root element becomes one
        /// entry, taken from the attributes name, desc, color and value and the child elements
        /// ALIAS, MIN and MAX. The alias is lower-cased here, while Add keeps its case. A missing
        /// attribute or ALIAS element throws before anything is added, and the outer catch then
        /// stops loading with the earlier entries kept. A missing or unreadable file leaves the set
        /// empty.
        /// </summary>
        public AutoAxisStandards(string path)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(path);
                foreach (XmlNode n in doc.DocumentElement)
                {
                    string name = n.Attributes["name"].Value;
                    string desc = n.Attributes["desc"].Value;
                    string color = n.Attributes["color"].Value;
                    string value = n.Attributes["value"].Value;
                    string alias = n["ALIAS"].InnerText.ToLower();
                    double min = double.MinValue;
                    double max = double.MinValue;
                    // A missing or unparsable MIN stays double.MinValue, meaning no lower limit;
                    // MAX below is handled the same way. Parsing uses the current culture, as does
                    // Save's ToString.
                    try
                    {
                        min = double.Parse(n["MIN"].InnerText);
                    }
                    catch
                    {
                    }
                    try
                    {
                        max = double.Parse(n["MAX"].InnerText);
                    }
                    catch {}
                    this._desc.Add(desc);
                    this._mins.Add(min);
                    this._maxs.Add(max);
                    this._names.Add(name);
                    this._aliases.Add(alias);
                    this._color.Add(color);
                    this._valuetypes.Add(value);
                }
            }
            catch(Exception) {}
        }
        /// <summary>
        /// Returns every alarms_*.xml path in RootPath, the naming CreatePath produces, or null if
        /// the folder cannot be listed.
        /// </summary>
        public static String[] GetStandards()
        {
            try
            {
                String[] dirs = System.IO.Directory.GetFiles(RootPath, "alarms_*.xml");
                return dirs;         
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Starts from an Axes folder under the user's documents folder and lets the registry item
        /// "Directory:Axes" replace it. A trailing backslash is added when absent so file names can
        /// be appended directly, as CreatePath does.
        /// </summary>
        public static String RootPath
        {
            get
            {
                String d = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                d += "\\PrineRex\\Advanced Report Generator\\Axes\\";
                d = (String)Registry.GetRENTALIXRegistryItem("Directory:Axes", d);
                if (!d.EndsWith("\\"))
                    d += "\\";
                return d;
            }
        }
        /// <summary>
        /// Maps each canonical parameter name to a semicolon-separated list of alias spellings. A
        /// new Hashtable is built on every call, and enumerating it follows hash order, not the
        /// order listed here.
        /// </summary>
        public static Hashtable GetParameters()
        {
            return new Hashtable()
            {
                {"Temperature Fahrenheit", "Temperature F;Temperature °F;Temp F;Temp °F"},
                {"Temperature Celsius", "Temperature C;Temperature °C;Temp C;Temp °C"},
                {"Humidity","Relative Humidity %RH;RH %RH;Humidity %RH"},
                {"DewPoint Fahrenheit", "Dew Point F;Dew Point °F;Dew F;Dew °F"},
                {"DewPoint Celsius","Dew Point C;Dew Point °C;Dew C;Dew °C"},
                {"Carbon Dioxide ppm","CO2 ppm;Carbon Dioxide ppm"},
                {"Carbon Monoxide ppm", "Carbon Monoxide ppm;CO ppm"},
                {"Ozone ppm","Ozone ppm;O3 ppm"},
                {"TVOC ppm", "TVOC ppm;TVOC-ppm;TVOC-ppm range"},
                {"TVOC ppb","TVOC ppb;TVOC-ppb;TVOC-ppb range"},
                {"TVOC µg/m3","TVOC ug/m3;TVOC µg/m3"},
                {"Hydrogen Chloride ppm","HCl ppm;Hydrogen Chloride ppm"},
                {"Hydrogen Sulfide ppm","Hydrogen Sulfide ppm;H2S ppm"},
                {"Nitric Oxide ppm","Nitric Oxide ppm;NO ppm"},
                {"Ammonia ppm","Ammonia ppm;NH3 ppm"},
                {"Phosphine ppm","Phosphine ppm;PH3 ppm"},
                {"Silane ppm","Silane ppm"},
                {"Arsine ppm","Arsine ppm"},
                {"Hydrogen Flouride ppm","Hydrogen Flouride ppm;HF ppm"},
                {"Sulfur Dioxide ppm","SO2 ppm;Sulfur Dioxide ppm"},
                {"Particulates mg/m3","Particulate;Concentration mg/m3;Conc mg/m3"},
                {"Particulates µg/m3", "Particulate;Concentration µg/m3;Conc µg/m3"},
                {"Formaldehyde ppm", "Formaldehyde ppm;HCHO ppm"},
                {"Formaldehyde ppb", "Formaldehyde ppb;HCHO ppb"},
                {"Formaldehyde µg/m3", "Formaldehyde µg/m3"},
                {"PM 10.0 µg/m3","PM10.0 µg/m3;PM 10.0 µg/m3;PM 10 µg/m3"},
                {"PM 2.5 µg/m3", "PM2.5 µg/m3;PM 2.5 µg/m3"},
                {"Nitrogen Dioxide ppm","Nitrogen Dioxide ppm;NO2 ppm"},
                {"Oxygen %","Oxygen %;O2 %"},
                {"Chlorine ppm","Chlorine ppm;Cl2 ppm"},
                {"Hydrogen ppm","Hydrogen ppm;H2 ppm"},
                {"Hydrogen Cyanide ppm","Hydrogen Cyanide ppm;HCN ppm"},
                {"Ethylene Oxide ppm","Ethylene Oxide ppm;ETO ppm"}
            };
        }
        /// <summary>
        /// Returns the parameter keys plus each extra that does not contain "DATE" in any case and
        /// is not already present (a case-sensitive check), sorted with the default string
        /// comparer. Example: extras "Date/Time", "Humidity", "Wind" add only "Wind". A null list
        /// gives just the keys.
        /// </summary>
        public static String[] GetAlphabetizedParameters(ArrayList extras)
        {
            ArrayList tosort = new ArrayList();
            IDictionaryEnumerator en = GetParameters().GetEnumerator();
            while (en.MoveNext())
            {
                tosort.Add(en.Key.ToString());
            }
            if (extras != null)
            {
                foreach (String s in extras)
                {
                    string uc = s.ToUpper();
                    if ((!uc.Contains("DATE")) && (!tosort.Contains(s)))
                        tosort.Add(s);
                }
            }
            String [] ret = new String[tosort.Count];
            for(int i = 0;i < tosort.Count;i++)
                ret[i] = (String)tosort[i];
            Array.Sort(ret);
            return ret;
        }
        public static String LookupAlias(string name)
        {
            // Exact, case-sensitive key lookup; an unknown key gives an empty string rather than
            // null.
            string ret = (String)GetParameters()[name];
            if (ret == null)
                ret = "";
            return ret;
        }
        /// <summary>
        /// Reverse lookup by substring. The alias and each alias list are lower-cased and stripped
        /// of whitespace and symbol characters such as °, while punctuation like % and ; is kept.
        /// Example: "Temp °F" becomes "tempf", which occurs in
        /// "temperaturef;temperaturef;tempf;tempf", so "Temperature Fahrenheit" is returned. The
        /// first key in hash order whose list contains the text wins, and an empty input matches
        /// the first key enumerated. The method returns an empty string when nothing matches.
        /// </summary>
        public static string FindKeyByAlias(string alias)
        {
            string alowered = alias.ToLower();
            string cleanA = "";
            foreach(char c in alowered)
                if (!Char.IsWhiteSpace(c) && !Char.IsSymbol(c))
                    cleanA += c;
            
            IDictionaryEnumerator en = GetParameters().GetEnumerator();
            while (en.MoveNext())
            {
                String b = ((String)en.Value).ToLower();
                string cleanB = "";
                foreach(char c in b)
                    if (!Char.IsWhiteSpace(c) && !Char.IsSymbol(c))
                        cleanB += c;

                if (cleanB.IndexOf(cleanA) >= 0)
                {
                    return (string)en.Key;
                }
            }
            return "";
        }
        /// <summary>
        /// Maps the color names stored in standard files to drawing colors. Keys are lower-case and
        /// matched exactly by FindMatch, and some names share a color, as "red" and "tomato" do.
        /// </summary>
        public static Hashtable GetAlarmColors()
        {
            Hashtable h = new Hashtable() 
            {
                {"red", Color.Tomato},
                {"green", Color.PaleGreen},
                {"cadet blue", Color.CadetBlue},
                {"coral", Color.Coral},
                {"blue", Color.LightBlue},
                {"gray",Color.LightGray},
                {"yellow",Color.LightYellow},
                {"orange",Color.Orange},
                {"cyan",Color.LightCyan},
                {"dk gray",Color.DarkGray},
                {"tan",Color.Tan},
                {"purple",Color.MediumPurple},
                {"brown",Color.Brown},
                {"khaki",Color.Khaki},
                {"gold",Color.Gold},
                {"salmon",Color.Salmon},
                {"orange red",Color.OrangeRed},
                {"plum",Color.Plum},
                {"steel blue",Color.LightSteelBlue},
                {"sea green",Color.LightSeaGreen},
                {"pink",Color.Pink},
                {"azure",Color.Azure},
                {"alice blue",Color.AliceBlue},
                {"pale green",Color.PaleGreen},
                {"moccasin",Color.Moccasin},
                {"powder blue",Color.PowderBlue},
                {"light coral",Color.LightCoral},
                {"tomato",Color.Tomato},
                {"light salmon",Color.LightSalmon},
                {"light yellow", Color.LightYellow}
            };
            return h;
        }
        /// <summary>
        /// Says how an entry's limits are read: as absolute values, as offsets above the
        /// outdoor-air reading, or as a percentage of it.
        /// </summary>
        public enum ValueType
        {
            Measured = 0,
            AboveOA = 1,
            PercentOA = 2
        };
        /// <summary>
        /// Maps the strings stored in the "value" attribute to ValueType; keys are case-sensitive.
        /// </summary>
        public static Hashtable GetValueTypes()
        {
            Hashtable h = new Hashtable()
            {
                {"Measured", ValueType.Measured},
                {"Above Outdoor Air", ValueType.AboveOA},
                {"% Outdoor Air", ValueType.PercentOA}
            };
            return h;
        }

        /// <summary>
        /// Name of the set CreateDefaultStandards builds, also used in its file name.
        /// </summary>
        public const string DEFAULTSTANDARDS_VentilationAlarmLines = "Ventilation Alarm Lines";

        /// <summary>
        /// Example: "Ventilation Alarm Lines" gives RootPath + "alarms_Ventilation Alarm
        /// Lines.xml", a name GetStandards lists.
        /// </summary>
        public static string CreatePath(string name)
        {
            try
            {
                return RootPath + "alarms_" + name + ".xml";
            }
            catch
            {
                return null;
            }
        }
		/// <summary>
		/// Writes a SET root carrying the set name, with one PARAMETER element per entry in list
		/// order. The RootPath folder is created first even when path points elsewhere. Every
		/// failure is swallowed, so the caller gets no sign that the file was not written.
		/// </summary>
		public void Save(string name, string path)
        {
            try
            {
                try
                {
                    Directory.CreateDirectory(RootPath);
                }
                catch
                {
                }
                
                XmlDocument dd = new XmlDocument();
                XmlNode node = dd.CreateElement("SET");
                dd.AppendChild(node);
                XmlAttribute a = dd.CreateAttribute("name");
                a.Value = name;
                dd.DocumentElement.Attributes.Append(a);

                for (int index = 0; index < _names.Count; index++)
                {
                    XmlElement s = dd.CreateElement("PARAMETER");
                    a = dd.CreateAttribute("name");
                    a.Value = (string)_names[index];
                    s.Attributes.Append(a);
                    a = dd.CreateAttribute("desc");
                    a.Value = (string)_desc[index];
                    s.Attributes.Append(a);
                    a = dd.CreateAttribute("color");
                    a.Value = (string)_color[index];
                    s.Attributes.Append(a);
                    a = dd.CreateAttribute("value");
                    a.Value = (string)_valuetypes[index];
                    s.Attributes.Append(a);

                    XmlElement d = dd.CreateElement("ALIAS");
                    d.InnerText = (string)_aliases[index];
                    s.AppendChild(d);

                    double min = (Double)_mins[index];
                    // MIN and MAX elements are left out for the no-limit marker, and the loader
                    // then restores double.MinValue for them.
                    if (min != double.MinValue)
                    {
                        d = dd.CreateElement("MIN");
                        d.InnerText = (min.ToString());
                        s.AppendChild(d);
                    }
                    double max = (Double)_maxs[index];
                    if (max != double.MinValue)
                    {
                        d = dd.CreateElement("MAX");
                        d.InnerText = (max.ToString());
                        s.AppendChild(d);
                    }
                    dd.DocumentElement.AppendChild(s);
                }
                dd.Save(path);
            }
            catch (Exception) {}
		}
		/// <summary>
		/// Gets the outdoor-air reading for the given sensor from the site data at datapath, then
		/// delegates to the overload below.
		/// </summary>
		public bool AutoAddToChart(int primarysensornum, string primaryaxisname, string datapath, int series, ref Chart chart, ref int constantlinecount, ref int striplinecount, out string OAMessage)
		{
            OAMessage = "";
			double outdoorairdata = -1;
            FileLocation.Site.GetOutdoorAirForParameter(datapath, primarysensornum, out outdoorairdata);
            return AutoAddToChart(primaryaxisname, series, outdoorairdata, ref chart, ref constantlinecount, ref striplinecount, out OAMessage);
		}
        /// <summary>
        /// Adds one line or band per entry matching the axis name. constantlinecount and
        /// striplinecount are the next free indexes in chart.ConstantLines and chart.Stripes and
        /// are advanced for each item added, so calls for several series share them. The method
        /// returns true if any entry matched, even when every match was skipped for lack of
        /// outdoor-air data.
        /// </summary>
        public bool AutoAddToChart(String primax, int series, double outdoorairdata, ref Chart chart, ref int constantlinecount, ref int striplinecount, out string OAMessage)
		{
            OAMessage = "";
            bool oaused = false;

			// If no alias matches the normalized name, that name itself is used as the key, so
			// entries may be named after sensor names directly.
			string upraw = Shared.Sensors.Sensors.NormalizeSensorName(primax);
			string mainkey = FindKeyByAlias(upraw);
			if (mainkey == "")
				mainkey = upraw;

			string desc;
			double min;
			double max;
			double value = 0;
			Color color;
            ValueType valuetype;
                        
			bool exclusive = true;
            bool found = false;
			int startat = 0;
			// Each pass takes the next entry named mainkey at or after startat. The inner loop
			// moves startat onto that entry and then one past it, so the next FindMatch resumes
			// after it and each matching entry is drawn once, in list order.
			while (FindMatch(startat, mainkey, out desc, out color, out min, out max, out valuetype))
			{
                while (mainkey.ToLower().CompareTo(((String)_names[startat]).ToLower()) != 0)
                    startat++;
                startat++;
                found = true;
                bool dontdoit = false;
                // Limits are offsets above outdoor air: with a reading of 400, the default max 700
                // becomes 1100 and max 0 becomes 400. A negative reading means none is available,
                // so the entry is skipped, and no-limit markers are left unchanged.
                if (valuetype == ValueType.AboveOA)
                {
                    if (outdoorairdata >= 0)
                    {
                        if (min != double.MinValue)
                            min += outdoorairdata;
                        if (max != double.MinValue)
                            max += outdoorairdata;
                        oaused = true;
                    }
                    else
                        dontdoit = true;
                }
                // Limits are percentages of outdoor air: max 150 with a reading of 400 becomes
                // 600.
                if (valuetype == ValueType.PercentOA)
                {
                    if (outdoorairdata >= 0)
                    {
                        if (min != double.MinValue)
                            min = (min / 100) * outdoorairdata;
                        if (max != double.MinValue)
                            max = (max / 100) * outdoorairdata;
                        oaused = true;
                    }
                    else
                        dontdoit = true;
                }
				// Two set limits make a band. Otherwise a single line is drawn at the larger
				// value, which is the set limit because the unset one is double.MinValue; for
				// example, min unset and max 700 gives 700.
				if (min != double.MinValue && max != double.MinValue)
				{
					exclusive = false;
				}
				else
				{
					exclusive = true;
					value = System.Math.Max(min, max);
				}
                if (!dontdoit)
                {
                    if (exclusive)
                    {
                        ConstantLine l = chart.ConstantLines[constantlinecount++];
                        l.Value = value;
                        l.Color = color;
                        l.Axis = AxisItem.AxisY;
                        l.Text = desc;
                        l.TextColor = Color.Black;
                        // A 2-pixel line labelled with the entry's description.
                        l.Width = 2;

                        Axis a = chart.AxisY;
                        if (a != null)
                        {
                            // A line beyond the current range widens the axis 20% past it for
                            // positive values, so 1100 over a max of 1000 gives 1320. Step is then
                            // doubled until the range holds at most 20 steps, capped at 99
                            // doublings: range 0–1320 with step 10 ends at step 80.
                            if (value > a.Max)
                                a.Max = value + value * 0.2;
                            if (value < a.Min)
                                a.Min = value - value * 0.2;
                            int count = 100;
                            Double diff = a.Max - a.Min;
                            while ((diff / a.Step) > 20 && (--count) > 0)
                            {
                                a.Step *= 2;
                            }
                        }

                    }
                    else
                    {
                        // The band is tied to this series, and its label is placed on a zero-width
                        // constant line at the band's midpoint.
                        Stripe s = chart.Stripes[striplinecount++];
                        s.From = min;
                        s.To = max;
                        s.Color = color;
                        s.Axis = AxisItem.AxisY;
                        s.Series = series;

                        // Midpoint as lower limit plus half the span: limits 600 and 1000 give
                        // 800, with a span of 400.
                        double high = System.Math.Min(min, max);
                        double diff = System.Math.Abs(System.Math.Max(min, max) - System.Math.Min(min, max));
                        high += diff * 0.5;

                        ConstantLine l = chart.ConstantLines[constantlinecount++];
                        l.Value = high;
                        l.Color = color;
                        l.Axis = AxisItem.AxisY;
                        l.Text = desc;
                        l.TextColor = Color.Black;
                        l.Width = 0;
                        l.Flags = ConstantFlag.YAtValue;

                        // The axis is widened to show the whole band plus 20% of its span; for
                        // band 600–1000 and an axis max of 900, the new max is 1080. Step is not
                        // changed here.
                        Axis a = chart.AxisY;
                        if (a != null)
                        {
                            double mm = System.Math.Max(min, max);
                            double m = System.Math.Min(min, max);
                            if (mm > a.Max)
                                a.Max = mm + 0.2 * diff;
                            if (m < a.Min)
                                a.Min = m - 0.2 * diff;
                        }
                    }
                }
			}
            // The message quotes the original axis text and the reading in N2 format, so 412.5
            // appears as 412.50.
            if (oaused)
            {
                OAMessage = "* The Outdoor air level used for " + primax + " is " + outdoorairdata.ToString("N2");
            }
            return found;
		}

        #region by value strings
        /// <summary>
        /// Writes the file only when it does not exist, so an existing one is left as is. Both CO2
        /// entries are relative to outdoor air and have no min, so each draws a single line: one at
        /// the outdoor level and one 700 above it.
        /// </summary>
        public static void CreateDefaultStandards()
        {
            string name = DEFAULTSTANDARDS_VentilationAlarmLines;
            string path = CreatePath(name);
            if (!File.Exists(path))
            {
                AutoAxisStandards a = new AutoAxisStandards();
                a.Add("Carbon Dioxide ppm", "CO2 ppm;Carbon Dioxide ppm", "Measured Outside Air", "steel blue", double.MinValue, 0, "Above Outdoor Air");
                a.Add("Carbon Dioxide ppm", "CO2 ppm;Carbon Dioxide ppm", "OA + 700", "red", double.MinValue, 700, "Above Outdoor Air");
                a.Save(name, path);
            }
        }
        #endregion
	}
}
