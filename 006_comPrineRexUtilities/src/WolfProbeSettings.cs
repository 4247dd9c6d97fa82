/*
 * Probe search and sensor options are kept in the "Probe" registry subsystem through WolfRegistry.
 * Save and Load map them to one Sub element of an XML settings document.
 */
using System.Xml;
using System.Collections.Specialized;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfSettings.		// class to hold the WolfSettings registry entries
	/// </summary>
    ///

	public class WolfProbeSettings: WolfRegistry
	{


		public WolfProbeSettings():base("Probe")
		{

		}
		
		public int SearchExternalProbes
		{
			set
			{
				WriteRegistryItem("SearchExternalProbes", (object)value);
			}
			get
			{
				return (int)GetRegistryItem("SearchExternalProbes", (int)0);
			}
		}
		public bool ASRH2Enabled
		{
			get
			{
				// Uses the base bool helpers, which store 1 or 0; the default here is false.
				return GetRegistryBool("ASRH2Enabled", false);
			}
			set
			{
				WriteRegistryItem("ASRH2Enabled", value);
			}
		}
		public int SearchHCHOProbes
		{
			set
			{
				WriteRegistryItem("SearchHCHOProbes", (object)value);
			}
			get
			{
				return (int)GetRegistryItem("SearchHCHOProbes", (int)0);
			}
		}
		public bool BarometricCompensationEnabled
		{
			get
			{
				// Defaults to true when the value is missing.
				return GetRegistryBool("BarometricCompensationEnabled", true);
			}
			set
			{
				WriteRegistryItem("BarometricCompensationEnabled", value);
			}
		}


		public void Save(XmlDocument xml)
		{
			NameValueCollection nv = new NameValueCollection();
			nv.Add("SearchExternalProbes", SearchExternalProbes.ToString());
			nv.Add("SearchHCHOProbes", SearchHCHOProbes.ToString());
			nv.Add("ASRH2Enabled", ASRH2Enabled.ToString());
			nv.Add("BarometricCompensationEnabled", BarometricCompensationEnabled.ToString());

			Save(xml, nv);
		}
		public void Load(XmlDocument xml)
		{
			
			// A missing or unparsable item stops the remaining assignments, and the earlier ones
			// stay written.
			NameValueCollection nv = base.Load(xml);
			try
			{
				SearchExternalProbes = int.Parse(nv["SearchExternalProbes"]);
				SearchHCHOProbes = int.Parse(nv["SearchHCHOProbes"]);
				ASRH2Enabled = bool.Parse(nv["ASRH2Enabled"]);
				
				BarometricCompensationEnabled = bool.Parse(nv["BarometricCompensationEnabled"]);
			}
			catch{};
		}
	}
}
