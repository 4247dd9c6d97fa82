/*
 * Thin helpers over Microsoft.Win32 registry keys that the caller opens and passes in. They read a
 * value and write back a default when it is missing, write values, and walk up to three writable
 * subkeys below the current-user or local-machine hive.
 */
using System;
using Microsoft.Win32;
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for SystemRegistry.
	/// </summary>
	/// 
	public class SystemRegistry
	{
		
		public SystemRegistry()
		{
		}

		/// <summary>
		/// Reads name from key. When the value is missing, def is stored there first, so the next
		/// read finds it. Exceptions from the key are not caught.
		/// </summary>
		public object GetRegistryItem(RegistryKey key, string name, object def)
		{
			object item =  key.GetValue(name);
			if(item == null)
			{
				key.SetValue(name, def);
				return def;
			}
			else
			{
				return item;
			}
		}

		public void WriteRegistryItem(RegistryKey key, string name, object val)
		{
			key.SetValue(name, val);
		}

		public void WriteRegistryItem(RegistryKey key, string name, int val)
		{
			// Forces a DWORD value type and swallows any failure. The object overload instead lets
			// SetValue pick the type and passes exceptions up.
			try
			{
				key.SetValue(name, val, RegistryValueKind.DWord);
			}
			catch(Exception)
			{
			}
		}

		/// <summary>
		/// Each non-null sub name opens one deeper writable level, and a null skips that level. A
		/// missing level yields null, and asking for a further level after that throws.
		/// </summary>
		public RegistryKey GetCUKey(string name, string sub1, string sub2, string sub3)
		{
			RegistryKey key = Registry.CurrentUser.OpenSubKey(name, true);
			if(sub1!=null)key = key.OpenSubKey(sub1, true);
			if(sub2!=null)key = key.OpenSubKey(sub2, true);
			if(sub3!=null)key = key.OpenSubKey(sub3, true);
			return key;
		}

		public RegistryKey GetLMKey(string name, string sub1, string sub2, string sub3)
		{
			RegistryKey key = Registry.LocalMachine.OpenSubKey(name, true);
			if(sub1!=null)key = key.OpenSubKey(sub1, true);
			if(sub2!=null)key = key.OpenSubKey(sub2, true);
			if(sub3!=null)key = key.OpenSubKey(sub3, true);
			return key;
		}
	}
}
