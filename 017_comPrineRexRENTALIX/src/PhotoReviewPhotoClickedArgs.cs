/*
 * Event data pairing a PhotoReviewAction code with a photo path; both are public fields set by the
 * constructor.
 */
using System;

namespace com.PrineRex.RENTALIX
{
    public class PhotoReviewPhotoClickedArgs : EventArgs
    {
        public PhotoReviewAction Action;
        public String PhotoPath;

        public enum PhotoReviewAction : int
        {
            Refresh = 0,
            ViewPC = 1
        }

        public PhotoReviewPhotoClickedArgs(PhotoReviewAction a, string n)
        {
            Action = a;
            PhotoPath = n;
        }
    }
}
