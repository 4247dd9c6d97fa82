/*
 * Declares the callback signature for photo-review click events, plus an interface that lets a
 * control paint a background at a given location.
 */
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;   // smooths out the pixels on expanded image  
using C1.Win.C1FlexGrid;
using System.Data.SqlClient;
using Newtonsoft.Json;

namespace com.PrineRex.RENTALIX

{
    public delegate void PhotoReviewPhotoClickedHandler(object sender, PhotoReviewPhotoClickedArgs arg);


    public interface IPaintControl
    {
        void InvokePaintBackground(PaintEventArgs e, Point location);
    }
   
}
