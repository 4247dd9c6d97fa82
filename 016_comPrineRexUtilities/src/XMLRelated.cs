using System;
using System.Xml;

namespace com.PrineRex.Utilities
{
    public class XMLRelated
    {
        /// <summary>
        /// Reads one attribute of the root element of an XML fragment, e.g. the "channel" of
        /// &lt;reading channel="1" .../&gt;. A missing attribute gives ""; text that is not XML gives null.
        /// </summary>
        public static string ExtractDocAttribute(string xml, string attribute)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(xml);
                return doc.DocumentElement.GetAttribute(attribute);
            }
            catch { return null; }
        }
    }
}
