/*
 * Parsing and comparison helpers. Numbers and dates are read either with the current culture or
 * with fixed en-US, fr-FR and en-GB cultures held in static fields. AutoSenseDouble and AutoDate
 * try to guess the format from the text or by trying the cultures in turn.
 */
using System;
using System.Globalization;

namespace com.PrineRex.Utilities
{
    public static class Parser
    {
        public static CultureInfo _USculture = new CultureInfo("en-US");
        public static CultureInfo _FRculture = new CultureInfo("fr-FR");
        public static CultureInfo _UKculture = new CultureInfo("en-GB");

        public static double WolfCoreDouble(string s)
        {
            // en-US reads "." as the decimal separator and "," as the thousands separator,
            // whatever the machine's culture.
            return Double.Parse(s, _USculture);
        }

        public static double LocalDouble(string s)
        {
            return Double.Parse(s);
        }

        public static bool Contains(string s, string c)
        {
            return s.Contains(c);
        }
        
        /// <summary>
        /// Checks only which characters appear, not the order, so "1-2.,3" passes. Null and empty
        /// return false.
        /// </summary>
        public static bool IsNumber(string s)
        {
            if (s == null) return false;
            if (s.Length == 0) return false;

            foreach (Char ch in s)
            {
                if (!(Char.IsDigit(ch) || ch == '.' || ch == '-' || ch == '+' || ch == ',' || Char.IsWhiteSpace(ch)))
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Keeps digits and '-' and drops everything else. For example, "abc-12x3" gives -123. Null
        /// or empty gives Int32.MinValue, but text with no digits throws from Int32.Parse.
        /// </summary>
        public static int ParseIntThruCharacters(string s)
        {
            if (s == null) return Int32.MinValue;
            if (s.Length == 0) return Int32.MinValue;

            string z = "";
            foreach (Char ch in s)
            {
                if (Char.IsDigit(ch) || ch == '-')
                    z += ch.ToString();
            }

            return Int32.Parse(z);
        }
        public static double AutoSenseDouble(string s)
        {
            // With both separators present, commas count as thousands separators. For example,
            // "1,234.5" gives 1234.5.
            if(Contains(s, ",") && Contains(s,".")) // one can only assume that the , are thousands seps
                return Double.Parse(s, _USculture);
            
            // A comma in a short trimmed string counts as a decimal separator. For example, "1,5"
            // gives 1.5 through fr-FR, but "1,234" falls through to en-US and gives 1234.
            if (Contains(s, ",") && s.Trim().Length < 4)  // we have a , which is unusual for US   but if its a 3 or less character string
                return Double.Parse(s, _FRculture); // we can asume a , is used as the decmial separator in this location... no leading 0 either

            return Double.Parse(s, _USculture);
        }

        public static DateTime AutoDate(string s)
        {
            // Tries the current culture, then en-GB, fr-FR and en-US. If the last attempt fails,
            // its exception reaches the caller.
            try { return DateTime.Parse(s); }
            catch {
                try { return DateTime.Parse(s, _UKculture.DateTimeFormat); }
                catch {
                    try { return DateTime.Parse(s, _FRculture.DateTimeFormat); }
                    catch { return DateTime.Parse(s, _USculture.DateTimeFormat); }
            } }
        }

        public static bool StringsAreEqual_IgnoreCase(string a, string b)
        {
            // Ordinal comparison, so case folding does not depend on culture. Two nulls count as
            // equal.
            return (String.Compare(a, b, StringComparison.OrdinalIgnoreCase) == 0);
        }
    }
}
