/*
 * Gives the two values fixed numbers, Low 0 and High 1, with High listed first.
 */
namespace com.PrineRex.Utilities
{
  public enum CalIndex
  {
    High = 1,
    Low = 0
  }
}
