/*
 * Pulls firmware, probe and radio versions and a serial number out of a probe status document. The
 * constructor zeroes all four values, then Init scans every entry of every probe element under
 * PROBES. With several probes, the last valid value found for each field is kept. Any decoding
 * failure is swallowed, leaving whatever was read up to that point.
 */
using System;
using System.Xml;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for ProbeVersionDecode.
	/// </summary>
	public class ProbeVersionDecode
	{
public float FWVersion { get; set; }
		public float RadioVersion { get; set; }
		public float ProbeVersion { get; set; }
		public string SerialNumber { get; set; }
        

		public ProbeVersionDecode(string Message)
		{
            FWVersion = 0;
			ProbeVersion = 0;
			RadioVersion = 0;
			SerialNumber = "";
            XmlDocument doc = new XmlDocument();
			doc.LoadXml(Message);
			Init(doc.DocumentElement);
        }	

		/// <summary>
		/// Version text is parsed with double.TryParse in the current culture and stored as a float
		/// only when it is above zero. Text such as "0" or "n/a" leaves the earlier value in place,
		/// which is 0 when none was found.
		/// </summary>
		public void Init(System.Xml.XmlNode node)
        {
            try
            {
                foreach (System.Xml.XmlNode n in node["PROBES"].ChildNodes)
                {
                    foreach (XmlNode c in n.ChildNodes)
                    {
                        // A child without a name attribute throws here, and the catch below ends
                        // the scan.
                        string currentname = c.Attributes["name"].Value;

						if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "FirmwareVersion") && c.InnerText.Length > 0)
						{
							double dresult = 0.0;
							if (!double.TryParse(c.InnerText, out dresult))
							{
								dresult = 0.0;
							}
							if (dresult > 0)
							{
								FWVersion = (float)dresult;
							}
						}
						if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "probeversion") && c.InnerText.Length > 0 && c.InnerText.Length > 0)
						{
							double dresult = 0.0;
							if (!double.TryParse(c.InnerText, out dresult))
							{
								dresult = 0.0;
							}
							if (dresult > 0)
							{
								ProbeVersion = (float)dresult;
							}
						}
						if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "radioversion") && c.InnerText.Length > 0 && c.InnerText.Length > 0)
						{
							double dresult = 0.0;
							if (!double.TryParse(c.InnerText, out dresult))
							{
								dresult = 0.0;
							}
							if (dresult > 0)
							{
								RadioVersion = (float)dresult;
							}
						}
						// Text that contains "00-000" or is under six characters is ignored,
						// matching the serial filter in ProbeStatusDecode. Accepted text is
						// trimmed before it is stored.
						if (Utilities.Parser.StringsAreEqual_IgnoreCase(currentname, "serialnumber") && c.InnerText.IndexOf("00-000") < 0 && c.InnerText.Length >= 6)
                        {
							SerialNumber = c.InnerText.Trim();
                        }
					}
                }
			}
            catch
            {
			}
		}

	}
}
