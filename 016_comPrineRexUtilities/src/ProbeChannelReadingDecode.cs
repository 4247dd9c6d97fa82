/*
 * Pulls one probe reading's identifying attributes into public fields through
 * XMLRelated.ExtractDocAttribute, reading each attribute by name from the same reading text.
 */
namespace com.PrineRex.Utilities
{
    public class ProbeChannelReadingDecode
    {
        public string paramname = "";
        public int channel = -1;
        public int id = -1;
        public string probename = "";
        public string state = "";
        public string serial = "";

        public ProbeChannelReadingDecode(string readingdata)
        {
            paramname = XMLRelated.ExtractDocAttribute(readingdata, "parameter");
            // int.Parse runs on the extracted channel and probe id, so text that is not an integer
            // throws out of the constructor rather than leaving -1.
            channel = int.Parse(XMLRelated.ExtractDocAttribute(readingdata, "channel"));
            id = int.Parse(XMLRelated.ExtractDocAttribute(readingdata, "probeid"));
            probename = XMLRelated.ExtractDocAttribute(readingdata, "probename");
            state = XMLRelated.ExtractDocAttribute(readingdata, "state");
            serial = XMLRelated.ExtractDocAttribute(readingdata, "probeserialnumber");

            // Falls back to the "serialnum" attribute when "probeserialnumber" yields null or an
            // empty string.
            if ((serial == null) || (serial.Length == 0))
            {
                serial = XMLRelated.ExtractDocAttribute(readingdata, "serialnum");
            }
        }
    }
}
