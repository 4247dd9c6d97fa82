/*
 * Thin helpers over Microsoft.Win32 registry keys. They open a writable key up to three levels
 * below HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE, read a value and seed it with a default when it
 * is absent, and write values.
 */
using System;
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
    public class SystemRegistry
    {
        public SystemRegistry()
        {
        }


        /// <summary>
        /// A missing value is written back as def before it is returned, so later reads find the
        /// default; RegistryKey.SetValue throws when def is null.
        /// </summary>
        public object GetRegistryItem(RegistryKey key, string name, object def)
        {
            object data = key.GetValue(name);
            if (data == null)
            {
                key.SetValue(name, def);
                return def;
            }
            return data;
        }

        public void WriteRegistryItem(RegistryKey key, string name, object val)
        {
            key.SetValue(name, val);
        }

        /// <summary>
        /// Chosen for int arguments; stores a DWORD and ignores any write failure, whereas the
        /// object overload lets exceptions through.
        /// </summary>
        public void WriteRegistryItem(RegistryKey key, string name, int val)
        {
            try
            {
                key.SetValue(name, val, RegistryValueKind.DWord);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Each non-null subkey name descends one level; once a level is missing the key becomes
        /// null and the remaining levels are skipped, so callers must check the result for null.
        /// </summary>
        public RegistryKey GetCUKey(string name, string sub1, string sub2, string sub3)
        {
            RegistryKey key = Registry.CurrentUser.OpenSubKey(name, true);
            if (sub1 != null && key != null)
            {
                key = key.OpenSubKey(sub1, true);
            }
            if (sub2 != null && key != null)
            {
                key = key.OpenSubKey(sub2, true);
            }
            if (sub3 != null && key != null)
            {
                key = key.OpenSubKey(sub3, true);
            }
            return key;
        }

        public RegistryKey GetLMKey(string name, string sub1, string sub2, string sub3)
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(name, true);
            if (sub1 != null && key != null)
            {
                key = key.OpenSubKey(sub1, true);
            }
            if (sub2 != null && key != null)
            {
                key = key.OpenSubKey(sub2, true);
            }
            if (sub3 != null && key != null)
            {
                key = key.OpenSubKey(sub3, true);
            }
            return key;
        }
    }
}
