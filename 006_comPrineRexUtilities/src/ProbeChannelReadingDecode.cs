using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// This decoder may be redundant with the main probereading decode.
    /// A thin convenience around the native XML data.
    /// </summary>
    public class  ProbeChannelReadingDecode
    {
        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="readingdata">Native XML data</param>
        public ProbeChannelReadingDecode(string readingdata)
        {
            paramname = XMLRelated.ExtractDocAttribute(readingdata, "parameter");
            channel = Int32.Parse(XMLRelated.ExtractDocAttribute(readingdata, "channel"));
            id = Int32.Parse(XMLRelated.ExtractDocAttribute(readingdata, "probeid"));
            probename = XMLRelated.ExtractDocAttribute(readingdata, "probename");
            state = XMLRelated.ExtractDocAttribute(readingdata, "state");
            serial = XMLRelated.ExtractDocAttribute(readingdata, "probeserialnumber");
            // Falls back to "serialnum" when "probeserialnumber" is absent or empty.
            if (serial==null ||serial.Length==0)
            {
                serial = XMLRelated.ExtractDocAttribute(readingdata, "serialnum");
            }
        }
        public string paramname = "";
        public int channel = -1;
        public int id = -1;
        public string probename = "";
        public string state = "";
        public string serial = "";

    }
}
