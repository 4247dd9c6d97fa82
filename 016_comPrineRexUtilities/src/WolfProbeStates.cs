/*
 * Lower-case probe state strings, plus a check for whether a given state still allows readings.
 */
using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Summary description for WolfProbeStates.
    /// </summary>
    public class WolfProbeStates
    {
        public const string ok = "ok";
        public const string error = "error";
        public const string calwarning = "calwarning";
        public const string lowbattery = "lowbattery";
        public const string criticalbattery = "criticalbattery";
        public const string stabilizing = "stabilizing";
        public const string condensation = "condensation";
        public const string highhumidity = "highhumidity";
        public const string hcho_noco = "hcho_noco";
        public const string hcho_hico = "hcho_hico";
        public const string hcho_lorh = "hcho_lorh";
        public WolfProbeStates()
        {

        }
        /// <summary>
        /// Lower-cases the input first, so "OK" or "LowBattery" pass. Only ok and lowbattery count,
        /// so calwarning or stabilizing give false, and a null input throws.
        /// </summary>
        public static bool AreReadingsOK(string input)
        {
            return ((input.ToLower().CompareTo(ok) == 0) || (input.ToLower().CompareTo(lowbattery) == 0));
        }

    }
}
