/*
 * Holds named experiment values in insertion order, with each value's type tag, optional unit and
 * optional decimal count kept in parallel hashtables under the same name. The Add overloads,
 * AddWarning and ConvertAndAdd fill these tables. The typed getters read a value back and return a
 * sentinel instead of throwing. XMLData and FormattedData render one entry for XML, plain text or
 * CSV, and Keys gives callers the ordered list they walk to render every entry.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using com.PrineRex.Utilities;

namespace com.PrineRex.Analysis
{
	public class ExpDataStore
	{
		public enum WarningLabels
		{
			Error,
			Warning,
			Fatal
		}

		public ExpDataStore()
		{
		}

		/// <summary>
		/// Insertion order lives only here; the hashtables are unordered and are looked up by the
		/// same name.
		/// </summary>
		private StringCollection _keys = new StringCollection();
		private Hashtable _values = new Hashtable();
		private Hashtable _units = new Hashtable();
		private Hashtable _types = new Hashtable();
		private Hashtable _decimals = new Hashtable();

		/// <summary>
		/// One counter is shared by all warning labels, so numbering runs across them: Warning#1,
		/// Error#2, Fatal#3.
		/// </summary>
		private int _warning = 1;

		public void Add(string name, double d, string unit, int dec)
		{
			// Names must be unique: a repeated name makes Hashtable.Add below throw
			// ArgumentException, and by then the name is already in _keys.
			_keys.Add(name);
			_values.Add(name,d);
			_units.Add(name,unit);
			_types.Add(name,"double");
			_decimals.Add(name,dec);
		}

		public void Add(string name, int i, string unit)
		{
			_keys.Add(name);
			_values.Add(name,i);
			_units.Add(name,unit);
			_types.Add(name,"int");
		}
        
		public void Add(string name, double d, int dec)
		{
			_keys.Add(name);
			_values.Add(name,d);
			_types.Add(name,"double");
			_decimals.Add(name,dec);
		}

		public void Add(string name, int i)
		{
			_keys.Add(name);
			_values.Add(name,i);
			_types.Add(name,"int");
		}

		public void Add(string name, string s)
		{
			_keys.Add(name);
			_values.Add(name,s);
			_types.Add(name,"string");
		}

		public void AddWarning(WarningLabels wl, string s)
		{
			string type = "Unknown";
			// This starting text survives only for a value outside the three enum members, such as
			// a cast integer.
			if (wl == WarningLabels.Error)
				type = "Error";
			if (wl == WarningLabels.Fatal)
				type = "Fatal";
			if (wl == WarningLabels.Warning)
				type = "Warning";
			// The key joins label and counter, e.g. Fatal with counter 3 gives Fatal#3, so
			// repeated labels still get distinct keys.
			type += "#" + _warning.ToString();
			_keys.Add(type);
			_values.Add(type,s);
			_types.Add(type,"string");
			_warning++;
		}

		public void ConvertAndAdd(string name, string s, string type, string unit, int dec)
		{
			// Type matching ignores case, so Double or INT also select the numeric branches.
			if (type.ToLower().CompareTo("double") == 0)
			{
				// Empty input stores the sentinel double.MinValue, the same value GetDouble
				// returns on failure.
				double d = double.MinValue;
				if (s.Length > 0)
				{
					d = Parser.AutoSenseDouble(s);
				}
				Add(name, d, unit, dec);
				return;
			}

			if (type.ToLower().CompareTo("int") == 0)
			{
				int i = int.MinValue;
				if (s.Length > 0)
				{
					// int.Parse throws on text that is not an integer; the exception leaves this
					// method before anything is stored.
					i = int.Parse(s);
				}
				Add(name, i, unit);
				return;
			}

			// Any other type keeps the raw text with the given type tag and no decimal count;
			// XMLData and FormattedData only format double, int and string, so other tags render
			// as error.
			_keys.Add(name);
			_values.Add(name,s);
			_units.Add(name,unit);
			_types.Add(name,type);
		}

		public string GetString(string name, ref StringCollection errors)
		{
			try
			{
				// Only this getter reports a missing name into errors, and it returns an empty
				// string for that name.
				if (! _values.ContainsKey(name))
				{
					errors.Add("Missing required parameter ["+name+"]");
					return "";
				}
				// A non-string value makes this cast throw; that case and a type tag other than
				// string both end in null.
				string x = (string) _values[name];
				if (((string) _types[name]).ToLower().CompareTo("string") == 0)
				{
					return x;
				}
			}
			catch
			{
			}
			return null;
		}

		public int GetInt(string name, ref StringCollection errors)
		{
			try
			{
				// A missing name unboxes null and throws; that, a non-int value or a non-int tag
				// all give int.MinValue, which is also what ConvertAndAdd stores for empty input.
				int x = (int) _values[name];
				if (((string) _types[name]).ToLower().CompareTo("int") == 0)
				{
					return x;
				}
			}
			catch
			{
			}
			return int.MinValue;
		}

		public double GetDouble(string name, ref StringCollection errors)
		{
			try
			{
				// Same scheme as GetInt, with double.MinValue returned for a missing, mistyped or
				// non-double entry.
				double x = (double) _values[name];
				if (((string) _types[name]).ToLower().CompareTo("double") == 0)
				{
					return x;
				}
			}
			catch(Exception)
			{
			}
			return double.MinValue;
		}

		public string GetUnit(string name)
		{
			try
			{
				// An empty string means no unit was stored for the name.
				if (_units.ContainsKey(name))
					return (string) _units[name];
				return "";
			}
			catch
			{
			}
			return null;
		}

		public StringCollection Keys
		{
			get {return _keys;}
		}

		/// <summary>
		/// The name, type, unit and value are escaped for XML before they go into the output.
		/// Any failure leaves the value as "error".
		/// </summary>
		public string XMLData(string name)
		{
			string unit = "";
			string d_str = "error";
			string type = "error";

			try
			{
				if (_units.ContainsKey(name))
					unit = (string) _units[name];

				// A missing name leaves type null, so ToLower below throws and the catch keeps
				// d_str as error.
				object o = _values[name];
				type = (string) _types[name];
				int dec = -1;

				if (_decimals.ContainsKey(name))
					dec = (int) _decimals[name];

				if (type.ToLower().CompareTo("double") == 0)
				{
					double d = (double) o;
					// A non-negative decimal count selects the N format, so dec 2 turns 1234.5
					// into 1,234.50 where the culture groups with commas; a negative count uses
					// plain ToString.
					if (dec >= 0)
					{
						d_str = d.ToString("N"+dec.ToString());
					}
					else
					{
						d_str = d.ToString();
					}
				}

				if (type.ToLower().CompareTo("int") == 0)
				{
					d_str = ((int) o).ToString();
				}

				if (type.ToLower().CompareTo("string") == 0)
				{
					d_str = (string) o;
				}
			}
			catch
			{
			}

			// All four parts go through SecurityElement.Escape, so characters such as < and & in a
			// name or value become entities.
			string xmldata = "<data name=\"" + System.Security.SecurityElement.Escape(name) +
				"\" type=\"" + System.Security.SecurityElement.Escape(type) +
				"\" unit=\"" + System.Security.SecurityElement.Escape(unit) +
				"\">";

			xmldata += System.Security.SecurityElement.Escape(d_str);

			xmldata += "</data>";

			return xmldata;
		}

		public string FormattedData(string name, bool forcsv)
		{
			string unit = "";
			string d_str = "error";		

			try
			{
				if (_units.ContainsKey(name))
					unit = (string) _units[name];

				object o = _values[name];
				string type = (string) _types[name];
				int dec = -1;

				if (_decimals.ContainsKey(name))
					dec = (int) _decimals[name];

				if (type.ToLower().CompareTo("double") == 0)
				{
					double d = (double) o;
					if (dec >= 0)
					{
						d_str = d.ToString("N"+dec.ToString());
					}
					else
					{
						d_str = d.ToString();
					}
				}

				if (type.ToLower().CompareTo("int") == 0)
				{
					d_str = ((int) o).ToString();
				}

				if (type.ToLower().CompareTo("string") == 0)
				{
					d_str = (string) o;
				}
			}
			catch
			{
			}

			string formatted = "";

			if (forcsv)
			{
				// CSV mode strips every comma from value and unit so they cannot split the row,
				// e.g. 1,234.50 becomes 1234.50, then quotes the unit to give 1234.50,"L/min".
				while (d_str.IndexOf(',') >= 0)
					d_str = d_str.Remove(d_str.IndexOf(','),1);
				while (unit.IndexOf(',') >= 0)
					unit = unit.Remove(unit.IndexOf(','),1);

				formatted = d_str + ",\"" + unit + "\"";
			}
			else
			{
				// Text mode gives name=value unit, e.g. Flow=3.5 L/min.
				formatted = name + "=" + d_str + " " + unit;
			}
			return formatted;
		}
	}
}
