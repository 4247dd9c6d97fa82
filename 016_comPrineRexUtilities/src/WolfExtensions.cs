/*
 * File extension constants, each including its leading dot, so they compare directly with what
 * Path.GetExtension returns and can be appended to a base name.
 */
namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfExtensions.
	/// </summary>
	public class WolfExtensions
	{
        public const string calfileext = ".clx";
        public const string locationext = ".loc";
        public const string logsuppdata = ".lsx";
        public const string logZIPfile = ".lcz";
        public const string notesyncfile = ".syc";
        public const string locationsyncfile = ".syn";
        public const string locationxmlext = ".lxx";
        public const string synclockext = ".lck";
        public const string gwlcommandext = ".cmd";
        public const string gwlresponseext = ".rsp";
        public const string gwllivereadings = ".rdg";
        /// <summary>
        /// Two of these are common generic extensions (.bak and .zip), so a match alone does not
        /// show a file belongs to this program.
        /// </summary>
        public const string locationbackupext = ".bak";
        public const string zippedlocation = ".lzx";
        public const string zippednotes = ".zip";
		
		
	}
}
