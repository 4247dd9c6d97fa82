/*
 * Decides whether use is permitted by reading a stored key and serial and passing them to
 * SerialPort checks. When Length_COM returns a nonzero count, the first run stores a start value
 * in two places, and later runs compare the days elapsed since it against that count times seven.
 * Go returns true only on the passing paths, and any exception ends in false.
 */
namespace com.PrineRex.Utilities
{
  using System;
  using Microsoft.Win32;

  using com.PrineRex.SerialComs;

  public class Process
  {
    /// <summary>
    /// Wrapped in braces and upper-cased to form the first argument to both Blob1 and _Blob1, so
    /// the read and the writes address the same location.
    /// </summary>
    string refpcname = "d405ed20-97f9-11da-a72b-0800200c9a66";

    public Process()
    {

    }

    public bool Go()
    {
      try
      {
        string key = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Key", "");
        string serial = (string)RegistryRelated.GetRENTALIXRegistryItem("LIC:Serial", "");

        SerialPort sp = new SerialPort();
        if (sp.Send(serial, key))
        {
          if (sp.IsAvailable_COM(serial))
          {
            // A count of 0 returns true with no further bookkeeping; otherwise it sets the allowed
            // span, for example 4 allows up to 28 days.
            int z = sp.Length_COM(serial);
            if (z == 0) return true;
            else
            {
              object o = RegistryRelated.Blob1("{" + refpcname.ToUpper() + "}", StringRelated.EN(serial).ToUpper());
              object o2 = RegistryRelated.GetRENTALIXRegistryItem(StringRelated.EN2(serial).ToUpper(), null);

              // Both values absent is the first-run case: the CD result is stored raw through
              // _Blob1 and also as its EN2 form, so later runs can check one copy against the
              // other.
              if (o == null && o2 == null)
              {
                long l = StringRelated.CD();
                RegistryRelated._Blob1("{" + refpcname.ToUpper() + "}", StringRelated.EN(serial).ToUpper(), l);
                RegistryRelated.WriteRENTALIXRegistryItem(StringRelated.EN2(serial).ToUpper(), StringRelated.EN2(l.ToString()));
                return true;
              }
              else
              {
                // If only one of the two values exists, ToString on the null one throws and the
                // catch makes Go return false.
                string s1 = o.ToString();
                string s2 = o2.ToString();
                long l = long.Parse(o.ToString());
                // The raw value is run through EN2 again and must equal the second stored copy
                // exactly, or Go returns false.
                if (StringRelated.EN2(l.ToString()).CompareTo(s2) != 0) return false;
                TimeSpan ts = DateTime.Now - StringRelated.DC(l);
                // Elapsed days must lie between 0 and z*7 inclusive. With z = 2, 14.0 days passes
                // and 14.5 fails, and a negative span, where the start lies in the future, also
                // fails.
                if (ts.TotalDays < 0 || ts.TotalDays > (z * 7))
                {
                  long w = 987654321;
                  RegistryRelated._Blob1("{" + refpcname.ToUpper() + "}", StringRelated.EN(serial).ToUpper(), w);
                  RegistryRelated.WriteRENTALIXRegistryItem(StringRelated.EN2(serial).ToUpper(), "!%$$!#(@#!");
                  return false;
                }
                else return true;
              }
            }
          }
        }
      }
      catch { }
      // Reached when Send or IsAvailable_COM returns false, or when any step throws.
      return false;
    }
  }
}
