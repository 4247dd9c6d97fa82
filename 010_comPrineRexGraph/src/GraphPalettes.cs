/*
 * Supplies the display names of a fixed set of chart palettes and keeps the chosen palette index
 * through Utilities.RegistryRelated under the item "GRAPH:SelectedPalette". PaletteName turns that
 * stored index into an entry from a second, parallel list of palette identifiers. It falls back to
 * the first entry when the index runs past the end. Both lists must keep the same order and
 * length, because the length of Palettes bounds the index into the identifier list.
 */
namespace com.PrineRex.Graph
{
    public class GraphPalettes
    {
        public GraphPalettes()
        {
        }
        public static string[] Palettes
        {
            get
            {
                // A new array is built on every get, so a caller that changes the returned array
                // does not affect other callers.
                string[] paletteNames = { "Natural Sky", 
                                          "EarthTones",
                                          "Modern Business",
                                          "Dark Pastels",
                                          "Mesa",
                                          "Natural Adventure",
                                          "HighContrast",
                                          "Vivid",
                                          "Alternate",
                                          "Windows",
                                          "Chart"};

                return paletteNames;
            }
        }
        public static int PaletteNum
        {
            get
            {
                // Passes 0 as the fallback value and casts the returned object to int.
                return (int)Utilities.RegistryRelated.GetRENTALIXRegistryItem("GRAPH:SelectedPalette", 0);
            }
            set
            {
                int paletteNum = value;
                // Negative values are stored as 0, so -3 is saved as 0; values that are too large
                // are handled only when PaletteName reads them.
                if (paletteNum < 0) paletteNum = 0;
                Utilities.RegistryRelated.WriteRENTALIXRegistryItem("GRAPH:SelectedPalette", paletteNum);
            }
        }
        public static string PaletteName
        {
            get
            {
                int x = PaletteNum;
                // With 11 palettes, a stored 11 gives x = 0 and returns "Natural.Sky".
                if (x > GraphPalettes.Palettes.Length-1)
                    x = 0;

                // Index i matches Palettes[i], so 2 ("Modern Business") gives
                // "ChartFX6.ModernBusiness".
                string[] paletteNames = { "Natural.Sky", 
                                          "ChartFX6.EarthTones",
                                          "ChartFX6.ModernBusiness",
                                          "DarkPastels.Pastels",
                                          "Mesa.Mesa",
                                          "Natural.Adventure",
                                          "HighContrast.HighContrast",
                                          "Vivid",
                                          "ChartFX6.Alternate",
                                          "ChartFX6.Windows",
                                          "ChartFX6.ChartFX6"};

                return paletteNames[x];
            }
        }
    }
}
