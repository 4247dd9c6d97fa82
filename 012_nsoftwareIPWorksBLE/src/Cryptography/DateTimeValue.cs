/*
 * Wraps a DateTime and converts it to and from text. Parsing tries the Formats list with en-US
 * conventions and falls back to replacing a trailing zone abbreviation with a numeric offset. It
 * can also shift the result by an hour for daylight saving, and any failure is reported as error
 * 202. Formatting uses the same culture and writes zone offsets without a colon.
 */
using System;

using System.Runtime.InteropServices;
using System.Globalization;

namespace nsoftware.IPWorksBLE.Cryptography{
internal sealed class DateTimeValue
{
	/// <summary>
	/// Stored as supplied; the millisecond constructor stores local time.
	/// </summary>
	private DateTime value;
	// default format for DateTime
	public static String[] Formats = {
		"ddd, d MMM yy HH:mm:ss zzz",
		"ddd, d MMM yyyy HH:mm:ss zzz",
		"d MMM yy HH:mm:ss zzz",
		"d MMM yyyy HH:mm:ss zzz",
		"MM/dd/yyyy HH:mm:ss",
		"ddd, d MMM yy HH:mm:ss zz",
		"ddd, d MMM yyyy HH:mm:ss zz",
		"ddd, d MMM yy HH:mm:ss zzz",
		"ddd, d MMM yyyy HH:mm:ss zzz",
		"ddd, d MMM yy HH:mm:ss z",
		"ddd, d MMM yyyy HH:mm:ss z",
		"ddd, dd MMM yyyy HH:mm:ss 'GMT'",
		"dddd, MMMM dd, yyyy h:mm:ss tt",
		"dddd, MMMM dd yyyy h:mm tt",
		"R",
		"s",
		"U",
		"u",
		"G",
		"g",
		"F",
		"f",
		"yyMMddHHmmssZ",
		"yyyyMMddHHmmssZ",
		"yyMMddHHmmsszzzz",
		"yyyyMMddHHmmsszzzz",
		"yyyyMMddHHmmssffff",
		"dd-MMM-yyyy HH:mm:ss",
		"yyyy'-'MM'-'dd HH':'mm':'ss",
		"MMM dd yyyy HH:mm:ss"
	};
	/// <summary>
	/// A fixed culture keeps month names, day names and AM/PM parsing independent of the machine's
	/// locale.
	/// </summary>
	private static DateTimeFormatInfo englishFormat = new CultureInfo("en-US").DateTimeFormat;
	private static DateTime zeroDate = new DateTime(0);

	/// <summary>
	/// Formats the current local time.
	/// </summary>
	public static string FormatDateString(string format)
	{
		return new DateTimeValue().FormatAs(format);
	}

	internal static DateTime ParseDate(string text)
	{
		return ParseDateAdjusted(text,true);
	}
	internal static DateTime ParseDateAdjusted(string text, bool adjustForDaylight)
	{
		return ParseDateWithFormats(text,Formats,adjustForDaylight);
	}
	/// <summary>
	/// ParseExact succeeds if any entry in formats matches the whole string, and extra whitespace
	/// is allowed.
	/// </summary>
	internal static DateTime ParseDateWithFormats(string text, string[] formats, bool adjustForDaylight)
	{
		DateTime result;
		try
		{
			try
			{
				result = DateTime.ParseExact(text, formats, englishFormat, DateTimeStyles.AllowWhiteSpaces);
			}
			catch (Exception ex)
			{
				var zones = new string[] {
							 "ACDT", "+10:30", 
							 "ACST", "+09:30", 
							 "ADT",  "-03:00", 
							 "AEDT", "+11:00", 
							 "AEST", "+10:00", 
							 "AHDT", "-09:00", 
							 "AHST", "-10:00", 
							 "AST",  "-04:00", 
							 "AT",   "-02:00", 
							 "AWDT", "+09:00", 
							 "AWST", "+08:00",
							 "BAT",  "+03:00", 
							 "BDST", "+02:00", 
							 "BET",  "-11:00", 
							 "BST",  "-03:00", 
							 "BT",   "+03:00", 
							 "BZT2", "-03:00", 
							 "CADT", "+10:30", 
							 "CAST", "+09:30", 
							 "CAT",  "-10:00", 
							 "CCT",  "+08:00", 
							 "CDT",  "-05:00", 
							 "CED",  "+02:00", 
							 "CET",  "+01:00", 
							 "CEST", "+02:00", 
							 "CST",  "-06:00", 
							 "EAST", "+10:00", 
							 "EDT",  "-04:00", 
							 "EED",  "+03:00", 
							 "EET",  "+02:00", 
							 "EEST", "+03:00", 
							 "EST",  "-05:00", 
							 "FST",  "+02:00", 
							 "FWT",  "+01:00", 
							 "GMT",  "+00:00", 
							 "GST",  "+10:00", 
							 "HDT",  "-09:00", 
							 "HST",  "-10:00", 
							 "IDLE", "+12:00", 
							 "IDLW", "-12:00", 
							 "IST",  "+05:30", 
							 "IT",   "+03:30", 
							 "JST",  "+09:00", 
							 "JT",   "+07:00", 
							 "MDT",   "-06:00", 
							 "MED",  "+02:00", 
							 "MET",  "+01:00", 
							 "MEST", "+02:00", 
							 "MEWT", "+01:00", 
							 "MST",  "-07:00", 
							 "MT",   "+08:00", 
							 "NDT",  "-02:30", 
							 "NFT",  "-03:30", 
							 "NT",   "-11:00", 
							 "NST",  "+06:30", 
							 "NZ",   "+11:00", 
							 "NZST", "+12:00", 
							 "NZDT", "+13:00", 
							 "NZT",  "+12:00", 
							 "PDT",  "-07:00", 
							 "PST",  "-08:00", 
							 "ROK",  "+09:00", 
							 "SAD",  "+10:00", 
							 "SAST", "+09:00", 
							 "SAT",  "+09:00", 
							 "SDT",  "+10:00", 
							 "SST",  "+02:00", 
							 "SWT",  "+01:00", 
							 "USZ3", "+04:00", 
			 				 "USZ4", "+05:00", 
							 "USZ5", "+06:00", 
							 "USZ6", "+07:00", 
			     			 "UT",   "-00:00", 
							 "UTC",  "-00:00", 
							 "UZ10", "+11:00", 
							 "WAT",  "-01:00", 
							 "WET",  "-00:00", 
							 "WST",  "+08:00", 
							 "YDT",  "-08:00", 
							 "YST",  "-09:00", 
							 "ZP4",  "+04:00", 
							 "ZP5",  "+05:00", 
							 "ZP6",  "+06:00",  
							 "Z",    "+00:00"
						   };
				var found = false;
				int i;
                // The first abbreviation, in list order, that ends the uppercased text wins, so
                // CEST is checked before EST. The match is replaced by its offset (a trailing PST
                // becomes -08:00), and parsing is retried once.
                for (i = 0; i < zones.Length; i += 2)
				{
					if (text.ToUpper().EndsWith(zones[i],StringComparison.Ordinal))
					{
						found = true;
						break;
					}
				}
				if (found) {
					text = text.Substring(0, text.Length - zones[i].Length) + zones[i + 1];
					result = DateTime.ParseExact(text, formats, englishFormat, DateTimeStyles.AllowWhiteSpaces);
				}
				else throw ex;
			}
			// When this step runs, a result in daylight saving time is moved back an hour if the
			// current moment is not in daylight saving time, and forward an hour in the opposite
			// case. Errors in this step are ignored.
			if (adjustForDaylight)
			{
				if (EmptyBytes.k())
				{
					try
					{
						if (!RuntimeFlags.In())
						{
							var zone = TimeZone.CurrentTimeZone;
							// see if we're off by an hour
							if (zone.IsDaylightSavingTime(result) && !zone.IsDaylightSavingTime(DateTime.Now))
							{
								result = result.AddHours(-1);
							}
							else if (!zone.IsDaylightSavingTime(result) && zone.IsDaylightSavingTime(DateTime.Now))
							{
								result = result.AddHours(1);
							}
						}
					}
					catch (Exception)
					{
					}
				}
			}
		}
		catch (Exception)
		{
			// Any failure, including one from the retried parse, surfaces as error 202.
			throw new BleException(202, "Date string is in an unknown format.");
		}
		return result;
	}
	internal static string FormatDate(DateTime date, string format)
	{
		string formatted;
		string result;
		// Any formatting failure surfaces as error 202.
		try
		{
			formatted = date.ToString(format, englishFormat);
			// .NET writes the zone offset as "-06:00"; convert it to "-0600".
			result = RegexUtil.t(formatted, "([+-]\\d\\d):(\\d\\d)", "$1$2");
		}
		catch (Exception)
		{
			throw new BleException(202, "Could not understand date format string.");
		}
		return result;
	}
	// Constructs a new object holding the current system time.
	public static DateTimeValue Now()
	{
		return new DateTimeValue();
	}

	/// <summary>
	/// Defaults to the current local time.
	/// </summary>
	public DateTimeValue() : this(DateTime.Now) {}
	public DateTimeValue(DateTime value)
	{
		this.value = value;
	}

	/// <param name="milliseconds">
	/// Time in milliseconds since 1/1/1970 UTC. It is stored as local time.
	/// </param>
	public DateTimeValue(long milliseconds)
	{
		var epoch = new DateTime(1970, 1, 1, 0, 0, 0,DateTimeKind.Utc);
		epoch = epoch.AddMilliseconds(milliseconds);
		value = epoch.ToLocalTime();
	}

	public override string ToString()
	{
		return FormatAs("MM/dd/yyyy HH:mm:ss");
	}
	// returns the DateTime string using the specified format
	public string FormatAs(string format)
	{
		return FormatDate(GetDateTime(), format);
	}

	// Returns the stored DateTime.
	public DateTime GetDateTime()
	{
		return value;
	}

	// Time in milliseconds since 1/1/1970 UTC.
	public long ToUnixMilliseconds()
	{
		var epoch = new DateTime(1970, 1, 1, 0, 0, 0,DateTimeKind.Utc);
		// The difference is taken in UTC, and the cast drops fractional milliseconds.
		return (long)(value.ToUniversalTime() - epoch).TotalMilliseconds;
	}
	// adds seconds to this datetime
	public DateTimeValue AddSeconds(int seconds)
	{
		// Changes this instance and returns it, so calls can be chained.
		value = value.AddSeconds(seconds);
		return this;
	}

	/// <summary>
	/// Negative, zero or positive as this value is earlier than, equal to or later than other.
	/// </summary>
	public int CompareTo2(DateTimeValue other)
	{
		return GetDateTime().CompareTo(other.GetDateTime());
	}
}
}
