/*
 * Parses an XML document whose root element holds one child per probe channel and picks out one
 * reading, its unit and whether its state is "ok". Each constructor does all the work. It loads
 * the string, records the child count, reads every child's attributes in document order and copies
 * the matching child's values into the fields behind the read-only properties. Any exception, such
 * as malformed XML or a child lacking one of the attributes read, is swallowed, so the fields keep
 * whatever was set before the failure and their defaults otherwise.
 */
using System;
using System.Xml;

namespace com.PrineRex.Utilities
{
    public class FindProbeReadings
    {
        /// <summary>
        /// Stays double.MinValue unless a matching child is reached, so callers can tell "not
        /// found" apart from a real zero reading.
        /// </summary>
        double _reading = double.MinValue;
        string _unit = "";
        int _count = 0;
        /// <summary>
        /// Set only when the matching child's state equals "ok" ignoring case; any other state,
        /// such as "error", leaves it false.
        /// </summary>
        bool _isready = false;

        /// <summary>
        /// Returns the parameter reading as a double, or double.Minvalue if not found.
        /// </summary>
        public double Reading
        {
            get { return _reading; }
        }

        /// <summary>
        /// Returns the attached channel count (including unattached).
        /// </summary>
        public int Count
        {
            get { return _count; }
        }

        /// <summary>
        /// Returns the parameter unit.
        /// </summary>
        public string Unit
        {
            get { return _unit; }
        }

        /// <summary>
        ///  Returns true if the parameter is ready.
        /// </summary>
        public bool IsReady
        {
            get { return _isready; }
        }

        /// <summary>
        /// Returns data from a specific channel (0 is off the top).
        /// </summary>
        /// <param name="x">The datastring</param>
        /// <param name="targetchannel">Which channel to return data for</param>
        public FindProbeReadings(string x, int targetchannel)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(x);
                XmlNode node = doc.DocumentElement;
                // Counts every child node of the root, whether or not it parses or matches.
                _count = node.ChildNodes.Count;

                for (int channel = 0; channel < node.ChildNodes.Count; channel++)
                {
                    XmlNode child = node.ChildNodes[channel];

                    // All attributes are read before the match test, so an earlier child that
                    // lacks one of them throws and ends the search before the target is reached.
                    string param = child.Attributes["parameter"].Value;

                    string u = child.Attributes["unit"].Value;
                    double reading = Parser.WolfCoreDouble(child.InnerText.ToString().Trim());
                    int ch = int.Parse(child.Attributes["channel"].Value);
                    int pid = int.Parse(child.Attributes["probeid"].Value);
                    string state = child.Attributes["state"].Value;

                    // Matches by the child's position among the root's children, not by its
                    // channel attribute. With targetchannel 2 the third child is used whatever its
                    // channel value says.
                    if (targetchannel == channel)
                    {
                        _reading = reading;
                        _unit = u;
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
        /// Returns the value for the sensor by name.
        /// </summary>
        /// <param name="x">The data string</param>
        /// <param name="targetparamname">The parameter name</param>
        public FindProbeReadings(string x, string targetparamname)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(x);
                XmlNode node = doc.DocumentElement;
                _count = node.ChildNodes.Count;

                for (int channel = 0; channel < node.ChildNodes.Count; channel++)
                {
                    XmlNode child = node.ChildNodes[channel];

                    string param = child.Attributes["parameter"].Value.ToLower();
                    string shortparam = child.Attributes["shortparameter"].Value.ToLower();

                    string u = child.Attributes["unit"].Value;
                    double reading = Parser.WolfCoreDouble(child.InnerText.ToString().Trim());
                    int ch = int.Parse(child.Attributes["channel"].Value);
                    int pid = int.Parse(child.Attributes["probeid"].Value);
                    string state = child.Attributes["state"].Value;

                    // Case-insensitive match against either the long or the short parameter name;
                    // the break below makes the first matching child win.
                    if ((targetparamname.ToLower().CompareTo(param) == 0)
                        || (targetparamname.ToLower().CompareTo(shortparam) == 0))
                    {
                        _reading = reading;
                        _unit = u;
                        if (state.ToLower().CompareTo("ok") == 0)
                        {
                            _isready = true;
                        }

                        break;
                    }
                }
            }
            catch
            {

            }
        }

    }
}
