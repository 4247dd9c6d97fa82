using System.Windows.Forms;
using System.Drawing.Drawing2D;   // smooths out the pixels on expanded image  
using C1.Win.C1FlexGrid;
using System.Data.SqlClient;
using Newtonsoft.Json;

namespace com.PrineRex.RENTALIX

{
    /// <summary>
    /// Signature for note button click events; arguments arrive as NoteButtonArgs.
    /// </summary>
    public delegate void NoteButtonClickedHandler(object sender, NoteButtonArgs arg);
   
}
