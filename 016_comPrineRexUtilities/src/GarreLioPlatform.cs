/*
 * Reads and writes the device platform and brand as strings under the "UI" section of
 * WolfRegistry, and answers platform questions from those strings. Every platform test goes
 * through the Platform property: IsWinCE, IsWolfPack, PlatformName and the rest all use it. That
 * property re-reads the registry on each access, so nothing is cached and a write through its
 * setter is seen by the next call. Screen orientation comes from the primary screen's bounds,
 * while the screen resolution is a fixed value.
 */
using System;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    public enum Platform
    {
        LAP = 0,
        WinMobile = 1,
        WolfPackI = 2,
        AdvancedSense_STND = 3,
        Unknown = 4,
        AdvancedSense_PRO = 5,
        AdvancedSense_BE = 6,
        ZephyrIII = 7,
        WolfPackII = 8,
        // The names the report wizard uses for the equipment it finds: values of their own, as the
        // wizard matches these names (ToString) against equipment model numbers.
        Custom = 9, Laptop = 10, WolfPack = 11, ADS1000 = 12, ADS1000_BE = 13, ADS1000_Pro = 14
    };

    public enum Brand
    {
        Socket = 0,
        PrineRex = 1,
        Other = 2,
        SmartMedic = 3
    }
    public class GarreLioPlatform
    {

        public const int SCREENSIZE_WIDTH = 240;
        public const int SCREENSIZE_HEIGHT = 320;

        public enum ScreenOrientation
        {
            Portrait = 0,
            Landscape = 1
        }

        public enum ScreenResolution
        {
            Unknown = 0,
            QVGA = 1,
            HVGA = 2,
            Lap = 3
        };

        public GarreLioPlatform()
        {
         
        }

        /// <summary>
        /// Compares the primary screen's bounds: a 240x320 screen is Portrait, but a square screen
        /// falls to Landscape because only a strictly greater height counts.
        /// </summary>
        public static ScreenOrientation Orientation
        {
            get {
                int height = Screen.PrimaryScreen.Bounds.Height;
                int width = Screen.PrimaryScreen.Bounds.Width;
                if (height > width)
                {
                    return ScreenOrientation.Portrait;
                }
                return ScreenOrientation.Landscape;
            }
        }

        /// <summary>
        /// True for AdvancedSense_STND and WolfPackI, the same two platforms that IsFT4 and
        /// WinCEVers pick out.
        /// </summary>
        public static bool IsWinCE()
        {
            if (Platform == Platform.AdvancedSense_STND || Platform == Platform.WolfPackI)
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Always Lap; no screen measurement is made.
        /// </summary>
        public static ScreenResolution ScreenType
        {
            get {

                return ScreenResolution.Lap;
            }
        }

        /// <summary>
        /// Each comparison reads Platform again, so a ZephyrIII device costs up to four registry
        /// reads; the overload taking a Platform tests a value already in hand without touching the
        /// registry.
        /// </summary>
        public static bool IsAdvancedSense()
        {
            if (Platform == Platform.AdvancedSense_STND || Platform == Platform.AdvancedSense_BE
                || Platform == Platform.ZephyrIII || Platform == Platform.AdvancedSense_PRO)
            {
                return true;
            }
            return false;
        }

        public static bool IsWolfPack()
        {
            if (Platform == Platform.WolfPackI || Platform == Platform.WolfPackII)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Same set as IsAdvancedSense() but applied to a given value, with no registry access.
        /// </summary>
        public static bool IsAdvancedSense(Platform p)
        {
            if (p == Platform.AdvancedSense_STND || p == Platform.AdvancedSense_BE
                || p == Platform.ZephyrIII || p == Platform.AdvancedSense_PRO)
            {
                return true;
            }
            return false;
        }

        public static bool IsWolfPack(Platform p)
        {
            if (p == Platform.WolfPackI || p == Platform.WolfPackII)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns 5 for the two platforms IsWinCE accepts and -1 for every other platform.
        /// </summary>
        public static int WinCEVers()
        {
            if (Platform == Platform.AdvancedSense_STND || Platform == Platform.WolfPackI)
            {
                return 5;
            }
            return -1;
        }

        /// <summary>
        /// Constant false whatever the platform.
        /// </summary>
        public static bool IsAnders()
        {
            return false;
        }
        public static bool IsFT4()
        {
            if (Platform == Platform.AdvancedSense_STND || Platform == Platform.WolfPackI)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Matching is case-insensitive through ToUpper, and several spellings map to one value:
        /// WOLFPACK and WOLFPACKI both give WolfPackI, and ADVANCEDSENSE, ADVANCEDSENSESTANDARD and
        /// ADVANCEDSENSE_STND all give AdvancedSense_STND. An empty or unrecognised string gives
        /// Unknown.
        /// </summary>
        public static Platform Platform
        {
            get
            {
                WolfRegistry reg = new WolfRegistry("UI");
                String str = (string)reg.GetRegistryItem("Platform", "");
                if (str.ToUpper().CompareTo("LAP") == 0)
                {
                    return Platform.LAP;
                }
                if (str.ToUpper().CompareTo("WOLFPACKII") == 0)
                {
                    return Platform.WolfPackII;
                }
                if (str.ToUpper().CompareTo("WOLFPACK") == 0)
                {
                    return Platform.WolfPackI;
                }
                if (str.ToUpper().CompareTo("WOLFPACKI") == 0)
                {
                    return Platform.WolfPackI;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSE_BE") == 0)
                {
                    return Platform.AdvancedSense_BE;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSE_PRO") == 0)
                {
                    return Platform.AdvancedSense_PRO;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSE_STND") == 0)
                {
                    return Platform.AdvancedSense_STND;
                }
                if (str.ToUpper().CompareTo("ZEPHYRIII") == 0)
                {
                    return Platform.ZephyrIII;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSEBE") == 0)
                {
                    return Platform.AdvancedSense_BE;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSEPRO") == 0)
                {
                    return Platform.AdvancedSense_PRO;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSE") == 0)
                {
                    return Platform.AdvancedSense_STND;
                }
                if (str.ToUpper().CompareTo("ADVANCEDSENSESTANDARD") == 0)
                {
                    return Platform.AdvancedSense_STND;
                }
                if (str.ToUpper().CompareTo("WINMOBILE") == 0)
                {
                    return Platform.WinMobile;
                }
                if (str.ToUpper().CompareTo("SOMO") == 0)
                {
                    return Platform.WinMobile;
                }
                return Platform.Unknown;
            }
            // Writes the enum name, e.g. AdvancedSense_BE, which the getter reads back to the same
            // value; members the getter has no string for, such as Custom or ADS1000, are stored
            // but read back as Unknown.
            set
            {
                WolfRegistry reg = new WolfRegistry("UI");
                reg.WriteRegistryItem("Platform", value.ToString());
            }
        }

        /// <summary>
        /// Each branch re-reads Platform, and the WinMobile case also reads Brand to choose between
        /// two display names. Platforms with no branch, including Unknown and the report-wizard
        /// members, give an empty string.
        /// </summary>
        public static string PlatformName
        {
            get {
                if (Platform == Platform.WinMobile)
                {
                    if (Brand == Brand.Socket)
                    {
                        return @"SoMo";
                    }
                    else
                    {
                        return @"WinMobile";
                    }
                }
                if (Platform == Platform.LAP)
                {
                    return "PC/Lap/Tablet";
                }
                if (Platform == Platform.WolfPackI)
                {
                    return "WolfPack";
                }
                if (Platform == Platform.WolfPackII)
                {
                    return "WolfPackII";
                }
                if (Platform == Platform.AdvancedSense_STND)
                {
                    return "AdvancedSense";     
                }

                if (Platform == Platform.AdvancedSense_PRO)
                {
                    return "AdvancedSensePRO";
                }

                if (Platform == Platform.AdvancedSense_BE)
                {
                    return "AdvancedSenseBE";
                }
                

                if (Platform == Platform.ZephyrIII)
                {
                    return "ZephyrIII";
                }

                return "";
            }
        }
        /// <summary>
        /// Only two manufacturer strings are recognised, case-insensitively; anything else,
        /// including an empty value, gives Other.
        /// </summary>
        public static Brand Brand
        {
            get
            {
                WolfRegistry reg = new WolfRegistry("UI");
                String str = (string)reg.GetRegistryItem("Manufacturer", "");
                if (str.ToUpper().CompareTo("SOCKET") == 0)
                {
                    return Brand.Socket;
                }
                if (str.ToUpper().CompareTo("PRINEREX") == 0)
                {
                    return Brand.PrineRex;
                }
                return Brand.Other;
            }
            // Stores the enum name, so a Brand whose name the getter does not test reads back as
            // Other.
            set
            {
                WolfRegistry reg = new WolfRegistry("UI");
                reg.WriteRegistryItem("Manufacturer", value.ToString());
            }
        }

    }
}
