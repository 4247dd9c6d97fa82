/*
 * Reads a channel list from the first child of the given node into nine parallel lists, so index i
 * in every list describes the same channel, in document order. Disabled channels are kept only
 * when includedisabled is true. Each array property copies one list into a new typed array. Arrays
 * from different properties therefore line up index for index, and changing a returned array does
 * not affect the decoder. Nothing is caught here, so a missing attribute or unparsable value
 * throws out of the constructor.
 */
using System.Xml;
using System.Collections;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for ProbeChannelsDecode.
	/// </summary>
	public class ProbeChannelsDecode
	{

        /// <summary>
        /// Probe id per channel. All nine lists grow together and must stay the same length.
        /// </summary>
        System.Collections.ArrayList _ids = new System.Collections.ArrayList();
        System.Collections.ArrayList _sensornums = new System.Collections.ArrayList();
        System.Collections.ArrayList _channels = new System.Collections.ArrayList();
        System.Collections.ArrayList _parameters = new System.Collections.ArrayList();
        System.Collections.ArrayList _probenames = new System.Collections.ArrayList();
        System.Collections.ArrayList _enabled = new System.Collections.ArrayList();
        System.Collections.ArrayList _units = new System.Collections.ArrayList();
        System.Collections.ArrayList _unitcodes = new System.Collections.ArrayList();
        System.Collections.ArrayList _baseunits = new System.Collections.ArrayList();

		/// <summary>
		/// Every attribute is parsed before the enabled filter is applied, so even a channel that
		/// will be dropped must be complete and well formed.
		/// </summary>
		public ProbeChannelsDecode(System.Xml.XmlNode structnode, bool includedisabled)
		{
            _ids.Clear();
            _channels.Clear();
            _sensornums.Clear();
            _parameters.Clear();
            _probenames.Clear();
            _enabled.Clear();
            _units.Clear();
            _unitcodes.Clear();
            _baseunits.Clear();

            // Only the first child of structnode is read, and its children are the channel
            // entries. If structnode has no children, ChildNodes[0] is null and the next line
            // throws a NullReferenceException.
            XmlNode ns = structnode.ChildNodes[0];
            foreach (XmlNode n in ns.ChildNodes)
            {
                int sensornum = int.Parse(n.Attributes["sensornum"].Value);
                string parameter = n.Attributes["parameter"].Value;
                int probeid = int.Parse(n.Attributes["probeid"].Value);
                int channel = int.Parse(n.Attributes["channel"].Value);
                bool enabled = bool.Parse(n.Attributes["enabled"].Value);
                string probename = n.Attributes["probename"].Value;
                string unit = n.Attributes["unit"].Value;
                int unitcode = int.Parse(n.Attributes["unitcode"].Value);
                int baseunit = int.Parse(n.Attributes["baseunit"].Value);
                // A channel is added when it is enabled or when disabled channels were requested.
                // The nine Adds that follow keep the lists aligned.
                if (enabled | includedisabled)
                {
                    _parameters.Add(parameter);
                    _probenames.Add(probename);
                    _enabled.Add(enabled);
                    _units.Add(unit);
                    _unitcodes.Add(unitcode);
                    _baseunits.Add(baseunit);
                    _sensornums.Add(sensornum);
                    _ids.Add(probeid);
                    _channels.Add(channel);
                }
            }
		}	
		#region Properties
        /// <summary>
        /// Returns a fresh copy on each call; its order matches the other array properties.
        /// </summary>
        public int[] Ids
        {
            get
            {
                int[] x = new int[_ids.Count];
                for (int i = 0; i < _ids.Count; i++)
                {
                    x[i] = (int)_ids[i];
                }
                return x;
            }
        }

        public int[] SensorNums
        {
            get
            {
                int[] x = new int[_sensornums.Count];
                for (int i = 0; i < _sensornums.Count; i++)
                {
                    x[i] = (int)_sensornums[i];
                }
                return x;
            }
        }

        /// <summary>
        /// When includedisabled was false, every element here is true.
        /// </summary>
        public bool[] Enabled
        {
            get
            {
                bool[] x = new bool[_enabled.Count];
                for (int i = 0; i < _enabled.Count; i++)
                {
                    x[i] = (bool)_enabled[i];
                }
                return x;
            }
        }

        public int[] Channels
        {
            get
            {
                int[] x = new int[_channels.Count];
                for (int i = 0; i < _channels.Count; i++)
                {
                    x[i] = (int)_channels[i];
                }
                return x;
            }
        }

        public string[] Parameters
        {
            get
            {
                string[] x = new string[_parameters.Count];
                for (int i = 0; i < _parameters.Count; i++)
                {
                    x[i] = (string)_parameters[i];
                }
                return x;
            }
        }

        public string[] Units
        {
            get
            {
                string[] x = new string[_units.Count];
                for (int i = 0; i < _units.Count; i++)
                {
                    x[i] = (string)_units[i];
                }
                return x;
            }
        }

        public int[] BaseUnits
        {
            get
            {
                int[] x = new int[_baseunits.Count];
                for (int i = 0; i < _baseunits.Count; i++)
                {
                    x[i] = (int)_baseunits[i];
                }
                return x;
            }
        }

        public int[] UnitCodes
        {
            get
            {
                int[] x = new int[_unitcodes.Count];
                for (int i = 0; i < _unitcodes.Count; i++)
                {
                    x[i] = (int)_unitcodes[i];
                }
                return x;
            }
        }


        public string[] ProbeNames
        {
            get
            {
                string[] x = new string[_probenames.Count];
                for (int i = 0; i < _probenames.Count; i++)
                {
                    x[i] = (string)_probenames[i];
                }
                return x;
            }
        }

        /// <summary>
        /// Linear scan over the sensor numbers of the kept channels. A sensor that appears only on
        /// a dropped disabled channel is not found.
        /// </summary>
        public bool HasSensor(int sensor)
        {
            for (int i = 0; i < _sensornums.Count; i++)
            {
                if ((int)_sensornums[i] == sensor)
                {
                    return true;
                }
            }
            return false;
        }

        #endregion
	}
}
