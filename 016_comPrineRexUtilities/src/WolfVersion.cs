/*
 * Holds fixed names and numbers used across the program: tab names, external probe names and
 * descriptions, probe identifiers and ports, an error log file name, default location and site
 * names, and device codes. Every member is a constant or an enum value, so the classes keep no
 * state and need no instances. Because C# constants are copied into the code that uses them,
 * changing a value here takes effect only where that code is rebuilt.
 */
using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Tab names kept as strings, so any match against them depends on the exact spelling.
    /// </summary>
    public class WolfTabNames
    {

        public const String live = "Live";
        public const String locations = "Locations";
        public const String minmaxavg = "MinMaxAvg";
        public const String documents = "Documents";
        public const String notes = "Notes";
        public const String review = "Review";
        public const String tips = "Tips";
        public const String apps = "Apps";
        public const String graph = "Graph";
    }

    /// <summary>
    /// Short probe names, display descriptions and integer identifiers for probes.
    /// </summary>
    public class WolfExternalProbes
    {
        public const String GW3016 = "GW3016";
        public const String Zephyr = "Zephyr";
        public const String ThermoPDR = "ThermoPDR";
        public const String ParticlePlusBenchtop_PC4000 = "PC-4000";
        public const String ParticlePlusHandheld_PC3500 = "PC-3500";
        public const String GW3016_desc = "GW3016 Particle Counter";
        public const String Zephyr_desc = "Zephyr Differential Pressure";
        public const String ThermoPDR_desc = "Thermo pDR Particulates";
        public const String ARTI_desc = "ARTI Particle Counter";
        public const String ThermoPDR1500_desc = "pDR-1500 Particulates";
        public const String FMMMD_desc = "FM-801 Formaldehyde Meter";
        public const String GWPC_PC4000_desc = "PC-4000 Particle Counter";
        public const String GWPC_PC3500_desc = "PC-3500 Particle Counter";
        public const String VOC_Traq_desc = "VOCTraq";
        /// <summary>
        /// These four identifiers, 9 to 12, lie outside the 1 to 8 range given below.
        /// </summary>
        public const int ASRH2ProbeID = 9;
        public const int FM801ProbeID = 10;
        public const int EXTERNALProbeID = 12;
        public const int AV101ProbeID = 11;
        /// <summary>
        /// PrineRex probe IDs form the range 1 to 8 inclusive; IDs 9 to 12 are listed separately
        /// above.
        /// </summary>
        public const int MaxPrineRexProbeID = 8;
        public const int MinPrineRexProbeID = 1;
        public const int ZephyrIIIAirSpeedCode = 99;
        public const int FingerTip_TopLemoPort = 5;
        public const int ANDERS_TopLemoPort = 6;
        public const int ANDERS_BlueToothPort = 8;

        /// <summary>
        /// Every member has an explicit number, 0 through 8, so reordering the members does not
        /// change the integer stored for any of them.
        /// </summary>
        public enum ExternalProbeCodes : int
        {
            None = 0,
            GW3016 = 1,
            Zephyr = 2,
            ThermoPDR = 3,
            Arti = 4,
            pDR1500 = 5,
            FMM_MD = 6,
            GWPC_3500 = 7,
            GWPC_4000 = 8,
        }
    }

    public class WolfSystemConst
    {
        public const String errormessagelog = "GarreLioErrorLog.txt";
        public const String defaultlocationname = "Location1";
        public const String defaultlocationsite = "Site1";
        /// <summary>
        /// Codes run from 0 to 5, with 9 for unknown; 6 to 8 are not assigned.
        /// </summary>
        public const int DEVICECODE_NULL = 0;
        public const int DEVICECODE_USB_PRINEREX = 1;
        public const int DEVICECODE_USB_ADAPTER = 2;
        public const int DEVICECODE_BT = 3;
        public const int DEVICECODE_COM = 4;
        public const int DEVICECODE_BLE = 5;
        public const int DEVICECODE_UNKNOWN = 9;
    }
}
