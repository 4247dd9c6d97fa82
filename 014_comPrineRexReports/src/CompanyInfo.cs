/*
 * Holds a list of staff biography strings and converts it to and from a STAFF/MEMBER XML string.
 */
using System.Collections.Specialized;
using System.Xml;

namespace com.PrineRex.Reports
{
    public class CompanyInfo
    {
        /// <summary>
        /// Bios are kept in insertion order; the constructor fills the list from XML, and
        /// AddStaffBio appends to it, duplicates included.
        /// </summary>
        private StringCollection _data = new StringCollection();
        public StringCollection StaffBios
        {
            get { return _data; }
        }

        /// <summary>
        /// Reads the text of every grandchild of the root, so the output of XML() gives one bio per
        /// MEMBER. Null input is treated as an empty STAFF element, and XML that fails to parse is
        /// swallowed, leaving the list empty.
        /// </summary>
        public CompanyInfo(string start)
        {
        	if (start ==null || start.Length < 0)
            {
                start = "<STAFF></STAFF>";
            }
            

            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(start);

                foreach(XmlNode staff in doc.DocumentElement.ChildNodes)
                {
                    foreach(XmlNode member in staff.ChildNodes)
                    {
                        _data.Add(member.InnerText);
                    }
                }
            }
            catch { }
        }

        public void AddStaffBio(string bio)
        {
            _data.Add(bio);
        }

        /// <summary>
        /// Writes one MEMBER element per bio under a STAFF root; setting InnerText escapes any
        /// markup in a bio.
        /// </summary>
        public string XML()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement base1 = doc.CreateElement("STAFF");
            doc.AppendChild(base1);

            for (int i = 0; i < _data.Count; i++)
            {
                XmlElement group = doc.CreateElement("MEMBER");
                group.InnerText = _data[i];
                base1.AppendChild(group);
            }

            return doc.OuterXml;
        }
    }
}
