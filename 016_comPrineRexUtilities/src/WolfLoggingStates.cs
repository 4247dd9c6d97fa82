/*
 * Three lower-case logging state strings: logging, idle and error.
 */
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Defines logging states
	/// </summary>
	public class WolfLoggingStates
	{
	  public const string logging = "logging";
      public const string idle = "idle";
     public const string error = "error";
		public WolfLoggingStates()
		{
		}
	}
}
