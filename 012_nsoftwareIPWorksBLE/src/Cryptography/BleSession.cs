/*
 * Declares a sealed exception type that passes its int and string arguments unchanged to the
 * BleException base constructor.
 */
namespace nsoftware.IPWorksBLE.Cryptography{
	internal sealed class BleSession : BleException
	{
      public BleSession(int n, string Default)
         : base(n, Default)
      {
      }
	}
}
