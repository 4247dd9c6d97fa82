/*
 * A plain data holder for one probe's id, name, serial, model number, readiness, battery and
 * simulation details. The log summary reads it to list probes.
 */
namespace com.PrineRex.Utilities
{
    /// <summary>
    /// All-in-one decode with probe base class.
    /// </summary>
    public class ProbeInfo
    {

        public ProbeInfo()
        {
        }

        public int id;
        public bool ready;
        public string name ="";
        public bool batteryok;
        public int batterypercent;
        public int probemodelnum;
        public bool simulated;
        public string serial = "";
        public string batterystatus = "";
    }
}
