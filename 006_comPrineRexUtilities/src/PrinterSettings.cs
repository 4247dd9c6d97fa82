/*
 * Static printer preferences read from and written to the same registry store that GraphOptions
 * uses. Nothing is cached, so every property access goes back to the registry and no instance is
 * needed.
 */
namespace com.PrineRex.Utilities
{
  using System;
  using System.Drawing.Printing;

  using SoftwareFX.ChartFX.Wrapper;

  public class PrinterSettings
  {
    public PrinterSettings()
    {

    }


    /// <summary>
    /// Read-only here, though GraphOptions.ForceColorPrinting writes the same item. Any value above
    /// 0 counts, so both 1 and 2 give true.
    /// </summary>
    public static Boolean ForceColor
    {
      get
      {
        int i = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_ForceColor", 0);
        if (i > 0) return true; else return false;
      }
    }
    public static Orientation PaperOrientation
    {
      get
      {
        // 0 maps to Portrait and every other value to Landscape, while the setter only ever writes
        // 0 or 1.
        int i = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_Orientation", 0);
        if (i == 0) return Orientation.Portrait; else return Orientation.Landscape;
      }
      set
      {
        int i = 0;
        if (value == Orientation.Landscape) i = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_Orientation", i);
      }
    }
    public static Margins PaperMargins
    {
      get
      {
        // Each side falls back to 100 on its own, which is one inch in the hundredths-of-an-inch
        // units Margins uses. A store holding only a left margin of 50 gives Margins(50, 100, 100,
        // 100), in the constructor's order of left, right, top, bottom.
        int left = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_Margins_Left", 100);
        int right = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_Margins_Right", 100);
        int top = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_Margins_Top", 100);
        int bottom = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_Margins_Bottom", 100);
        return new Margins(left, right, top, bottom);
      }
      set
      {
        // The sides are written as four separate items, so if one write throws, the sides written
        // before it keep their new values.
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_Margins_Left", value.Left);
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_Margins_Right", value.Right);
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_Margins_Top", value.Top);
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_Margins_Bottom", value.Bottom);
      }
    }
  }
}
