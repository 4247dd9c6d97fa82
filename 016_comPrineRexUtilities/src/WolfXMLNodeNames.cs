/*
 * Upper-case XML element names for channel statistics (average, reading, min, max) and for
 * discovery lists of probes and ports. XML names are case-sensitive, so these must match exactly.
 */
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfXMLNodeNames.
	/// </summary>
	public class WolfXMLNodeNames
	{
	  public const string channel = "CHANNEL";
 	   public const string average = "AVERAGE";
 	   public const string reading = "READING";
 	   public const string min = "MIN";
 	   public const string max = "MAX";
 

		// WolfLog
		public const string statistics = "STATISTICS";
		// DISCOVERY
		public const string probes = "PROBES";
		public const string ports = "PORTS";
		public WolfXMLNodeNames()
		{
		}
	}
}
