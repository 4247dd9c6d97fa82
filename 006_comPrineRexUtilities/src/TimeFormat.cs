/*
 * Builds .NET custom date-time format strings from a stored time-format override and a requested
 * level of detail. CurrentFormat looks for an hour marker in the registry string. The FormatString
 * overloads fill in whichever of the hour style or the detail level the caller leaves out, then
 * pick a literal pattern.
 */
namespace com.PrineRex.Utilities
{
  using System;
  using Microsoft.Win32;
  using System.Windows.Forms;


  public class TimeFormat
  {
    public enum TimeFormatType
    {
      Default,
      a24Hour,
      a12Hour,
      Hour24 = a24Hour, Hour12 = a12Hour
    }
    public enum TimeDetailsType
    {
      All,
      TimeOnly,
      ShortTimeOnly,
      DateAndShortTime,
      Normal = All, Time_Only = TimeOnly, ShortestHoursAndMinutes = ShortTimeOnly, ShortestDateAndTime = DateAndShortTime, DayNoSec = DateAndShortTime
    }


    public TimeFormat()
    {

    }

    public static TimeFormatType CurrentFormat()
    {
      string s = (string)RegistryRelated.GetRENTALIXRegistryItem("OverrideTimeFormat", "");//From RENTALIX
      TimeFormatType type = TimeFormatType.Default;
      // The checks run in order and are case-sensitive, so a string containing both "h:" and "H:"
      // ends as 24-hour, and an empty override stays Default.
      if (s.Contains("h:")) type = TimeFormatType.a12Hour;
      if (s.Contains("H:")) type = TimeFormatType.a24Hour;
      return type;
    }
    public static string FormatString(TimeFormatType type)
    {
      // Leaving out the detail level means All, which is the full date with seconds.
      return FormatString(type, TimeDetailsType.All);
    }
    public static string FormatString(TimeDetailsType detailtype)
    {
      // Leaving out the hour style means a registry read through CurrentFormat on each call.
      return FormatString(CurrentFormat(), detailtype);
    }
    /// <summary>
    /// Default, and any combination that no branch matches, falls through to the closing 12-hour
    /// block.
    /// </summary>
    public static string FormatString(TimeFormatType type, TimeDetailsType detailtype)
    {
      if (type == TimeFormatType.a12Hour)
      {
        if (detailtype == TimeDetailsType.ShortTimeOnly) return "h:mm tt";
        else if (detailtype == TimeDetailsType.TimeOnly) return "h:mm:ss tt";
        else if (detailtype == TimeDetailsType.DateAndShortTime) return "d-MMM-yyyy h:mm tt";
        else if (detailtype == TimeDetailsType.All) return "d-MMM-yyyy h:mm:ss tt";
      }
      if (type == TimeFormatType.a24Hour)
      {
        // HH pads to two digits, so 9:05 in the morning prints as "09:05" here but as "9:05 AM" in
        // the 12-hour patterns.
        if (detailtype == TimeDetailsType.ShortTimeOnly) return "HH:mm";
        else if (detailtype == TimeDetailsType.TimeOnly) return "HH:mm:ss";
        else if (detailtype == TimeDetailsType.DateAndShortTime) return "d-MMM-yyyy HH:mm";
        else if (detailtype == TimeDetailsType.All) return "d-MMM-yyyy HH:mm:ss";
      }

      // In this fallback, TimeOnly returns "h:mm tt" without seconds, unlike the a12Hour branch,
      // which gives "h:mm:ss tt".
      if (detailtype == TimeDetailsType.DateAndShortTime) return "d-MMM-yyyy h:mm tt";
      else if (detailtype == TimeDetailsType.TimeOnly) return "h:mm tt";
      else if (detailtype == TimeDetailsType.ShortTimeOnly) return "h:mm tt";
      else
        return "d-MMM-yyyy h:mm:ss tt";
    }
  }
}
