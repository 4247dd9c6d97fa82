/*
 * Seven values with None declared last, so None is 6 and the default 0 is VentCalTracerDecay.
 */
namespace com.PrineRex.Utilities
{
  public enum ExperimentTypes
  {
    VentCalTracerDecay,
    VentCalEquilibrium,
    VentCalAirRatio,
    DuctCal,
    HoodCal,
    Form,
    None
  }
}
