/*
 * Constants for live transfers: fixed ID lengths, two reading file names, chunk type codes, and a
 * limit of 2048 bytes per data chunk.
 */
namespace com.PrineRex.SharedConstants
{
    public class PrineRexLiveConstants
    {
        public const int FileGUIDLength = 28;
        public const int DeviceIDLength = 7;
        public const string GWLLiveReadings = "live.rdg";
        public const string GWLCalFile = "cal.rdg";

        public const byte DATACHUNKTYPE_INITIALIZE = 1;
        public const byte DATACHUNKTYPE_APPEND = 2;
        public const byte DATACHUNKTYPE_COMPLETE = 16;
        public const int MAXDATACHUNKSIZE = 2048;// Bytes.
    }
}
