// Stand-in for ChartFX (SoftwareFX.ChartFX.Wrapper): the page orientation enum that printer settings and the graphs share.
namespace SoftwareFX.ChartFX.Wrapper
{
    public enum Orientation
    {
        Portrait,
        Landscape
    }
}
