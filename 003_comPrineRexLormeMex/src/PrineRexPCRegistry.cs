using System;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// The PC programs' registry helper: WolfRegistry's values under HKCU\SOFTWARE\PrineRex\GarreLio20XX\&lt;subsystem&gt;.
    /// </summary>
    public class PrineRexPCRegistry : WolfRegistry
    {
        public PrineRexPCRegistry(string subsystem) : base(subsystem)
        {
        }
    }
}
