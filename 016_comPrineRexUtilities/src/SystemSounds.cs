namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for SystemSounds.
	/// </summary>
	public class SystemSounds
	{
		public SystemSounds()
		{
		}
        public static void MessageBeep()
        {
            System.Media.SystemSounds.Beep.Play();
        }
    }
}
