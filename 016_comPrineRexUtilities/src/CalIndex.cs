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
        VentCalTracerDecay = (int)0,
        VentCalEquilibrium = (int)1,
        VentCalAirRatio = (int)2,
        DuctCal = (int)3,
        HoodCal = (int)4,
        Form = (int)5,
        None = (int)6
    };
    
    
}
