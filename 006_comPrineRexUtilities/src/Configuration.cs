/*
 * Creates one GraphOptions when constructed and hands out that same instance through a read-only
 * property on every call.
 */
namespace com.PrineRex.Utilities
{
  using System.Windows.Forms;

  public class Configuration
  {
    private GraphOptions _graphoptions;

    public GraphOptions GRAPHOPTIONS
    {
      get { return _graphoptions; }
    }

    public Configuration(ErrorLogger logger)
    {
      _graphoptions = new GraphOptions();
    }

  }
}
