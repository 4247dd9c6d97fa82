/*
 * String helpers for sanitizing names, loose comparison, trimming location paths, splitting CSV,
 * formatting times and dates, mapping digits to characters, converting between counts of seconds
 * and dates, and reordering, sorting and merging string arrays. Most of them build their result
 * one character at a time.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace com.PrineRex.Utilities
{
    public class StringRelated
    {
        public StringRelated() { }

        /// <summary>
        /// Removes every character in scrap, including '.'. For example, "a.b/c" gives "abc".
        /// </summary>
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

        /// <summary>
        /// Lowercases both strings and drops whitespace and Unicode symbol characters such as '+'
        /// or '$', but keeps punctuation such as '-' or '.'. For example, "Main St + 1" equals
        /// "mainst1". A null argument gives false.
        /// </summary>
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

        /// <summary>
        /// True when either cleaned string is a prefix of the other. For example, "lob" and "Lobby
        /// 2" match, and an empty string matches anything.
        /// </summary>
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

        public static string SensibleSiteAndLocationName(string locname)
        {
            return SensibleSiteAndLocationName(locname, 25);
        }

        /// <summary>
        /// With three or more segments, the last two are kept, or only the last if the pair is
        /// longer than max. Everything from the first dot is then dropped. For example,
        /// "C:\Sites\Main\Lobby.loc" gives "Main\Lobby".
        /// </summary>
        public static string SensibleSiteAndLocationName(string locname, int max)
        {
            // takes a location SITE\LOCNAME.LOC 
            // and returns  SITE\LOCNAME   (if more than 1 \ ) 
            // or LOCNAME if longer than max characters

            string sloc = "";
            string[] locp = locname.Split('\\');
            int s = locp.Length - 1;
            if (s > 1)
            {
                sloc = locp[s - 1] + "\\" + locp[s];
                if (sloc.Length > max) sloc = locp[s];
            }
            else if (s > 0) sloc = locp[s];   // no site
            else sloc = locname;

            locp = sloc.Split('.');
            sloc = locp[0];

            return sloc;
        }

        /// <summary>
        /// Everything from the first dot of the last segment is dropped. For example,
        /// "Main\Lobby.loc" gives "Lobby".
        /// </summary>
        public static string SensibleLocationName(string locname)
        {
            // takes a location SITE\LOCNAME.LOC 
            // and returns  LOCNAME
            if (locname == null) return null;

            string sloc = "";
            string[] locp = locname.Split('\\');
            int s = locp.Length - 1;
            if (s > 0) sloc = locp[s];   // no site
            else sloc = locname;

            locp = sloc.Split('.');
            sloc = locp[0];

            return sloc;
        }

        public static string[] ParseCSV(string data)
        {
            // Splits on every comma, even one inside quotes. For example, "\"a\", \"b,c\"" gives
            // a, b, c. Each part is trimmed, and one leading and one trailing quote are removed.
            string[] result = data.Split(',');

            // the result will have " " on every other entry... so remove them

            for (int i = 0; i < result.Length; i++)
            {
                result[i] = result[i].Trim();
                if (result[i].Length > 0 && result[i][0] == '\"') result[i] = result[i].Remove(0, 1);
                if (result[i].Length > 0 && result[i][result[i].Length - 1] == '\"') result[i] = result[i].Remove(result[i].Length - 1, 1);
            }
            return result;
        }

        /// <summary>
        /// Uses the largest unit that divides the span evenly. For example, 120 s gives "2
        /// minutes", 3600 s gives "1 hour" and 90 s gives "90 seconds". A zero span gives "0 hour",
        /// and the plural form is used only above 1.
        /// </summary>
        public static string FormatEvenSpan(TimeSpan span)
        {
            string unit = Math.Floor(span.TotalSeconds).ToString() + " second";
            if (span.TotalSeconds > 1.0)
                unit = Math.Floor(span.TotalSeconds).ToString() + " seconds";

            if (Math.Ceiling(span.TotalMinutes) == span.TotalMinutes)
            {
                unit = Math.Floor(span.TotalMinutes).ToString() + " minute";
                if (span.TotalMinutes > 1.0)
                    unit = Math.Floor(span.TotalMinutes).ToString() + " minutes";
            }

            if (Math.Ceiling(span.TotalHours) == span.TotalHours)
            {
                unit = Math.Floor(span.TotalHours).ToString() + " hour";
                if (span.TotalHours > 1.0)
                    unit = Math.Floor(span.TotalHours).ToString() + " hours";
            }
            return unit;
        }

        public static string FormatEvenSpan_short(TimeSpan span)
        {
            string unit = Math.Floor(span.TotalSeconds).ToString() + " sec";
            if (span.TotalSeconds > 1.0)
                unit = Math.Floor(span.TotalSeconds).ToString() + " secs";

            if (Math.Ceiling(span.TotalMinutes) == span.TotalMinutes)
            {
                unit = Math.Floor(span.TotalMinutes).ToString() + " min";
                if (span.TotalMinutes > 1.0)
                    unit = Math.Floor(span.TotalMinutes).ToString() + " mins";
            }

            if (Math.Ceiling(span.TotalHours) == span.TotalHours)
            {
                unit = Math.Floor(span.TotalHours).ToString() + " hr";
                if (span.TotalHours > 1.0)
                    unit = Math.Floor(span.TotalHours).ToString() + " hrs";
            }
            return unit;
        }

        /// <summary>
        /// Zero hours or minutes are left out, but seconds are always shown. For example, 1 day 2 h
        /// 3 m 1 s gives "1 day 2 hrs 3 mins 1 sec".
        /// </summary>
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
        /// Days appear only when asked for and when Days &gt; 0. Without them only the 0 to 23 hour
        /// part is shown, so 1 day 2 h 3 m 4 s gives "02:03:04".
        /// </summary>
        public static string FormatSpan(TimeSpan span, bool days)
        {
            string ts;
            bool daysIfZero = days;
            if (span.Days <= 0) daysIfZero = false;

            if (daysIfZero) ts = String.Format("{0} days {1}:{2}:{3}",
                span.Days.ToString("d"),
                span.Hours.ToString("d2"),
                span.Minutes.ToString("d2"),
                span.Seconds.ToString("d2"));

            else ts = String.Format("{0}:{1}:{2}",
                span.Hours.ToString("d2"),
                span.Minutes.ToString("d2"),
                span.Seconds.ToString("d2"));

            return ts;
        }

        /// <summary>
        /// hh is a 12-hour clock and tt adds the AM/PM designator. The month abbreviation follows
        /// the current culture.
        /// </summary>
        public static string FormatDateTime(DateTime time)
        { return time.ToString("dd-MMM-yy hh:mm:ss tt"); }
        public static string FormatTime(DateTime time)
        { return time.ToString("hh:mm:ss tt"); }
        public static string FormatDate(DateTime time)
        { return time.ToString("dd-MMM-yy"); }

        public static string EN(string nums)
        {
            // pass it numbers get back letters
            string ret = "";
            // Characters other than digits are dropped. For example, "2024" gives "iaiu".
            foreach (Char c in nums)
            {
                switch (c)
                {
                    case '0': ret += 'a'; break;
                    case '1': ret += 'e'; break;
                    case '2': ret += 'i'; break;
                    case '3': ret += 'o'; break;
                    case '4': ret += 'u'; break;
                    case '5': ret += 'b'; break;
                    case '6': ret += 'd'; break;
                    case '7': ret += 'f'; break;
                    case '8': ret += 'g'; break;
                    case '9': ret += 'h'; break;
                }
            }
            return ret;
        }

        public static string EN2(string nums)
        {
            // pass it numbers get back symbols
            string ret = "";
            // Characters other than digits are dropped. For example, "10" gives "(#".
            foreach (Char c in nums)
            {
                switch (c)
                {
                    case '0': ret += '#'; break;
                    case '1': ret += '('; break;
                    case '2': ret += ':'; break;
                    case '3': ret += '\''; break;
                    case '4': ret += '?'; break;
                    case '5': ret += '*'; break;
                    case '6': ret += '^'; break;
                    case '7': ret += '%'; break;
                    case '8': ret += '}'; break;
                    case '9': ret += '['; break;
                }
            }
            return ret;
        }

        /// <summary>
        /// Whole seconds from a fixed local base time to now. There are 10,000,000 ticks per
        /// second, and the division drops any part of a second. DC must use the same base time.
        /// </summary>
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
        /// The inverse of CD: adds r seconds to the same base time. If the result is out of range,
        /// it returns DateTime.MinValue.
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
        /// Swaps, rather than shifts, the first item containing itemtext (case-insensitive) with
        /// the item at pos, and a negative pos means the last slot. For example, ["a","b","c"] with
        /// "c" and 0 gives ["c","b","a"]. A pos at or past the length throws.
        /// </summary>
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




        /// <summary>
        /// Bubble sort in place, ascending by culture-sensitive CompareTo. Each outer pass moves
        /// the smallest remaining item down to index i - 1.
        /// </summary>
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
        /// Null or empty input gives null, not an empty array. An element that is not a string
        /// throws on the cast.
        /// </summary>
        public static string[] ArrayListToStringArray(ArrayList list)
        {
            if (list == null || list.Count == 0)
                return null;

            string[] result = new string[list.Count];
            for (int i = 0; i < list.Count; i++)
            {
                result[i] = (string)list[i];
            }
            return result;
        }

        /// <summary>
        /// Appends a1 and then a2, skipping null arrays.
        /// </summary>
        public static string[] MergeArrays(string[] a1, string[] a2, bool dedup)
        {
            ArrayList collection = new ArrayList();
            if (a1 != null && a1.Length > 0)
            {
                foreach (string s in a1)
                {
                    collection.Add(s);
                }
            }
            if (a2 != null && a2.Length > 0)
            {
                foreach (string s in a2)
                {
                    collection.Add(s);
                }
            }

            if (dedup)  // if requested to deup the result...
            {
                // Scanning restarts at 0 after each removal, so the first value found with a
                // duplicate is at its earliest position and only later copies are removed. Each
                // string keeps its first occurrence in the original order. For example, [b,a,b]
                // gives [b,a].
                for (int i = 0; i < collection.Count; )
                {
                    string outer = (string)collection[i];
                    bool wasdup = false;
                    for (int j = 0; j < collection.Count; j++)
                    {
                        if ((j != i) && outer.CompareTo((string)collection[j]) == 0)
                        {
                            collection.RemoveAt(j);
                            i = 0;
                            wasdup = true;
                            break;
                        }
                    }
                    if (!wasdup)
                        i++;
                }
            }

            // An empty merge becomes null through ArrayListToStringArray.
            return ArrayListToStringArray(collection);
        }

    }
}
