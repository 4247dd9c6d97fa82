/*
 * Maps a sensor code to the unit codes it may be shown in, and turns those codes into display
 * names through Units. It also keeps a table of environmental readings keyed by sensor and unit,
 * and offers helpers that read a whole text file and read or write an eight-byte timestamp.
 * AllowedUnitStringsForSensorCode builds on AllowedUnitsForSensorCode, so the order of codes
 * chosen there is the order of names returned.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.IO;

namespace com.PrineRex.Shared.Sensors
{
	public class AvailableUnits
	{
		/// <summary>
		/// Builds the list in stages. The CO2 and temperature checks run first on the raw code.
		/// Only if neither matched does the switch on the normalized code run, and only if that
		/// also added nothing are the remaining category checks tried. An empty list or any
		/// exception yields null, never an empty array.
		/// </summary>
		public static int[] AllowedUnitsForSensorCode(int sensor)
		{
			ArrayList al = new ArrayList();
			int normsensor = Sensors.NormalizeSensorCode(sensor);
			// DPs is read once here and only matters in the long case group below, where unit 51
			// is added when it is 2 or more.
			int DPs = Sensors.DPsForSensor(sensor, -1);
			try
			{

				if (Sensors.IsCO2(sensor))
				{
					al.Add(4);
					al.Add(7);
					al.Add(23);
				}
				if (Sensors.IsTemperature(sensor))
				{
					al.Add(1);
					al.Add(0);
					al.Add(2);
				}
				// A code that passed the CO2 or temperature check keeps that earlier list even if
				// its normalized value also appears in a case below.
				if (al.Count == 0)
				{
					switch (normsensor)
					{
						case 5://air velocity
							al.Add(5);
							al.Add(6);
							al.Add(47);
							break;

						case 8://barometric pressure
							al.Add(10);
							break;

						case 9://barometric pressure
							al.Add(11);
							break;

						case 0://temperatures
						case 2:
						case 11:
						case 141:
						case 142:
						case 143:
						case 144:
							al.Add(1);
							al.Add(0);
							al.Add(2);
							break;

						case 1://ph
							al.Add(3);
							break;

						case 10://barometric pressure
							al.Add(14);
							al.Add(16);
							break;

						case 12: //differential pressure
						case 17:
							al.Add(13);
							al.Add(18);
							al.Add(19);
							al.Add(20);
							al.Add(21);
							break;


						case 18://SO2
							al.Add(17);
							break;

						case 25://SO2
						case 88://HCN
						case 114://SO2
							al.Add(51);
							al.Add(4);
							al.Add(7);
							al.Add(23);
							break;

						case 29:
							al.Add(51);
							al.Add(4);
							al.Add(23);
							break;

						case 26://SO2 
						case 27:
						case 28:
						case 87://SO2
							al.Add(4);
							al.Add(51);
							al.Add(17);
							al.Add(7);
							al.Add(23);
							break;
						case 135:
						case 137:
						case 138:
						case 145:
							al.Add(59);
							al.Add(55);
							al.Add(45);
							al.Add(63);
							break;

						case 136:
						case 140://barometric pressure COMBO MX104
							al.Add(55);
							al.Add(58);
							al.Add(45);
							al.Add(46);
							al.Add(61);
							al.Add(83);
							al.Add(60);
							break;

						case 6://NO2
							al.Add(23);
							al.Add(7);
							break;

						case 89:// wind Vleocity
							al.Add(5);
							al.Add(6);
							al.Add(47);
							break;

						case 13:
						case 14:
						case 15:
						case 16:
						case 19:
						case 20:
						case 21:
						case 22:
						case 23:
						case 72:
						case 73:
						case 86:
						case 90:
						case 100:
						case 101:
						case 109:
						case 110:
						case 178:
						case 179:
						case 184:
						case 188:
						case 192:
						case 193:
						case 194:
						case 196:

							// For example, a code normalizing to 13 gives 4, 17, 7, 23 when DPs is
							// 1, and 4, 17, 7, 23, 51 when DPs is 2.
							al.Add(4);
							al.Add(17);
							al.Add(7);
							al.Add(23);
							if (DPs >= 2)
							{
								al.Add(51);
							}
							break;

						case 3:
						case 189:
							al.Add(4);
							al.Add(17);
							al.Add(7);
							al.Add(23);
							al.Add(51);
							break;

						case 113:
							al.Add(4);
							al.Add(67);
							al.Add(68);
							break;

						case 106:
						case 180:
						case 205:
							al.Add(4);
							al.Add(17);
							break;

						case 171:
						case 187:
						case 191:
							al.Add(51);
							al.Add(23);
							break;

						case 116:
						case 117:
						case 118:
						case 119:
						case 120:
						case 121:
						case 122:
						case 123:
						case 124:
						case 125:
						case 126:

							al.Add(76);
							al.Add(77);
							al.Add(78);
							al.Add(79);
							al.Add(80);
							al.Add(81);
							break;

						case 173:
							al.Add(87);
							al.Add(88);
							break;

					}
					// These checks are not exclusive: a code matching several appends each list in
					// turn, without removing repeated codes.
					if (al.Count == 0)
					{
						if (Sensors.IsAirVelocity(sensor))
						{
							al.Add(5);
							al.Add(6);
							al.Add(47);
						}

						if (Sensors.IsEC(sensor))
						{
							al.Add(4);
							al.Add(17);
							al.Add(7);
							al.Add(23);
						}

						if (Sensors.IsBarometricPressure(sensor))
						{
							al.Add(55);
							al.Add(58);
							al.Add(45);
							al.Add(46);
							al.Add(61);
							al.Add(83);
							al.Add(60);
						}

						if (Sensors.IsDifferentialPressure(sensor))
						{
							al.Add(59);
							al.Add(55);
							al.Add(45);
							al.Add(63);
						}

						if (Sensors.IsParticleCount(sensor))
						{
							al.Add(76);
							al.Add(77);
							al.Add(78);
							al.Add(79);
							al.Add(80);
							al.Add(81);
						}

						if (Sensors.IsParticleMass(sensor))
						{
							al.Add(23);
							al.Add(7);
						}

						if (Sensors.IsHCHO(sensor))
						{
							al.Add(51);
							al.Add(23);
						}
					}


				}

				if (al.Count == 0)
				{
					return null;
				}

				else
				{
					// Copies the ArrayList into a typed array in insertion order, unboxing each
					// entry as an int.
					int[] allowedunits = new int[al.Count];
					for (int i = 0; i < al.Count; i++)
					{
						allowedunits[i] = (int)al[i];
					}
					return allowedunits;
				}
			}
			catch { }
			return null;
		}

		/// <summary>
		/// Returns one name per allowed code, in the same order, looked up through a new Units
		/// instance. It returns null when no units are allowed or on any exception.
		/// </summary>
		public static string[] AllowedUnitStringsForSensorCode(int sensor)
		{
			try
			{
				int[] allowedunits = AllowedUnitsForSensorCode(sensor);
				if (allowedunits == null)
				{
					return null;
				}
				if (allowedunits.Length == 0)
				{
					return null;
				}

				Units ulist = new Units();
				string[] allowedunitstrings = new string[allowedunits.Length];
				for (int i = 0; i < allowedunits.Length; i++)
				{
					allowedunitstrings[i] = ulist.LookupUnitName(allowedunits[i]);
				}
				return allowedunitstrings;
			}
			catch { }
			return null;
		}
	}

	public class GroupEnvironmentalValues
	{
		private System.Collections.Hashtable _envirovalues = new System.Collections.Hashtable();
		/// <summary>
		/// Keys are the text "sensor:unit", so sensor 0 with unit 0 is stored under "0:0".
		/// </summary>
		private string HashKey(int sensor, int unit)
		{
			return sensor.ToString() + ":" + unit.ToString();
		}

		/// <summary>
		/// Seeds the table so that a lookup of sensor 0, unit 0 finds 20.0 before any update.
		/// </summary>
		public GroupEnvironmentalValues() //constructor
		{
			//add default values
			UpdateValue(0, 0, 20.0); //temp in degC=20

		}

		/// <summary>
		/// Overwrites an existing entry or adds a new one, so each sensor and unit pair holds at
		/// most one value.
		/// </summary>
		public void UpdateValue(int sensor, int unit, double value)
		{
			string key = HashKey(sensor, unit);
			if (_envirovalues.Contains(key))
			{
				_envirovalues[key] = value;
			}
			else
			{
				_envirovalues.Add(key, value);
			}
		}

		/// <summary>
		/// Returns the stored value with valid set to true, or the caller's seedvalue with valid
		/// false when the pair was never set.
		/// </summary>
		public double GetValue(int sensor, int unit, double seedvalue, out bool valid)
		{
			double val;
			valid = false;
			string key = HashKey(sensor, unit);
			if (_envirovalues.Contains(key))
			{
				val = (double)_envirovalues[key];
				valid = true;
				return val;
			}

			return seedvalue;

		}
	}



}

namespace com.PrineRex.Shared.Location
{
	public class FileUtils
	{
		public FileUtils()
		{
		}

		/// <summary>
		/// Appends CRLF after every line read, so a non-empty result always ends with CRLF and the
		/// file's own line endings are replaced. An empty file gives the empty string; any
		/// exception, such as a missing file, gives null.
		/// </summary>
		public static string ReadTextFromFile(string name)
		{
			try
			{
				string str = "";
				using (StreamReader sr = new StreamReader(name))
				{
					string line;

					while ((line = sr.ReadLine()) != null)
					{
						str = str + line;
						str = str + "\r\n";
					}
				}
				return str;
			}
			catch (Exception)
			{
				return null;
			}
		}

		/// <summary>
		/// Reads eight bytes in order: hour, minute, second, millisecond, day, month, then two year
		/// bytes.
		/// </summary>
		public static DateTime ReadTime(BinaryReader reader, bool isXM)
		{
			var hour = reader.ReadByte();
			var min = reader.ReadByte();
			var sec = reader.ReadByte();
			var msec = reader.ReadByte();
			var day = reader.ReadByte();
			var month = reader.ReadByte();
			var yearbytes = new byte[2];
			yearbytes[0] = reader.ReadByte();
			yearbytes[1] = reader.ReadByte();
			// The year is first read big-endian: bytes 7 and 226 give 256*7+226 = 2018.
			var year = 256 * yearbytes[0] + yearbytes[1];
			// If the XM layout was not requested, or the big-endian year exceeds 3000, the two
			// bytes are reread with BitConverter. On little-endian machines this treats the first
			// byte as low, so bytes 226 and 7 give 7*256+226 = 2018.
			if (!isXM || (year < 0 || year > 3000))
			{
				year = BitConverter.ToInt16(yearbytes, 0);
				isXM = false;
			}
			// The DateTime constructor throws if any field is out of range, for example month 0.
			return new DateTime(year, month, day, hour, min, sec, msec);
		}

		/// <summary>
		/// Writes the fields in the order ReadTime expects. BinaryWriter writes the Int16 year
		/// little-endian, which matches ReadTime's non-XM path on little-endian machines.
		/// </summary>
		public static void WriteTime(BinaryWriter writer, DateTime dt)
		{
			writer.Write((byte)dt.Hour);
			writer.Write((byte)dt.Minute);
			writer.Write((byte)dt.Second);
			writer.Write((byte)dt.Millisecond);
			writer.Write((byte)dt.Day);
			writer.Write((byte)dt.Month);
			writer.Write((Int16)dt.Year);
		}
	}
}
