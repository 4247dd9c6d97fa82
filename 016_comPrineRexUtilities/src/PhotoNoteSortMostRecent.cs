/*
 * Orders note names by the photo number that Notes.GetPhotoNumber extracts, highest first, for
 * sorts that take a non-generic IComparer.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace com.PrineRex.Utilities
{
    public class PhotoNoteSortMostRecent:IComparer
    {

        public PhotoNoteSortMostRecent()
        {

        }

        int IComparer.Compare(Object x, Object y)
        {
            string notex = (string)x;
            string notey = (string)y;
            int numx = 0;
            int numy = 0;

            try
            {
                numx = Notes.GetPhotoNumber(notex);
            }
            catch
            {
            }
            try
            {
                numy = Notes.GetPhotoNumber(notey);
            }
            catch
            {
            }

            // The reversed result gives descending order: numbers 3 and 7 return 1, so 7 sorts
            // before 3. A name whose number cannot be read counts as 0 and sorts after any
            // positive number.
            if (numx < numy)
            {
                return 1;
            }
            if (numx > numy)
            {
                return -1;
            }
            // equal numbers
            return 0;
        }

}
}
