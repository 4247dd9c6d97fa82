namespace com.PrineRex.Utilities
{
  /// <summary>
  /// These are the two modes a view can be drawn in.
  /// </summary>
  public enum RenderModeType
  {
    NormalRENTALIX, FromARG
  }
}
