/*
 * Enumerations naming calibration kinds, a high/low calibration index and experiment types;
 * CheckSerialNumber in WolfApplicationInfo maps experiment types to licence bit masks.
 */
namespace com.PrineRex.Utilities
{
    public enum CalType
    {
        None = 0,
        Factory = 1,
        NIST = 2,
        User = 3,
        CalLab = 4,
        CalLabNIST = 5
    };
    public enum CalIndex
    {
        High = 1,
        Low = 0,
    };

    public enum ExperimentTypes
    {
        VentCalTracerDecay = 0,
        VentCalEquilibrium = 1,
        VentCalAirRatio = 2,
        DuctCal = 3,
        HoodCal = 4,
        Form = 5,
        None = 6
    };
    
    
}
