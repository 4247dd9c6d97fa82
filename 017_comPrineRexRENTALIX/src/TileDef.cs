using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;   // smooths out the pixels on expanded image  
using C1.Win.C1FlexGrid;
using System.Data.SqlClient;
using Newtonsoft.Json;

namespace com.PrineRex.RENTALIX

{
    /// <summary>
    /// This class defines all aspects of special size tiles
    /// </summary>
    public struct TileDef
    {
        public Color standard;
        public string text;
        public string action;
        public int iconindex;          // index into the shoppingPanelIconImageList
        public int usage;              // 0=not used, 1 not available, 2 available
        /// <summary>
        /// Being a struct, a TileDef copied out of a collection must be stored back for field
        /// changes to stick.
        /// </summary>
        public Rectangle rectangle;    // the total area for the tile
    }

}
