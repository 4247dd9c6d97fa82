namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for BitRelated.
	/// </summary>
	public class BitRelated
	{
	  public static bool TestMask(byte input, byte mask)
		{
		  
		  return (((input) & (mask)) == (mask ));
		}
	
		public BitRelated()
		{
		}
	}
}
