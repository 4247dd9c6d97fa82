using System;
using System.Collections;
using System.IO;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Nuff said
    /// </summary>
    public class StringRelated
    {
        public StringRelated()
        { }

        /// <summary>
        /// If given a string such as "E:\Data\PortableData\FI000.loc"
        /// it will return a new string that is the file name with a
        /// number added on the end thus "E:\Data\PortableData\FI001.loc".
        /// 
        /// This is used when duplicating the active test
        /// or loading one from disk
        /// </summary>
        /// <param name="inputlocname"></param>
        /// <returns></returns>
        public static string AutoIncrementLocationName(string inputlocname)
        {
            int abortcount = 0;
            try
            {
                string newloc = "";
                do
                {
                    string path = DirectoryRelated.GetPath(inputlocname);
                    string file = DirectoryRelated.GetLocationName(inputlocname);

                    // Finds where the trailing run of digits starts; a later non-digit resets it,
                    // so only digits at the very end count.
                    int numpos = -1; bool fndnum = false;
                    for (int j = 0; j < file.Length; j++)
                    {
                        char c = file[j];
                        if (!fndnum && char.IsNumber(c))
                        {
                            fndnum = true;
                            numpos = j;
                        }
                        if (!char.IsNumber(c))
                        {
                            fndnum = false;
                            numpos = -1;
                        }
                    }
                    // Digits at index 0 make the whole name numeric, and numpos > 0 sends that
                    // case to the "-1" branch. Leading zeros are lost: FI009 becomes FI10.
                    if (numpos > 0)
                    {
                        int num = int.Parse(file.Substring(numpos));
                        string fnd = file.Substring(0, numpos);
                        num++;
                        newloc = path + fnd + num.ToString() + ".loc";
                    }
                    else
                    {
                        newloc = path + file + "-1.loc";
                    }
                    inputlocname = newloc;
                } while (++abortcount < 50 && File.Exists(newloc));
                return newloc;
            }
            catch
            {
            }
            return inputlocname;
        }

        /// <summary>
        /// Returns an array of strings that are the input string broken into sections of
        /// no greater than maxsectionlength.
        /// </summary>
        /// <param name="input">The input string</param>
        /// <param name="maxsectionlength">The maximum length of an individual section returned.</param>
        /// <returns>The array of strings</returns>
        public static string[] BreakIntoSections(string input, int maxsectionlength)
        {
            // Input exactly maxsectionlength long still takes the split path and yields one piece.
            // A maxsectionlength of 0 throws.
            if (input.Length < maxsectionlength)
                return new string[] { input };

            // Rounds up; for example, 10 characters in sections of 4 gives 3 sections of 4, 4 and
            // 2.
            int nums = input.Length / maxsectionlength;
            if ((input.Length % maxsectionlength) != 0) nums++;

            int position = 0;
            int csection = 0;
            string[] result = new string[nums];
            while (csection < nums)
            {
                if ((position + maxsectionlength) < input.Length)
                {
                    result[csection] = input.Substring(position, maxsectionlength);
                }
                else
                {
                    result[csection] = input.Substring(position);
                }
                position += maxsectionlength;
                csection++;
            }
            return result;
        }

        /// <summary>
        /// Returns an Arraylist of byte arrays that are the input byte[] broken into sections of 
        /// no greater than maxsectionlength.
        /// </summary>
        /// <param name="input">The input string, as a byte array</param>
        /// <param name="maxsectionlength">The maximum length of an individual section returned.</param>
        /// <returns>The arraylist of byte arrays.</returns>
        public static ArrayList BreakIntoSections(byte[] input, int maxsectionlength)
        {
            ArrayList goodbits = new ArrayList();
            // Short input is returned as the same array, not a copy.
            if (input.Length < maxsectionlength)
            {
                goodbits.Add(input);
                return goodbits;    // Got through on one bit ok!
            }

            ArrayList secs = new ArrayList();
            int cnt = input.Length / maxsectionlength;
            for (int j = 0; j < cnt; j++)
                secs.Add(maxsectionlength);
            if ((input.Length % maxsectionlength) != 0)
            {
                cnt++;
                secs.Add(input.Length % maxsectionlength);
            }

            for (int j = 0; j < cnt; j++)
            {
                int len = (int)secs[j];
                byte[] bits = new byte[len];
                System.Buffer.BlockCopy(input, j * maxsectionlength, bits, 0, len);
                goodbits.Add(bits);
            }
            return goodbits;
        }

        /// <summary>
        /// Given a complete path to a location, return a sensible localized name
        /// e.g. "test.loc" from "D:\Test\YearMonthDay\test.loc"
        ///      "test.loc" from "Test\YearMonthDay\test.loc"
        ///      "test.loc" from "test.loc"
        /// </summary>
        /// <param name="locname">The complete path to a location name</param>
        /// <returns>The location name including ext().</returns>
        public static string SensibleLocationName(string locname)
        {
            string result = "";
            // Strips directories and everything from the first dot, so "a.b.loc" gives "a", not
            // "a.b".
            string[] parts = locname.Split('\\', '/');
            int last = (parts.Length - 1);
            if (last > 0)
                result = parts[last];
            else
                result = locname;
            parts = result.Split('.');
            result = parts[0];
            return result;
        }

        /// <summary>
        /// Removes the specified root path from a given location path.
        /// </summary>
        /// <param name="locname">Location path, e.g. c:\usr\user\files\runsheet.loc</param>
        /// <param name="rootpath">Root path, e.g. c:\usr</param>
        /// <returns><em>locname</em> without <em>rootpath</em>, in this example <i>user\files\runsheet.loc</i>.</returns>
        public static string RemoveRootPath(string locname, string rootpath)
        {
            // The root is matched anywhere in the path, case-insensitively, but the removal always
            // cuts rootpath.Length characters from the start.
            if (locname.ToLower().IndexOf(rootpath.ToLower()) >= 0)
            {
                string newname = locname.Remove(0, rootpath.Length);
                if (newname.StartsWith("\\"))
                    newname = newname.Remove(0, 1);
                return newname;
            }
            else
                return locname;
        }


        /// <summary>
        /// Given a complete path to a location, return a sensible localized name
        /// e.g. "18-APR/test.loc" from "D:\Test\18-APR\test.loc"
        ///      "Test/18-APR/test.loc" from "Test\YearMonthDay\test.loc"
        ///      "test.loc" from "test.loc"
        /// </summary>
        /// <param name="locname">String of complete path to the location name</param>
        /// <returns>String of complete path to the location name</returns>
        public static string SensibleSiteAndLocationName(string locname)
        {
            return SensibleSiteAndLocationName(locname, 25);
        }

        /// <summary>
        /// Given a complete path to a location, return a sensible localized name
        /// e.g. "18-APR/test.loc" from "D:\Test\18-APR\test.loc"
        ///      "Test/18-APR/test.loc" from "Test\YearMonthDay\test.loc"
        ///      "test.loc" from "test.loc"
        /// </summary>
        /// <param name="locname">String of complete path to the location name</param>
        /// <param name="max">Max copacity of locname</param>
        /// <returns>String of complete path to the location name</returns>
        public static string SensibleSiteAndLocationName(string locname, int max)
        {
            string result = "";
            string[] parts = locname.Split('\\');
            int last = (parts.Length - 1);
            // Keeps the parent folder only while "folder\name" fits in max characters, then drops
            // the extension. The separator stays a backslash.
            if (last > 1)
            {
                result = parts[last - 1] + "\\" + parts[last];
                if (result.Length > max)
                    result = parts[last];
            }
            else if (last > 0)
                result = parts[last];
            else
                result = locname;
            parts = result.Split('.');
            result = parts[0];
            return result;
        }

        /// <summary>
        /// Removes the root path, folder path, and potential metadata directory information from a location name.
        /// 
        /// For example, Underground Garage (2) becomes just Underground Garage
        /// </summary>
        /// <param name="locname">Location name for a given WolfPack, WolfLIMS, etc file</param>
        /// <returns>Condensed location name</returns>
        public static string CondensedLocationName(string locname)
        {
            //Remove extra details
            String result = SensibleLocationName(locname);
            int start = result.LastIndexOf('(');
            // A "(" at index 0 is ignored. Only the last bracketed group is removed, so "Garage
            // (2)" becomes "Garage".
            if (start > 0)
            {
                int end = result.IndexOf(')', start);
                if (end > 0 && end > start)
                {
                    result = result.Remove(start, end - start + 1).Trim();
                }
            }
            return result;
        }



        /// <summary>
        /// Breaks up a comma delimited string into a string array.
        /// </summary>
        /// <param name="data">Input string to be parseed into CSV</param>
        /// <returns>String array of the CSV columns for the data line passed in.</returns>
        public static string[] ParseCSV(string data)
        {
            // A plain split: quoted commas are not honoured, and only one quote at each end of a
            // field is removed.
            string[] result = data.Split(',');
            for (int i = 0; i < result.Length; i++)
            {
                result[i] = result[i].Trim();
                if (result[i].Length > 0 && result[i][0] == '"')
                    result[i] = result[i].Remove(0, 1);
                if (result[i].Length > 0 && result[i][result[i].Length - 1] == '"')
                    result[i] = result[i].Remove(result[i].Length - 1, 1);
            }
            return result;
        }


        /// <summary>
        /// Returns a nice formatted string of a timespan, designed to skip writing out any time section
        /// that is not significant.
        /// 
        /// Example: 1 hour and 10 seconds will show <i>1 hour</i>, etc.
        /// </summary>
        /// <param name="span">The timespan representing the duration of time.</param>
        /// <returns>A string representing the weighted time.</returns>
        public static string FormatEvenSpan(TimeSpan span)
        {
            // The largest unit that divides evenly wins. 3600 s gives "1 hour", 90 s gives "90
            // seconds", and 0 s gives "0 hours" because zero is whole in every unit.
            string result = Math.Floor(span.TotalSeconds) + " second";
            if (span.TotalSeconds > 1)
                result = Math.Floor(span.TotalSeconds) + " seconds";
            if (Math.Ceiling(span.TotalMinutes) == span.TotalMinutes)
            {
                result = Math.Floor(span.TotalMinutes) + " minute";
                if (span.TotalMinutes > 1)
                    result = Math.Floor(span.TotalMinutes) + " minutes";
            }
            if (Math.Ceiling(span.TotalHours) == span.TotalHours)
            {
                result = Math.Floor(span.TotalHours) + " hour";
                if (span.TotalHours > 1)
                    result = Math.Floor(span.TotalHours) + " hours";
            }
            return result;
        }


        /// <summary>
        /// Returns a nice formatted string of a timespan, designed to skip writing out any time section
        /// that is not significant, in short form.
        /// 
        /// Example: 1 hour and 10 seconds will show <i>1 hr</i>, etc.
        /// </summary>
        /// <param name="span">The timespan representing the duration of time.</param>
        /// <returns>A string representing the weighted time.</returns>
        public static string FormatEvenSpan_short(TimeSpan span)
        {
            string result = Math.Floor(span.TotalSeconds) + " sec";
            if (span.TotalSeconds > 1)
                result = Math.Floor(span.TotalSeconds) + " secs";
            if (Math.Ceiling(span.TotalMinutes) == span.TotalMinutes)
            {
                result = Math.Floor(span.TotalMinutes) + " min";
                if (span.TotalMinutes > 1)
                    result = Math.Floor(span.TotalMinutes) + " mins";
            }
            if (Math.Ceiling(span.TotalHours) == span.TotalHours)
            {
                result = Math.Floor(span.TotalHours) + " hr";
                if (span.TotalHours > 1)
                    result = Math.Floor(span.TotalHours) + " hrs";
            }
            return result;
        }

        /// <summary>
        /// Returns a nice formatted string of a timespan, only the significant units, 
        /// no spaces between them. 
        /// 
        /// Example, one hour and five seconds becomes 1hr 5sec.
        /// </summary>
        /// <param name="span">The timespan representing the duration.</param>
        /// <returns>A string representing the timespan in short form.</returns>
        public static string FormatUnEvenSpan_short(TimeSpan span)
        {
            string sec = "";
            string min = "";
            string hour = "";

            sec = span.Seconds.ToString() + " sec";
            if (span.Seconds > 1) sec += "s";
            min = span.Minutes.ToString() + " min";
            if (span.Minutes > 1) min += "s";
            if (span.Minutes == 0) min = "";
            hour = span.Hours.ToString() + " hr";
            if (span.Hours > 1) hour += "s";
            if (span.Hours == 0) hour = "";
            string days = "";
            if (span.Days >= 1)
            {
                days = span.Days.ToString() + " day";
                if (span.Days > 1) days += "s";
                days += " ";
            }
            return (days + hour + " " + min + " " + sec).Trim();
        }


        /// <summary>
        /// Returns a nice formatted string of a timespan, only the significant units, 
        /// with some spaces between the larger timespans and short format.
        /// </summary>
        /// <param name="span">The timespan representing the duration.</param>
        /// <returns>A string representing the timespan in short form.</returns>
        public static string FormatUnEvenSpan_ConciseHM(TimeSpan span)
        {
            string result = "";
            string mins = "";
            string hours = "";
            
            // Below one minute, only seconds are shown. Above that, seconds are
            // dropped, and so are 0 minutes within an hour (1:00:30 shows "1 hr").
            if (span.Minutes <= 0 && span.Hours <= 0)
            {
                result = span.Seconds.ToString() + " sec";
                if (span.Seconds > 1)
                    result += "s";
                return result;
            }

            mins = span.Minutes + " min";
            if (span.Minutes > 1)
                mins += "s";
            if (span.Minutes == 0)
                mins = "";
            hours = span.Hours + " hr";
            if (span.Hours > 1)
                hours += "s";
            if (span.Hours == 0)
                hours = "";
            return (hours + " " + mins).Trim();
        }


        /// <summary>
        /// Returns a nice formatted string of a timespan, only the significant units for 
        /// a duration which spans one or more days.
        /// </summary>
        /// <param name="span">The timespan representing the duration.</param>
        /// <returns>A string representing the timespan in short form.</returns>
        public static string FormatUnEvenSpan_Days(TimeSpan span)
        {
            string result = "";
            string days = "";
            result = span.Hours + " hr";
            if (span.Hours > 1)
                result += "s";
            if (span.Hours == 0)
                result = "";
            // span.Hours is at most 23, so this condition never holds.
            if (span.Hours > 48)
                result = "";

            days = span.Days + " day";
            if (span.Days > 1)
                days += "s";
            if (span.Days == 0)
                days = "";
            return (days + " " + result).Trim();
        }

        /// <summary>
        /// Returns a the passed timespan as hours: minutes : seconds, fleshed out to two places 
        /// and allowing for a days entry, as in hours: minutes : seconds formatted one exception,
        /// <p/>
        /// It shows Days: hours: minutes: seconds.
        /// </summary>
        /// <param name="span">A timespan to format</param>
        /// <param name="days">If true shows the days portion, otherwise just the normal hours:minutes:seconds</param>
        /// <returns></returns>
        public static string FormatSpan(TimeSpan span, bool days)
        {
            string result;
            bool thedays = days;
            // Days are shown only when asked for and present. Otherwise whole days are silently
            // dropped from the hours.
            if (span.Days <= 0)
                thedays = false;
            if (thedays) // do the day part
            {
                result = string.Format("{0} days {1}:{2}:{3}",
                    span.Days.ToString("d"),
                    span.Hours.ToString("d2"),
                    span.Minutes.ToString("d2"),
                    span.Seconds.ToString("d2"));
            }
            else
            {
                result = string.Format("{0}:{1}:{2}",
                    span.Hours.ToString("d2"),
                    span.Minutes.ToString("d2"),
                    span.Seconds.ToString("d2"));
            }

            return result;
        }
        /// <summary>
        /// Returns a the passed datetime as dd-MMM-yy hh:mm:ss tt
        /// </summary>
        /// <param name="time">A DateTime to format</param>
        /// <returns></returns>
        public static string FormatDateTime(DateTime time)
        {
            // MinValue and MaxValue act as "no time" markers here.
            if (time == DateTime.MinValue)
                return "N/A";
            if (time == DateTime.MaxValue)
                return "N/A";
            return time.ToString("dd-MMM-yy hh:mm:ss tt");
        }

        /// <summary>
        /// Returns a the passed datetime as dd-MMM-yy hh:mm:ss tt with a formatter string like "yyyy-MM-dd hh:mm:ss"
        /// </summary>
        /// <param name="time">A DateTime to format</param>
        /// <param name="formatter">The date_tiime formatter</param>
        /// <returns></returns>
        public static string FormatDateTime(DateTime time, string formatter)
        {
            if (time == DateTime.MinValue)
                return "N/A";
            if (time == DateTime.MaxValue)
                return "N/A";
            return time.ToString(formatter);
        }


        /// <summary>
        /// Returns a the passed datetime as hh:mm:ss tt
        /// </summary>
        /// <param name="time">A DateTime to format</param>
        /// <returns></returns>
        public static string FormatTime(DateTime time)
        {
            if (time == DateTime.MinValue)
                return "N/A";
            if (time == DateTime.MaxValue)
                return "N/A";
            return time.ToString("hh:mm:ss tt");
        }


        /// <summary>
        /// Returns a the passed datetime as dd-MMM-yy
        /// </summary>
        /// <param name="time">A DateTime to format</param>
        /// <returns></returns>
        public static string FormatDate(DateTime time)
        {
            if (time == DateTime.MinValue)
                return "N/A";
            if (time == DateTime.MaxValue)
                return "N/A";
            return time.ToString("dd-MMM-yy");
        }



        /// <summary>
        /// Converts a number string to letters, for use in obfuscating Ids
        /// </summary>
        /// <param name="nums">The input string</param>
        /// <returns>The output string</returns>
        public static string EN(string nums)
        {
            string result = "";
            // Characters other than 0 to 9 are dropped.
            foreach (char ch in nums)
            {
                switch (ch)
                {
                    case '0':
                        result += 'a';
                        break;
                    case '1':
                        result += 'e';
                        break;
                    case '2':
                        result += 'i';
                        break;
                    case '3':
                        result += 'o';
                        break;
                    case '4':
                        result += 'u';
                        break;
                    case '5':
                        result += 'b';
                        break;
                    case '6':
                        result += 'd';
                        break;
                    case '7':
                        result += 'f';
                        break;
                    case '8':
                        result += 'g';
                        break;
                    case '9':
                        result += 'h';
                        break;
                }
            }
            return result;
        }

        /// <summary>
        /// Converts a number string to letters, for use in obfuscating Ids
        /// </summary>
        /// <param name="nums">The input string</param>
        /// <returns>The output string</returns>
        public static string EN2(string nums)
        {
            string result = "";
            foreach (char ch in nums)
            {
                switch (ch)
                {
                    case '0':
                        result += '#';
                        break;
                    case '1':
                        result += '(';
                        break;
                    case '2':
                        result += ':';
                        break;
                    case '3':
                        result += '\'';
                        break;
                    case '4':
                        result += '?';
                        break;
                    case '5':
                        result += '*';
                        break;
                    case '6':
                        result += '^';
                        break;
                    case '7':
                        result += '%';
                        break;
                    case '8':
                        result += '}';
                        break;
                    case '9':
                        result += '[';
                        break;
                }
            }
            return result;
        }
        
        /// <summary>
        /// Keeps the high bits of the low 32 bits of the tick count, which leaves the low 16 bits
        /// free for the date fields.
        /// </summary>
        const long STICKENMASK = 0xFFFF0000;
        const long CLOAKMASK   = 0x0000FFFF;

        /// <summary>
        /// Botched wolf. Obfuscates in date with batch/sample count code.
        /// </summary>
        /// <returns>The code</returns>
        public static Int64 CD()
        {
            try
            {
                DateTime now = DateTime.Now;
                DateTime ds = new DateTime(2000, 01, 01, 01, 01, 0);
                TimeSpan sa = now - ds;
                Int64 cp = sa.Ticks / (long)10000000;
                return cp;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Botched wolf. De-obfuscates date with batch/sample count code.
        /// </summary>
        public static DateTime DC(Int64 r)
        {
            DateTime retdt = DateTime.MinValue;
            try
            {
                DateTime ds = new DateTime(2000, 01, 01, 01, 01, 0);
                TimeSpan sa = new TimeSpan(r * (long)10000000);
                retdt = ds + sa;
            }
            catch { }
            return retdt;
        }

        /// <summary>
        /// Conerts an ArrayList of strings into a string array of same.
        /// </summary>
        /// <param name="list">The arraylist</param>
        /// <returns>The string array</returns>
        public static string[] ArrayListToStringArray(ArrayList list)
        {
            // An empty or null list gives null, not an empty array.
            if (list == null || list.Count == 0) return null;
            string[] result = new string[list.Count];
            for (int i = 0; i < list.Count; i++)
            {
                result[i] = (string)list[i];
            }
            return result;
        }

        /// <summary>
        /// Joins two string arrays into a new array, optionally removing duplicates.
        /// </summary>
        /// <param name="a1">The first array</param>
        /// <param name="a2">The second array</param>
        /// <param name="dedup">If true, duplicate entries are removed</param>
        /// <returns>The merged array, or null if it is empty</returns>
        public static string[] MergeArrays(string[] a1, string[] a2, bool dedup)
        {
            ArrayList retval = new ArrayList();
            if(a1!=null && a1.Length>0)
                foreach (string str in a1)
                    retval.Add(str);

            if (a2 != null && a2.Length > 0)
                foreach (string str in a2)
                    retval.Add(str);
            if (dedup)
            {
                // On each duplicate it removes the later copy and restarts the scan, which is
                // quadratic or worse. The first occurrence and the original order are kept.
                int j = 0;
                while (j < retval.Count)
                {
                    string s = (string)retval[j];
                    bool found = false;
                    for (int k = 0; k < retval.Count; k++)
                    {
                        if (k != j && s.CompareTo((string)retval[k]) == 0)
                        {
                            retval.RemoveAt(k);
                            j = 0;
                            found = true;
                            break;
                        }
                    }
                    if (!found)
                        j++;
                }
            }
            return StringRelated.ArrayListToStringArray(retval);
        }



        /// <summary>
        /// Given a location name like Location1, will find the next
        /// available location name for this directory. For example
        /// 
        /// Location2 is next in sequence based on Location1
        /// Location3 is next in sequence based on Location2
        /// 
        /// 
        /// If the next name is not available, then it will increment by one.
        /// 
        /// Example:
        /// 
        /// Location1 is avialable, and it exists. startname = Location2
        /// Runtime.Location2 is not available and so will try Location3
        /// If Locatino3 exists it will report Locatioon3 as the available name.<p/>
        /// 
        /// Runtime.Location2 is available and will report this as the available name.
        /// 
        /// If none can be found, it returns Location1.
        /// 
        /// This does not take into account you want to be able to name things Location4, 
        /// an explicit test such as startname.Endswith"Location4" would need to be done before 
        /// calling this if you wish to arrive at a non-Location4 name.
        /// 
        /// As of 01-Feb-2019 this function and the calling methods in LocationManager have 
        /// exit criteria to avoid re-entrance lockout, but this all probably could use 
        /// a complete refactoring.
        /// </summary>
        /// <param name="startname">The location to start at, Location1 or Runtime.Location2 in the examples given</param>
        /// <returns>Location2 or Runtime.Location3 in the examples given</returns>
        public static string NextNameInSequence(string roottestpath, string startname)
        {
            try
            {
                if (!roottestpath.EndsWith("\\")) roottestpath += "\\";
                if (startname == null || startname.Length == 0)
                    startname = "Location1";
                string pref = "";
                // All digits are removed from the name, not just trailing ones, so "Lab2Loc5"
                // gives the prefix "LabLoc".
                foreach (char c in startname)
                {
                    if (!Char.IsNumber(c))
                        pref += c.ToString();
                }
                string test = pref;
                bool foundname = false;
                // The search always restarts from 1, so the first free number is returned even
                // when it is below startname's number.
                int num = 1;
                int abort = 1000;
                do
                {
                    test = pref + num.ToString();   // This is the new location name
                    if (!File.Exists(roottestpath + test + ".loc"))
                    {
                        foundname = true;
                    }
                    num++;
                    abort--;
                } while (!foundname && abort > 0);
                if (foundname)
                    startname = test;
                else
                    return "Location1";
            }
            catch
            {
                return "Location1";
            }
            return startname;
        }

        /// <summary>
        /// An enum value's own name (the first declared), where callers also use other names for
        /// the same value; ToString may give any of them.
        /// </summary>
        public static string EnumName(Enum value)
        {
            foreach (System.Reflection.FieldInfo f in value.GetType().GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static))
                if (f.GetValue(null).Equals(value)) return f.Name;
            return value.ToString();
        }

        public static string MakeSafeName(string name)
        {
            string scrap = ".\\/:*?\"<>|&()";
            string ret = "";
            foreach (Char c in name)
            {
                if (scrap.IndexOf(c) < 0)
                    ret += c.ToString();
            }
            return ret;
        }

        public static bool CompareNoSpacesNoCase(string a, string b)
        {
            try
            {
                string textboxval = a.ToLower();
                string locnameval = b.ToLower();

                string comparetextboxval = "";
                string comparelocnameval = "";

                foreach (Char c in textboxval)
                    if (!(Char.IsWhiteSpace(c) || Char.IsSymbol(c)))
                        comparetextboxval += c.ToString();

                foreach (Char c in locnameval)
                    if (!(Char.IsWhiteSpace(c) || Char.IsSymbol(c)))
                        comparelocnameval += c.ToString();

                if (comparelocnameval.CompareTo(comparetextboxval) == 0)
                    return true;
            }
            catch { }
            return false;
        }

        public static bool StartsWithNoSpacesNoCase(string a, string b)
        {
            try
            {
                string textboxval = a.ToLower();
                string locnameval = b.ToLower();

                string comparetextboxval = "";
                string comparelocnameval = "";

                foreach (Char c in textboxval)
                    if (!(Char.IsWhiteSpace(c) || Char.IsSymbol(c)))
                        comparetextboxval += c.ToString();

                foreach (Char c in locnameval)
                    if (!(Char.IsWhiteSpace(c) || Char.IsSymbol(c)))
                        comparelocnameval += c.ToString();

                if (comparelocnameval.IndexOf(comparetextboxval) == 0 ||
                    comparetextboxval.IndexOf(comparelocnameval) == 0)
                    return true;
            }
            catch { }
            return false;
        }

        public static void RepositionListItem(ref string[] list, string itemtext, int pos)
        {
            if (list.Length == 0)
                return;

            int itempos = -1;
            for (int i = 0; i < list.Length; i++)
            {
                if (list[i].ToLower().Contains(itemtext.ToLower()))
                {
                    itempos = i;
                    break;
                }
            }

            int justputithere = pos;
            if (pos < 0) justputithere = list.Length - 1;

            if (itempos >= 0)
            {
                string f = list[itempos];
                list[itempos] = list[justputithere];
                list[justputithere] = f;
            }
        }

        public static void SortList(ref string[] list)
        {
            for (int i = 1; i < list.Length; i++)
            {
                for (int j = list.Length - 1; j >= i; j--)
                {
                    string a = list[j];
                    string b = list[j - 1];
                    if (a.CompareTo(b) < 0)
                    {
                        list[j - 1] = a;
                        list[j] = b;
                    }
                }
            }
        }

        /// <summary>
        /// Cleanses a WolfLIMS sample id name of other weird characters besides the escape '
        /// </summary>
        /// <param name="input">The raw entry</param>
        /// <returns>The filtered entry</returns>
        public static string SafeSQL(string input)
        {
            // Removes these characters and doubles single quotes for use inside a quoted SQL
            // literal.
            string w1 = ";^/\\~";
            string result = input;
            foreach (char c in w1)
                result = result.Replace(c, ' ');
            result = result.Replace("'", "''");
            return result;
        }
        

    }
}
