/*
 * Supplies fixed pixel sizes for trend, strip and bar charts, plus a graph scaling setting stored
 * in the registry rather than in memory.
 */
using System.Windows.Forms;
using com.PrineRex.Utilities;


namespace com.PrineRex.Reports
{
    public class GraphSize
    {
        public GraphSize()
        {
        }

        public static System.Drawing.Size TrendChartSize {get { return(new System.Drawing.Size(700,300)); }}
        public static System.Drawing.Size StripChartSize { get { return (new System.Drawing.Size(700, 500)); } }
        public static System.Drawing.Size BarChartSize { get { return (new System.Drawing.Size(600, 600)); } }
        /// <summary>
        /// No field caches this value; each get and set goes through RegistryRelated.
        /// </summary>
        public static int GraphScaling {
            get { return (int)RegistryRelated.GetRENTALIXRegistryItem("ARG_GraphScaling", 100); } 
            set { RegistryRelated.WriteRENTALIXRegistryItem("ARG_GraphScaling", value); }
        }

    }
}
