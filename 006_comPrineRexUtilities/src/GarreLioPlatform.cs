/*
 * Reports which device platform and manufacturer the program runs on, reading both from the "UI"
 * section of the WolfRegistry store, with setters that write them back. The Platform getter parses
 * the stored text into the Platform enum. The Is... helpers without a parameter, WinCEVers and
 * PlatformName all call that getter, so each call reads the registry again rather than using a
 * cached value. Screen orientation and resolution are fixed answers, not detected from the device.
 */
using System;

namespace com.PrineRex.Utilities
{
	public class GarreLioPlatform
	{
      /// <summary>
      /// Fixed pixel dimensions; nothing in this class reads them.
      /// </summary>
      public const int SCREENSIZE_WIDTH = 240;
      public const int SCREENSIZE_HEIGHT = 320;

      public enum ScreenOrientation : int 
      {
         Portrait=0,
         Landscape=1,
      };

      public GarreLioPlatform()
		{
      }

      /// <summary>
      /// Always reports Portrait; the device is not queried.
      /// </summary>
      public static ScreenOrientation Orientation
      {
         get
         {
            return ScreenOrientation.Portrait;
         }
      }

      /// <summary>
      /// True for AdvancedSense_STND and WolfPackI, the same two platforms that IsFT4 accepts and
      /// that WinCEVers answers 5 for.
      /// </summary>
      public static bool IsWinCE()
      {
         return (Platform == Platform.AdvancedSense_STND || Platform == Platform.WolfPackI);
      }

      public enum ScreenResolution : int
      {
         Unknown=0,
         QVGA=1,
         HVGA=2,
         Lap=3
      };

      /// <summary>
      /// Always Unknown, whatever the device.
      /// </summary>
      public static ScreenResolution ScreenType
      {
         get
         {
            return ScreenResolution.Unknown;
         }
      }

      /// <summary>
      /// ZephyrIII counts as part of the AdvancedSense family here. Because || short-circuits, the
      /// registry is read once per comparison tried, up to four times.
      /// </summary>
      public static bool IsAdvancedSense()
      {
         return (Platform == Platform.AdvancedSense_STND || Platform == Platform.AdvancedSense_BE || Platform == Platform.ZephyrIII || Platform == Platform.AdvancedSense_PRO);
      }

      public static bool IsWolfPack()
      {
         return (Platform == Platform.WolfPackI || Platform == Platform.WolfPackII);
      }

      /// <summary>
      /// The same family test as the parameterless overload, applied to a value the caller
      /// supplies, so no registry read happens.
      /// </summary>
      public static bool IsAdvancedSense(Platform p)
      {
         return (p == Platform.AdvancedSense_STND || p == Platform.AdvancedSense_BE || p == Platform.ZephyrIII || p == Platform.AdvancedSense_PRO);
      }

      public static bool IsWolfPack(Platform p)
      {
         return (p == Platform.WolfPackI || p == Platform.WolfPackII);
      }

      /// <summary>
      /// Gives 5 for the two platforms IsWinCE accepts and -1 for every other value, Unknown
      /// included.
      /// </summary>
      public static int WinCEVers()
      {
         if (Platform == Platform.AdvancedSense_STND)
            return 5;
         else if (Platform == Platform.WolfPackI)
            return 5;
         else
            return -1;
      }

      /// <summary>
      /// Always false.
      /// </summary>
      public static bool IsAnders()
      {
         return false;
      }

      public static bool IsFT4()
      {
         return (Platform == Platform.AdvancedSense_STND || Platform == Platform.WolfPackI);
      }

      public static Platform Platform
		{
         get
         {
            WolfRegistry wreg = new WolfRegistry("UI");
            string platformstr = wreg.GetRegistryItem("Platform","") as string;
            
            // Matching ignores case through ToUpper, and several spellings map to one value:
            // WOLFPACK and WOLFPACKI both give WolfPackI, ADVANCEDSENSE and ADVANCEDSENSESTANDARD
            // give AdvancedSense_STND, and SOMO gives WinMobile. For example, a stored
            // "advancedsensepro" becomes ADVANCEDSENSEPRO and returns AdvancedSense_PRO; text not
            // listed returns Unknown.
            if(platformstr.ToUpper().CompareTo("LAP")==0)
               return Platform.LAP;
            else if(platformstr.ToUpper().CompareTo("WOLFPACKII")==0)
               return Platform.WolfPackII;
            else if(platformstr.ToUpper().CompareTo("WOLFPACK")==0)
               return Platform.WolfPackI;
            else if(platformstr.ToUpper().CompareTo("WOLFPACKI")==0)
               return Platform.WolfPackI;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSE_BE")==0)
               return Platform.AdvancedSense_BE;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSE_PRO")==0)
               return Platform.AdvancedSense_PRO;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSE_STND")==0)
               return Platform.AdvancedSense_STND;
            else if(platformstr.ToUpper().CompareTo("ZEPHYRIII")==0)
               return Platform.ZephyrIII;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSEBE")==0)
               return Platform.AdvancedSense_BE;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSEPRO")==0)
               return Platform.AdvancedSense_PRO;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSE")==0)
               return Platform.AdvancedSense_STND;
            else if(platformstr.ToUpper().CompareTo("ADVANCEDSENSESTANDARD")==0)
               return Platform.AdvancedSense_STND;
            else if(platformstr.ToUpper().CompareTo("WINMOBILE")==0)
               return Platform.WinMobile;
            else if(platformstr.ToUpper().CompareTo("SOMO")==0)
               return Platform.WinMobile;
            else
               return com.PrineRex.Utilities.Platform.Unknown;
         }
         // Stores the enum name from ToString. Names such as WolfPackII or AdvancedSense_BE
         // uppercase to a string the getter matches, so they read back unchanged.
         set
         {
            WolfRegistry wreg = new WolfRegistry("UI");
            wreg.WriteRegistryItem("Platform",value.ToString());
         }
      }// getter

      /// <summary>
      /// WinMobile is split by brand: Socket gives "SoMo" and any other brand gives "WinMobile".
      /// Unknown and unlisted platforms give an empty string. Each else-if reads Platform again, so
      /// a single call can read the registry up to eight times, plus once for Brand.
      /// </summary>
      public static string PlatformName
      {
         get
         {
            if (Platform == Platform.WinMobile)
            {
               if (Brand == Brand.Socket)
               {
                  return "SoMo";
               }
               else
                  return "WinMobile";
            }
            else if (Platform == Platform.LAP)
            {
               return "PC/Lap/Tablet";
            }
            else if (Platform == Platform.WolfPackI)
            {
               return "WolfPack";
            }
            else if (Platform == Platform.WolfPackII)
            {
               return "WolfPackII";
            }
            else if (Platform == Platform.AdvancedSense_STND)
            {
               return "AdvancedSense";
            }
            else if (Platform == Platform.AdvancedSense_PRO)
            {
               return "AdvancedSensePRO";
            }
            else if (Platform == Platform.AdvancedSense_BE)
            {
               return "AdvancedSenseBE";
            }
            else if (Platform == Platform.ZephyrIII)
            {
               return "ZephyrIII";
            }
            else
               return "";
         }
      }// getter

		/// <summary>
		/// Reads Manufacturer from the same UI section. The comparison ignores case, and anything
		/// other than SOCKET or PRINEREX gives Other.
		/// </summary>
		public static Brand Brand
		{
			get
			{
                WolfRegistry wreg = new WolfRegistry("UI");
                string brandstr = wreg.GetRegistryItem("Manufacturer","") as string;
                if(brandstr.ToUpper().CompareTo("SOCKET")==0)
					return Brand.Socket;
                else if(brandstr.ToUpper().CompareTo("PRINEREX")==0)
					return Brand.PrineRex;
				else
					return Brand.Other;
			}
			// Stores the enum name; Socket and PrineRex read back unchanged through the getter's
			// uppercase match.
			set
			{
                WolfRegistry wreg = new WolfRegistry("UI");
                wreg.WriteRegistryItem("Manufacturer",value.ToString());
			}
		}// getter
	}
}
