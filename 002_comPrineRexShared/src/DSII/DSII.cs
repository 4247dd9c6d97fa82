using System;
using System.Xml;
using com.PrineRex.Shared.BLECore;

namespace com.PrineRex.Shared.DSII
{
    /// <summary>Probe type IDs as WolfCore reports them in "probeid".</summary>
    public enum ProbeModel
    {
        Eagle = 8,
        Falcon = 10,
        Aurora = 11,
        DirectSenseII = 13,
        DirectSenseIIBLE = 14
    }

    /// <summary>A DSII sensor module's power status ("powerstatus" in the sensor info).</summary>
    public enum TypeSensorStatusCode
    {
        SensorOK = 0,
        SensorMovedToProbe = 1,
        SensorMemoryWiped = 2
    }

    public class DSIIConstants
    {
        public static bool IsDSIIProbeID(int id)
        {
            return id == (int)ProbeModel.DirectSenseII || id == (int)ProbeModel.DirectSenseIIBLE;
        }

        /// <summary>Probes that talk only over Bluetooth LE (no cable).</summary>
        public static bool IsBLEProbe(int model)
        {
            return model == (int)ProbeModel.DirectSenseIIBLE;
        }
    }

    /// <summary>
    /// Decodes a DSII probe's "dsiistatus" block (child elements batterystatus, fanrpm,
    /// internaltemp1, sensorvolts, poweroffreason); the texts are those of the BLE probe status.
    /// </summary>
    public class DSIIStatusDecode
    {
        public int BatteryPowerStatus = -1;
        public int FanRPM;
        public double InternalTemp1;
        public double SensorVolts;
        public int PowerOffReason = -1;

        public DSIIStatusDecode(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<dsiistatus>" + xml + "</dsiistatus>");
            foreach (XmlNode n in doc.DocumentElement.ChildNodes)
            {
                string v = n.InnerText.Trim();
                switch (n.Name.ToLower())
                {
                    case "batterystatus": BatteryPowerStatus = int.Parse(v); break;
                    case "fanrpm": FanRPM = int.Parse(v); break;
                    case "internaltemp1": InternalTemp1 = Utilities.Parser.WolfCoreDouble(v); break;
                    case "sensorvolts": SensorVolts = Utilities.Parser.WolfCoreDouble(v); break;
                    case "poweroffreason": PowerOffReason = int.Parse(v); break;
                }
            }
        }

        public string BatteryPowerStatusText
        {
            get { BLEDataSet d = new BLEDataSet(); d.BatteryStatus = BatteryPowerStatus; return d.GetBatteryStatus(); }
        }

        /// <summary>The reason the probe last powered off, told as its error text (0: switched off).</summary>
        public string PowerOffReasonText
        {
            get { return PowerOffReason == 0 ? "Switched Off" : (PowerOffReason < 0 ? "Unknown" : ProbeErrorCodeTranslate(PowerOffReason)); }
        }

        /// <summary>A probe error code (the index of its heartbeat error) as text.</summary>
        public static string ProbeErrorCodeTranslate(int error)
        {
            BLEDataSet d = new BLEDataSet();
            d.ProbeStatus = BLEDataSet.PROBESTATUS_HEARTBEATERROROFFSET + error;
            string s = d.GetProbeStatus();
            return s == "Unknown" ? "Error " + error.ToString() : s;
        }
    }
}
