/*
 * Reads and writes experiment settings as values under a per-user registry key, and GetKey opens
 * that key afresh on every read or write.
 */
using Microsoft.Win32;

namespace com.PrineRex.Analysis
{
	public class ExperimentRegistry
	{
		public ExperimentRegistry()
		{
			
		}

		public static RegistryKey GetKey()
		{
			try
			{
				// Every call opens HKCU\SOFTWARE\PrineRex\GarreLio_PC\Experiment for writing and
				// creates any missing level. The keys are never closed here. Null means some step
				// failed.
				RegistryKey conew = Registry.CurrentUser.OpenSubKey("SOFTWARE",true);
				RegistryKey ro = conew.OpenSubKey("PrineRex",true);
				if (ro == null)
				{
					conew.CreateSubKey("PrineRex");
					ro = conew.OpenSubKey("PrineRex",true);
				}
				RegistryKey wskey = ro.OpenSubKey("GarreLio_PC",true);
				if (wskey == null)
				{
					ro.CreateSubKey("GarreLio_PC");
					wskey = ro.OpenSubKey("GarreLio_PC",true);
				}
				RegistryKey ek = wskey.OpenSubKey("Experiment",true);
				if (ek == null)
				{
					wskey.CreateSubKey("Experiment");
					ek = wskey.OpenSubKey("Experiment",true);
				}
				return ek;
			}
			catch
			{
				return null;
			}
		}

		public static object GetItem(string name, object def)
		{
			try
			{ 
				RegistryKey rk = GetKey();
				if (rk != null)
				{
					// A missing value is written with the default, so the first read seeds the
					// registry and later reads return the stored value.
					object o = rk.GetValue(name);
					if (o == null)
					{
						rk.SetValue(name,def);
						return def;
					}
					else
					{
						return o;
					}
				}
				else
				{
					// With no key, or after any registry error, the caller gets the default.
					return def;
				}
			}
			catch
			{
				return def;
			}
		}

		public static void WriteItem(string name, object val)
		{
			try
			{ 
				RegistryKey rk = GetKey();
				if (rk != null)
				{
					// Failures are swallowed, so callers get no sign that a write did not happen.
					rk.SetValue(name,val);
				}
			}
			catch
			{
			}
		}
	}
}
