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

        public static double GetRegistryDouble(string key, string name, double def)
        {
            string d = (string)GetRegistryItem(key, name, "");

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
                    String num = d.ToString();


                    obj.SetValue(name, num);
                }
            }
            catch
            {
            }
        }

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

                RegistryValueKind valuekind = obj.GetValueKind(entry);
                return ((valuekind == RegistryValueKind.String) || (valuekind == RegistryValueKind.DWord));

            }
            catch
            {
                return false;
            }
        }	
	

	}
}
