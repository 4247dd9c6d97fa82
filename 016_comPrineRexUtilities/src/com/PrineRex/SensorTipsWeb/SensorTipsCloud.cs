/*
 * Downloads sensor tips, tip categories and a VOC list from a web service as JSON, and turns each
 * reply into a string, a jCategory list or a jVOC list. Every public query builds a relative path
 * and passes it to the generic Get, which puts ServerAddress in front and deserializes the reply.
 * The probe helpers turn a probe name into the ProbeType number that the tip and category queries
 * send.
 */
using System;
using System.Collections.Generic;
using System.Net;
using Newtonsoft.Json;
using com.PrineRex.Utilities;

namespace com.PrineRex.SensorTipsWeb
{
    /// <summary>
    /// Json.NET fills these public fields by matching them to the JSON property names in each
    /// reply.
    /// </summary>
    public class jCategory
    {
        public int CategoryID;
        public string CategoryName;
    }

    public class jVOC
    {
        public string Name;
        public string ChemicalSymbol;
        public string AltNames;
        public double CorrectionFactor;
        public double OSHApel;
        public string Sources;
    }

    /// <summary>
    /// Client of the sensor tips web service. It asks the server named by the setting
    /// "SensorTipsServer" (this machine unless set) for JSON: tip?category=&amp;sensor=&amp;probe=,
    /// categories, categories?sensor=&amp;probe=, voclist. Any failure gives null.
    /// </summary>
    public class SensorTipsCloud
    {
        public enum ProbeType { Generic = 0, DirectSenseII = 1 }

        public static string ServerAddress
        {
            get
            {
                string s = (string)RegistryRelated.GetRENTALIXRegistryItem("SensorTipsServer", "http://127.0.0.1:8089/");
                // A stored value with no trailing slash gets one, so ServerAddress + "voclist"
                // never runs the host part into the path.
                return s.EndsWith("/") ? s : s + "/";
            }
        }

        /// <summary>
        /// Each call makes a new WebClient and reads ServerAddress again, so a changed registry
        /// setting is used on the next request.
        /// </summary>
        static T Get<T>(string query) where T : class
        {
            try
            {
                using (WebClient wc = new WebClient())
                {
                    // UTF-8 is set so non-ASCII text in tips and VOC names decodes correctly
                    // whatever the system code page is.
                    wc.Encoding = System.Text.Encoding.UTF8;
                    return JsonConvert.DeserializeObject<T>(wc.DownloadString(ServerAddress + query));
                }
            }
            catch { return null; }
        }

        /// <summary>The tip's HTML; category -1 asks for the version of the tips.</summary>
        public static string GetTip(int category, int sensor, int probefamily)
        {
            // The reply is parsed as JSON, so the server must send the HTML as a quoted JSON
            // string.
            return Get<string>("tip?category=" + category + "&sensor=" + sensor + "&probe=" + probefamily);
        }

        public static List<jCategory> GetCategories()
        {
            return Get<List<jCategory>>("categories");
        }

        public static List<jCategory> GetCategoriesForTip(int sensor, int probefamily)
        {
            return Get<List<jCategory>>("categories?sensor=" + sensor + "&probe=" + probefamily);
        }

        /// <summary>The ID of the category with this name; -1 when the server has none.</summary>
        public static int GetCategoryCode(string category)
        {
            // The whole category list is downloaded on each call, and the name match ignores case,
            // so "humidity" finds "Humidity". With duplicate names the first one wins.
            List<jCategory> cats = GetCategories();
            if (cats != null)
                foreach (jCategory c in cats)
                    if (string.Compare(c.CategoryName, category, true) == 0) return c.CategoryID;
            return -1;
        }

        public static List<jVOC> GetVOCList()
        {
            return Get<List<jVOC>>("voclist");
        }

        public static int GetProbeFamily(string probename)
        {
            // For example, "Direct Sense II" becomes "DIRECTSENSEII" and gives 1, while null
            // becomes "" and gives Generic (0).
            string p = (probename ?? "").ToUpper().Replace(" ", "");
            if (p.Contains("DSII") || p.Contains("DIRECTSENSEII")) return (int)ProbeType.DirectSenseII;
            return (int)ProbeType.Generic;
        }

        public static string GetProbeFamilyPostFix(int probefamily)
        {
            // A number with no enum member, such as 5, prints as its digits, "5".
            return ((ProbeType)probefamily).ToString();
        }
    }
}
