/*
 * Orders C1FlexGrid rows in ascending order by the integer held in column 3, for a sort that takes
 * a non-generic IComparer.
 */
using System.Collections;
using System.Collections.Generic;

namespace com.PrineRex.Graph
{
    class SortColumnsSort : System.Collections.IComparer
    {
        public SortColumnsSort()
        {
        }
        int
            System.Collections.IComparer.Compare(object x, object y)
        {
            // A row whose column 3 is not an integer, or an argument that is not a Row, makes the
            // pair compare as equal (0).
            try
            {
                C1.Win.C1FlexGrid.Row row1 = (C1.Win.C1FlexGrid.Row)x;
                C1.Win.C1FlexGrid.Row row2 = (C1.Win.C1FlexGrid.Row)y;

                // Comparing as numbers puts "10" after "9", which string order would not do.
                if (int.Parse(row1[3].ToString()) > int.Parse(row2[3].ToString()))
                {
                    return 1;
                }
                else if (int.Parse(row1[3].ToString()) < int.Parse(row2[3].ToString()))
                {
                    return -1;
                }
            }
            catch
            { }

            return 0;
        }
    }
}
