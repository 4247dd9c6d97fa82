/*
 * Parses an XML block of probe readings and pulls out one reading, its unit and whether its state
 * is ok, chosen either by position or by parameter name. Each constructor loads the text, walks
 * the children of the document's first node, and stores the match in fields that the read-only
 * properties expose. All parsing errors are swallowed. A caller must therefore check IsReady and
 * Reading to learn whether a match was found, and the fields keep whatever was set before any
 * failure.
 */
using System;
using System.Xml;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Using the NEW XML probereading
    /// </summary>
    public class FindProbeReadings
    {
        /// <summary>
        /// double.MinValue means no matching reading was stored. It stays that way when nothing
        /// matches or when parsing fails before the match.
        /// </summary>
        double _reading = double.MinValue;
        /// <summary>
        /// Holds the number of children under the first node. It is set before the loop, so it
        /// keeps the total even when a later node fails to parse.
        /// </summary>
        int _count;
        string _unit = "";
        /// <summary>
        /// Becomes true only when the matched node's state equals "ok", ignoring case. A node that
        /// is found but in a fault state leaves it false.
        /// </summary>
        bool _isready = false;

        /// <summary>
        /// Accessor
        /// </summary>
        public double Reading
        {
            get
            {
                return _reading;
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public int Count
        {
            get
            {
                return _count;
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public string Unit
        {
            get
            {
                return _unit;
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public bool IsReady
        {
            get
            {
                return _isready;
            }
        }
        /// <summary>
        /// Rough and ready - to check target reading for error, etc.
        /// </summary>
        /// <param name="x">readings, from XML</param>
        /// <param name="targetchannel">target channel</param>
        public FindProbeReadings(string x, int targetchannel)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(x);
                // The document's first child is used as the container, so the text must open with
                // the root element. If a declaration or comment comes first, that first child has
                // no children and nothing is matched.
                XmlNode firstnode = doc.ChildNodes[0];
                _count = firstnode.ChildNodes.Count;
                for (int i=0;i<firstnode.ChildNodes.Count;i++)
                {
                    XmlNode n = firstnode.ChildNodes[i];
                    // Every node, matched or not, must carry parameter, unit, channel, probeid and
                    // state attributes, with numeric channel and probeid. A missing or bad one
                    // throws, and the empty catch ends the scan.
                    string param = n.Attributes["parameter"].Value;
                    string unit = n.Attributes["unit"].Value;
                    double redoute = Parser.WolfCoreDouble(n.InnerText.ToString().Trim());
                    int chout = Int32.Parse(n.Attributes["channel"].Value);
                    int id = Int32.Parse(n.Attributes["probeid"].Value);
                    string state = n.Attributes["state"].Value;
                    // targetchannel is compared with the node's zero-based position, not with its
                    // channel attribute, so target 2 picks the third child. The loop keeps going
                    // after a match, so nodes after it must still parse.
                    if (targetchannel == i)
                    {
                        _reading = redoute;
                        _unit = unit;
                        if (state.ToLower().CompareTo("ok") == 0)
                        {
                            _isready = true;
                        }

                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rough and ready - to check target reading for error, etc. CASE INSENSTIVE
        /// </summary>
        /// <param name="x">readings, from XML</param>
        /// <param name="targetparamname">target shortname or longname of param</param>
        public FindProbeReadings(string x, string targetparamname)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(x);
                XmlNode firstnode = doc.ChildNodes[0];
                _count = firstnode.ChildNodes.Count;
                for (int i = 0; i < firstnode.ChildNodes.Count; i++)
                {
                    XmlNode n = firstnode.ChildNodes[i];
                    string param = n.Attributes["parameter"].Value.ToLower();
                    string sparam = n.Attributes["shortparameter"].Value.ToLower();
                    string unit = n.Attributes["unit"].Value;
                    double redoute = Parser.WolfCoreDouble(n.InnerText.ToString().Trim());
                    int chout = Int32.Parse(n.Attributes["channel"].Value);
                    int id = Int32.Parse(n.Attributes["probeid"].Value);
                    string state = n.Attributes["state"].Value;
                    // The target is lower-cased and compared with both the long and the short
                    // parameter name, so "TEMP" matches a shortparameter of "temp".
                    if (targetparamname.ToLower().CompareTo(param) == 0 || targetparamname.ToLower().CompareTo(sparam) == 0)
                    {
                        _reading = redoute;
                        _unit = unit;
                        if (state.ToLower().CompareTo("ok") == 0)
                        {
                            _isready = true;
                            break;

                        }
                        // The loop stops at the first match whether its state is ok or not. A
                        // later node with the same name is never looked at, and nodes after the
                        // match need not parse.
                        break;//failed but found

                    }
                }
            }
            catch
            {
            }
        }

    }
}
