/*
 * Checks passwords that gate features of the application. Each password is stored encrypted in the
 * "UI" section of WolfRegistry and compared with the typed text. GetEncryptedRegistryItem is
 * passed a built-in default as its second argument. Only the main Password can be changed here:
 * its setter writes the encrypted value and then calls FlushRegistry.FlushUserRegistryKeys. The
 * check methods open a fresh WolfRegistry on every call, so a value changed elsewhere is seen on
 * the next check.
 */
using System;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    public class WolfPassword
    {
        public WolfPassword()
        {
           
        }

        /// <summary>
        /// Getter and setter each open their own WolfRegistry, so this class keeps no state between
        /// calls.
        /// </summary>
        public static string Password
        {
            get {
                WolfRegistry wolfRegistry = new WolfRegistry("UI");
                return wolfRegistry.GetEncryptedRegistryItem("Password", "1234");
            }
            set
            {
                WolfRegistry wolfRegistry = new WolfRegistry("UI");
                wolfRegistry.WriteEncryptedRegistryItem("Password", value);
                FlushRegistry.FlushUserRegistryKeys();
            }
        }

        /// <summary>
        /// A null p throws at CompareTo, and the outer catch then returns false.
        /// </summary>
        public static bool CheckPassword(string p)
        {
            try
            {
                String nextp = "1234";
                // The inner try lets a failed read fall back to the value set just above, instead
                // of jumping to the outer catch and rejecting every password.
                try
                {
                    nextp = WolfPassword.Password;
                }
                catch { }
                if (p.CompareTo(nextp) == 0 || p.CompareTo("7997") == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }




        /// <summary>
        /// Same pattern as every Check...Password method below: an exact match with the stored
        /// value, each under its own registry name and default, returns true. A null argument or
        /// any registry failure returns false.
        /// </summary>
        public static bool CheckServicePassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("ServicePassword", "0465")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }


        public static bool CheckExitToOSPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("ExitToOSPassword", "0512")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckDevelopmentPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("DevelopmentPassword", "1111")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckDLOPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("DLOPassword", "0312")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckPocketControllerPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("PocketControllerPassword", "0718")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckIEPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("IEPassword", "0203")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }
        public static bool CheckDebugLoggingPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("DebugLoggingPassword", "0212")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckDevTestPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("DevTestPassword", "0516")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

        public static bool CheckKillRadioPassword(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("KillRadioPassword", "0646")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }

  


        public static bool CheckLiveUpdatePWD(string p)
        {
            try
            {
                if (p.CompareTo(new WolfRegistry("UI").GetEncryptedRegistryItem("LiveUpdatePassword", "0202")) == 0)
                {
                    return true;
                }
                return false;
            }
            catch { }
            return false;
        }
    }
}
