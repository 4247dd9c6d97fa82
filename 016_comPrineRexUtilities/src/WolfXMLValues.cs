/*
 * Lower-case value strings: ok, low, critical, ready and error. Text comparisons against them are
 * case-sensitive unless the input is lower-cased first.
 */
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfXMLValues.
	/// </summary>
	public class WolfXMLValues
	{
		public const string ok = "ok";
		public const string low = "low";
		public const string critical = "critical";
		public const string ready = "ready";
		public const string error = "error";


		public WolfXMLValues()
		{
		}
	}
}
