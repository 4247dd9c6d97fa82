namespace com.PrineRex.Utilities
{
  /// <summary>
  /// Values are compared by position, so new members must only be appended.
  /// </summary>
  public enum Platform
  {
    LAP,
    WinMobile,
    WolfPackI,
    AdvancedSense_STND,
    Unknown,
    AdvancedSense_PRO,
    AdvancedSense_BE,
    ZephyrIII,
    WolfPackII
  }
}
