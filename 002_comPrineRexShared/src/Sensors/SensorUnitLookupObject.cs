using System;

namespace com.PrineRex.Shared.Sensors
{
    /// <summary>One entry of a SensorUnitLookupTable: a sensor or unit code and its name.</summary>
    public class SensorUnitLookupObject
    {
        public SensorUnitLookupObject(string name, int code)
        {
            Name = name;
            Code = code;
        }

        public string Name { get; set; }
        public int Code { get; set; }
    }
}
