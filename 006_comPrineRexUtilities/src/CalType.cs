/*
 * Six values in declaration order, so None is first and is the default 0.
 */
namespace com.PrineRex.Utilities
{
  public enum CalType
  {
    None,
    Factory,
    NIST,
    User,
    CalLab,
    CalLabNIST
  }
}
