/*
 * Lists four service regions, each with a two-letter key, a numeric code, a display name and an
 * endpoint. LongRegions and RegionCodes return entries in the same order, which is also code
 * order, so the entry at index i has code i + 1.
 */
using System;

namespace com.PrineRex.Utilities
{
    public class PrineRexLiveRegions
    {
        public const int MAXREGIONS = 4;
        public const string AZURE_US_CENTRAL_KEY = "US";
        public const string AZURE_CHINA_EAST_KEY = "CN";
        public const string AZURE_EUROPE_KEY = "EU";
        public const string LEGACY_US_KEY = "PM";
        public const int AZURE_US_CENTRAL_CODE = 2;
        public const int AZURE_CHINA_EAST_CODE = 4;
        public const int AZURE_EUROPE_CODE = 3;
        public const int LEGACY_US_CODE = 1;
        public const string AZURE_US_CENTRAL_LONG = "Cloud (US Central)";
        public const string AZURE_EUROPE_LONG = "Cloud (Europe)";
        public const string AZURE_CHINA_EAST_LONG = "Cloud (China East)";
        public const string LEGACY_US_LONG = "Legacy (USA)";
        public const string AZURE_US_CENTRAL_URL = "http://us.regionhub.example/devicexfer.svc";
        public const string AZURE_EUROPE_URL = "";
        public const string AZURE_CHINA_EAST_URL = "";
        public const string LEGACY_US_URL = "http://www.regionhub.example/devicexfer.svc";

        public static string[] LongRegions()
        {
            return new string[] { LEGACY_US_LONG, AZURE_US_CENTRAL_LONG, AZURE_EUROPE_LONG, AZURE_CHINA_EAST_LONG };
        }
        public static string[] RegionCodes()
        {
            return new string[] { LEGACY_US_KEY, AZURE_US_CENTRAL_KEY, AZURE_EUROPE_KEY, AZURE_CHINA_EAST_KEY };
        }

        /// <summary>
        /// Matches by prefix, so "USX" gives the US Central name. A null def throws.
        /// </summary>
        public static string PrineRexLiveRegionDescription(string def)
        {
            if (def.IndexOf(LEGACY_US_KEY) == 0) return LEGACY_US_LONG;
            if (def.IndexOf(AZURE_US_CENTRAL_KEY) == 0) return AZURE_US_CENTRAL_LONG;
            if (def.IndexOf(AZURE_EUROPE_KEY) == 0) return AZURE_EUROPE_LONG;
            if (def.IndexOf(AZURE_CHINA_EAST_KEY) == 0) return AZURE_CHINA_EAST_LONG;
            return "Unknown";
        }
    }
}
