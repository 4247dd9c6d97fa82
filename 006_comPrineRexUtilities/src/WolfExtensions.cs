/*
 * Collects file-name extensions used by the program as string constants, each with its leading dot
 * so it can be appended straight to a base name.
 */
using System.Windows.Forms;


namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Because these are const, their values are compiled into every calling assembly. Changing one
    /// takes effect only after the callers are rebuilt.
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
        public const string locationbackupext = ".bak";
        public const string zippedlocation = ".lzx";
        public const string zippednotes = ".zip";
    }
}
