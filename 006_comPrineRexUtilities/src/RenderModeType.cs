namespace com.PrineRex.Utilities
{
  /// <summary>
  /// These are the two modes a view can be drawn in.
  /// </summary>
  public enum RenderModeType
  {
    NormalRENTALIX, FromARG,
    // The names callers use: views in RENTALIX's own windows, and views drawn for reports.
    Normal = NormalRENTALIX, Browsing = NormalRENTALIX, TREND = NormalRENTALIX, null_and_infinity_are_mising_values = NormalRENTALIX,
    File = FromARG, InBackground = FromARG, ViewReports = FromARG
  }
}
