/*
 * Turns a port status report into a per-port text listing. Init reads the children of the PORTS
 * element. Entries whose element name contains FULL are listed with their name and type under a
 * "Full List:" heading that is written once. Other entries show their name plus notes for a found
 * probe and a shared serial port. NumPorts counts every child of both kinds, and Status carries a
 * message only when decoding as a whole fails.
 */
using System;
using System.Xml;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for PortStatusDecode.
	/// </summary>
	public class PortStatusDecode
	{

        int _numports = 0;
        string _infoline = "";
        string _message = "";

		/// <summary>
		/// LoadXml throws on malformed text before Init runs; Init only catches errors inside the
		/// parsed tree.
		/// </summary>
		public PortStatusDecode(string Message)
		{
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(Message);
			Init(doc.DocumentElement);
		}

        public PortStatusDecode(XmlNode node)
        {
            Init(node);
        }

		#region Properties

        public int NumPorts
        {
            get
            {
                return _numports;
            }
        }

        public string AllInfo
        {
            get
            {
                return _infoline;
            }
        }

        public String Status
        {
            get
            {
                return _message;
            }
        }
		#endregion

		#region Methods

        /// <summary>
        /// A missing PORTS element throws on the Count access and lands in the outer catch, which
        /// sets Status and appends a parse-error line. _infoline is reset on each call, but
        /// _message is not.
        /// </summary>
        public void Init(System.Xml.XmlNode node)
        {
            try
            {
                XmlNode portnode = node["PORTS"];
                _numports = portnode.ChildNodes.Count;
                _infoline = "";
                bool hasshowntitle = false;
                foreach (XmlNode n in portnode.ChildNodes)
                {
                    // Each entry has its own try: a bad entry writes "Parsing error." on its own
                    // line, and the loop moves on to the next port.
                    try
                    {
                        // ToUpper makes this test case-insensitive, so an element name containing
                        // "full" in any case goes to the full list.
                        if (n.Name.ToUpper().IndexOf("FULL") >= 0)
                        {
                            string portname = n.Attributes["name"].Value;
                            string porttype = " " + n.Attributes["type"].Value;
                            if (!hasshowntitle)
                            {
                                _infoline += "\r\nFull List:\r\n";
                                hasshowntitle = true;
                            }
                            _infoline += portname;
                            _infoline += porttype;
                        }
                        else
                        {

                            string portname = n.Attributes["name"].Value;
                            // bool.Parse accepts only true/false text, in any case. Other values
                            // throw into the per-entry catch.
                            bool shareserial = bool.Parse(n.Attributes["shareserial"].Value);
                            bool isprobeport = bool.Parse(n.Attributes["foundprobe"].Value);

                            _infoline += portname;
                            if (isprobeport)
                            {
                                _infoline += " In-use by probe";
                            }
                            if (shareserial)
                            {
                                _infoline += " (Shared)";
                            }
                        }
                    }
                    catch
                    {
                        _infoline += "Parsing error.";
                    }
                    // Every entry's line ends here, including a failed one.
                    _infoline += "\r\n";
                }
            }
            catch
            {
                _message = "Error decoding port status.";
                _infoline += "Parsing error.\r\n";
            }
        }	
		#endregion
	}
}
