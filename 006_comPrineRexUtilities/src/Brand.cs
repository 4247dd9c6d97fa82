/*
 * Lists three brand values; with no explicit numbers, Socket is 0, PrineRex 1 and Other 2.
 */
namespace com.PrineRex.Utilities
{
  public enum Brand
  {
    Socket,
    PrineRex,
    Other
  }
}
