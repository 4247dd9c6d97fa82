/*
 * Reads, writes and deletes values under HKEY_CURRENT_USER, catching exceptions and reporting
 * failure as a default value, null or false. The generic methods open keys through GetKey, which
 * never creates them, so writes to a missing key are silently dropped. The RENTALIX helpers build
 * a path under RENTALIXKEY and create it first through RENTALIXKey, so their writes land even when
 * the key did not exist.
 */
using System;
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Summary description for RegistryRelated.
    /// </summary>
    public class RegistryRelated
    {

        public RegistryRelated()
        {

        }

        /// <summary>
        /// Reads the value as text. Empty text, including the "" that GetRegistryItem writes for an
        /// absent value, returns def, and so does any text for which Parser.AutoSenseDouble throws.
        /// </summary>
        public static double GetRegistryDouble(string key, string name, double def)
        {
            string d = Convert.ToString(GetRegistryItem(key, name, ""));

            double ret;
            if (d.Length > 0)
            {
                try
                {
                    ret = Parser.AutoSenseDouble(d);
                }
                catch
                {
                    ret = def;
                }
            }
            else
                return def;

            return ret;
        }

        /// <summary>
        /// When the key exists but the value does not, def is written into the key and then
        /// returned, so a read can create entries. A missing key returns def without creating
        /// anything.
        /// </summary>
        public static object GetRegistryItem(string keyname, string name, object def)
        {
            try
            {
                RegistryKey obj =  GetKey(keyname);
                
                if (obj != null)
                {
                    object ret = obj.GetValue(name);
                    if (ret == null)
                    {
                        // A null def makes SetValue throw, and the catch then returns that null
                        // def.
                        obj.SetValue(name, def);
                        return def;
                    }
                    else
                        return ret;
                }
                return def;

            }
            catch
            {
                return def;
            }
        }

        public static void WriteRegistryItem(string keyname, string name, object val)
        {
            try
            {
                RegistryKey obj = GetKey(keyname);
                if (obj != null)
                {
                    obj.SetValue(name, val);
                }
            }
            catch
            {
            }
        }

        public static void WriteRegistryDouble(string keyname, string name, double d)
        {
            try
            {
                RegistryKey obj = GetKey(keyname);
                if (obj != null)
                {
                    // Stored as a string in the current culture's number format, not as a registry
                    // number type.
                    String num = d.ToString();


                    obj.SetValue(name, num);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens the sub key writable, returning null when it is absent or cannot be opened;
        /// callers treat null as a no-op or a failure.
        /// </summary>
        protected static RegistryKey GetKey(string keyname)
        {
            try
            {
                return Registry.CurrentUser.OpenSubKey(keyname, true);

            }
            catch
            {
                return null;
            }
        }

        public static bool DeleteAllEntries(string keyname)
        {
            try
            {
                RegistryKey obj = GetKey(keyname);
                if (obj != null)
                {
                    // Removes values only and leaves sub keys in place. Returns true even when the
                    // key held no values.
                    string[] l = obj.GetValueNames();
                    if (l != null)
                    {
                        foreach (string s in l)
                        {
                            obj.DeleteValue(s, false);
                        }
                        return true;
                    }
                }
            }
            catch
            {
            }
            return false;
        }

        public static bool DeleteEntry(string keyname, string name)
        {
            try
            {
                RegistryKey obj = GetKey(keyname);
                if (obj != null)
                {
                    // With throwOnMissing false an absent value is not an error, so true means the
                    // key existed, not that a value was removed.
                    obj.DeleteValue(name, false);
                    return true;
                }
            }
            catch
            {
            }
            return false;

        }

        public static bool CreateKey(String key)
        {
            try
            {
                // CreateSubKey also opens an existing key, so true means the key exists now, not
                // that it is new.
                RegistryKey obj = Registry.CurrentUser.CreateSubKey(key);
                if (obj == null)
                    return false;
                return true;

            }
            catch
            {
                return false;
            }
        }

        public static bool TestForKey(string key)
        {
            try
            {
                // The key is opened writable, so a key that exists but cannot be written reports
                // false.
                RegistryKey obj = Registry.CurrentUser.OpenSubKey(key, true);
                if (obj == null)
                    return false;
                return true;

            }
            catch
            {
                return false;
            }
        }

        public static bool TestForEntry(string key, string entry)
        {
            try
            {
                RegistryKey obj = Registry.CurrentUser.OpenSubKey(key, true);
                if (obj == null)
                    return false;

                // GetValueKind throws for an absent value, giving false. Only string and DWORD
                // values count, so a binary or QWORD value also reports false.
                RegistryValueKind valuekind = obj.GetValueKind(entry);
                return ((valuekind == RegistryValueKind.String) || (valuekind == RegistryValueKind.DWord));

            }
            catch
            {
                return false;
            }
        }	
	


        /// <summary>The program's own settings key (HKCU); its sub keys hold grouped items.</summary>
        public const string RENTALIXKEY = @"SOFTWARE\PrineRex\GarreLioPC";

        public static object GetRENTALIXRegistryItem(string name, object def)
        {
            return GetRENTALIXRegistryItem(name, "", def);
        }

        public static object GetRENTALIXRegistryItem(string name, string sub, object def)
        {
            // A null path means the key could not be created, and def is returned without touching
            // the registry.
            string key = RENTALIXKey(sub);
            return key == null ? def : GetRegistryItem(key, name, def);
        }

        public static void WriteRENTALIXRegistryItem(string name, object val)
        {
            WriteRENTALIXRegistryItem(name, "", val);
        }

        public static void WriteRENTALIXRegistryItem(string name, string sub, object val)
        {
            string key = RENTALIXKey(sub);
            if (key != null) WriteRegistryItem(key, name, val);
        }

        /// <summary>Reads a number kept under the program key's sub key keyname; null when none is stored.</summary>
        public static object Blob1(string keyname, string name)
        {
            try
            {
                // Opened read-only and never created, so this returns null when the key is
                // missing. The value comes back as stored, e.g. the string "42" after _Blob1 wrote
                // 42.
                RegistryKey obj = Registry.CurrentUser.OpenSubKey(RENTALIXKEY + "\\" + keyname, false);
                return obj == null ? null : obj.GetValue(name);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>Stores a number under the program key's sub key keyname (read back by Blob1).</summary>
        public static void _Blob1(string keyname, string name, long val)
        {
            string key = RENTALIXKey(keyname);
            if (key != null) WriteRegistryItem(key, name, val.ToString());
        }

        /// <summary>
        /// Builds RENTALIXKEY, or RENTALIXKEY plus "\" and sub, e.g. sub "Probe" gives RENTALIXKEY
        /// + "\Probe". It creates the key chain if needed and releases the handle at once,
        /// returning null if creation fails.
        /// </summary>
        static string RENTALIXKey(string sub)
        {
            try
            {
                string key = (sub == null || sub.Length == 0) ? RENTALIXKEY : RENTALIXKEY + "\\" + sub;
                using (RegistryKey k = Registry.CurrentUser.CreateSubKey(key)) { }
                return key;
            }
            catch
            {
                return null;
            }
        }
	}
}
