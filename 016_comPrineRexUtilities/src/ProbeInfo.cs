using com.PrineRex.Shared;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Holds standard probe status information plus HIH rh, temperature, and dew point sensors.
    /// </summary>
    public class ProbeInfo
    {
        public int id = 0;
        public string name = "";
        public string serial = "";
        public bool ready = false;
        public bool batteryok = false;
        public string batterystatus = "";
        public bool simulated = false;
        public int batterypercent = 0;
        public int probemodelnum = 0;

        public ProbeInfo()
        {

        }
    }
}
