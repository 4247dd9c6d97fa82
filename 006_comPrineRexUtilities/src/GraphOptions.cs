/*
 * Exposes chart display settings as properties that read or write the registry through
 * RegistryRelated on each access. The class keeps no state of its own, so separate instances see
 * the same stored values. Booleans are stored as the integers 1 or 0, colors as ARGB integers and
 * enums as their numeric values. Each getter passes its own default to the registry read, and
 * those defaults decide how a fresh install looks.
 */
namespace com.PrineRex.Utilities
{
  using System.Windows.Forms;
  using System.Drawing;

  public class GraphOptions
  {
    /// <summary>
    /// Auto is 0, Always 1 and Never 2; the later names share those numbers, so ShowAll and On
    /// store 1 just as Always does.
    /// </summary>
    public enum LegendMode
    {
      Auto,
      Always,
      Never,
      ShowAll = Always, On = Always, ShowNever = Never, Disabled = Never
    }

    /// <summary>
    /// OnAxis is 0 and OnGraph 1; Adjacentto and Inside share those numbers.
    /// </summary>
    public enum StripTitles
    {
      OnAxis,
      OnGraph,
      Adjacentto = OnAxis, Inside = OnGraph
    }

    public GraphOptions()
    {

    }

    public bool UseParamColors
    {
      get
      {
        // Only a stored 1 reads as true; 0, 2 or any other integer reads as false. The default of
        // 1 means this option is on when the registry read falls back to its default.
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:UseParamColors", 1);
        if (c == 1) return true;
        else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:UseParamColors", c);
      }
    }
    public bool ForceColorPrinting
    {
      get
      {
        // Uses the same item as PrinterSettings.ForceColor, which treats any value above 0 as
        // true, so a stored 2 reads true there but false here.
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("Printer_ForceColor", 0);
        if (c == 1) return true;
        else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("Printer_ForceColor", c);
      }
    }
    public bool Show_Markers
    {
      get
      {
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:Markers", 0);
        if (c == 1) return true;
        else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:Markers", c);
      }
    }
    public bool Interlaced
    {
      get
      {
        // Defaults to 1, so interlacing is on by default, unlike the other flags here, which
        // default to 0, except UseParamColors.
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:Interlaced", 1);
        if (c == 1) return true; else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:Interlaced", c);
      }
    }
    public bool AreaChart
    {
      get
      {
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:AreaChart", 0);
        if (c == 1) return true;
        else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:AreaChart", c);
      }
    }
    public bool Three_Dimensional_Effect
    {
      get
      {
        int c = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:3D", 0);
        if (c == 1) return true;
        else return false;
      }
      set
      {
        int c = 0;
        if (value == true) c = 1;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:3D", c);
      }
    }
    public Color Interlace_Color
    {
      get
      {
        try
        {
          Color c = Color.LightGray;
          // The fallback color goes in as its ARGB integer, so FromArgb rebuilds a color from
          // either the stored value or the default; if the stored object is not an int, the cast
          // throws and the catch returns LightGray.
          int i = c.ToArgb();
          c = Color.FromArgb((int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:InterlaceColor", i));
          return c;
        }
        catch
        {
          return Color.LightGray;
        }
      }
      set
      {
        Color c = value;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:InterlaceColor", c.ToArgb());
      }
    }
    public Color Event_Color
    {
      get
      {
        try
        {
          Color c = Color.Gray;
          int i = c.ToArgb();
          c = Color.FromArgb((int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:EventColor", i));
          return c;
        }
        catch
        {
          return Color.Gray;
        }
      }
      set
      {
        Color c = value;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:EventColor", c.ToArgb());
      }
    }
    public LegendMode ShowLegend
    {
      get
      {
        // The integer is cast with no range check, so a stored 5 yields a LegendMode of 5 that
        // matches no named member, without an exception.
        int i = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:Legend", 0);
        return (LegendMode)i;
      }
      set
      {
        int i = (int)value;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:Legend", i);
      }
    }
    public int LineWidth
    {
      get
      {
        // Defaults to 1; the setter writes the value as given, with no bounds applied.
        return (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:LineWidth", 1);
      }
      set
      {
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:LineWidth", value);
      }
    }
    public StripTitles StripTitlePosition
    {
      get
      {
        // Defaults to 1, which is OnGraph, also reachable as Inside.
        int i = (int)RegistryRelated.GetRENTALIXRegistryItem("GRAPH:StripTitle", 1);
        return (StripTitles)i;
      }
      set
      {
        int i = (int)value;
        RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:StripTitle", i);
      }
    }

  }
}
