/*
 * Stores five per-feature permission flags in the registry under "OEM" and honours them only while
 * an OEM vendor ID is set. Each getter first checks OEMManager.HasOEMVendorID and returns true
 * without touching the registry when the ID is "0000"; otherwise it reads the stored bool, which
 * also defaults to true when absent. Setters write unconditionally, so values saved by OEMManager
 * while loading its ".sxm" file take effect only once a vendor ID is present.
 */
using com.PrineRex.Shared;

namespace com.PrineRex.Utilities
{
    public class OEMPopUpMenuControl
    {
        public static bool PopUpMenuAllowed
        {
            get
            {
                // With no vendor the feature is always allowed, whatever value an earlier setter
                // call stored.
                if (!OEMManager.HasOEMVendorID)
                {
                    return true;
                }

                WolfRegistry wr = new WolfRegistry("OEM");
                return wr.GetRegistryBool("OEMpopupmenuallowed", true);
            }
            set
            {
                WolfRegistry wr = new WolfRegistry("OEM");
                wr.WriteRegistryItem("OEMpopupmenuallowed", value);
            }
        }

        public static bool ChangeUnitAllowed
        {
            get
            {
                if (!OEMManager.HasOEMVendorID)
                {
                    return true;
                }

                WolfRegistry wr = new WolfRegistry("OEM");
                // The registry entry names differ from the ".sxm" names that feed these setters;
                // for example "allowchangeunit" arrives here as "OEMchangeunitsallowed".
                return wr.GetRegistryBool("OEMchangeunitsallowed", true);
            }
            set
            {
                WolfRegistry wr = new WolfRegistry("OEM");
                wr.WriteRegistryItem("OEMchangeunitsallowed", value);
            }
        }

        public static bool SensorTipsAllowed
        {
            get
            {
                if (!OEMManager.HasOEMVendorID)
                {
                    return true;
                }

                WolfRegistry wr = new WolfRegistry("OEM");
                return wr.GetRegistryBool("OEMsensortipsallowed", true);
            }
            set
            {
                WolfRegistry wr = new WolfRegistry("OEM");
                wr.WriteRegistryItem("OEMsensortipsallowed", value);
            }
        }

        public static bool SetAlarmsAllowed
        {
            get
            {
                if (!OEMManager.HasOEMVendorID)
                {
                    return true;
                }

                WolfRegistry wr = new WolfRegistry("OEM");
                return wr.GetRegistryBool("OEMsetalarmsallowed", true);
            }
            set
            {
                WolfRegistry wr = new WolfRegistry("OEM");
                wr.WriteRegistryItem("OEMsetalarmsallowed", value);
            }
        }

        public static bool DisableParamsAllowed
        {
            get
            {
                if (!OEMManager.HasOEMVendorID)
                {
                    return true;
                }

                WolfRegistry wr = new WolfRegistry("OEM");
                return wr.GetRegistryBool("OEMdisableparamallowed", true);
            }
            set
            {
                WolfRegistry wr = new WolfRegistry("OEM");
                wr.WriteRegistryItem("OEMdisableparamallowed", value);
            }
        }

    }
}
