using System;
using System.Collections;
using System.Windows.Forms;

namespace AdvancedSenseTransferPC
{
	/// <summary>
	/// Orders the rows of a ListView by the text of one column. Where both texts read as dates (the Date
	/// column) they compare as dates, otherwise as text without regard to case.
	/// </summary>
	public class ListViewColumnSorter : IComparer
	{
		public int SortColumn { get; set; }
		public SortOrder Order { get; set; }

		public int Compare(object x, object y)
		{
			string a = ((ListViewItem)x).SubItems[SortColumn].Text;
			string b = ((ListViewItem)y).SubItems[SortColumn].Text;

			DateTime da, db;
			int result;
			if ( DateTime.TryParse(a, out da) && DateTime.TryParse(b, out db) )
			{
				result = da.CompareTo(db);
			}
			else
			{
				result = string.Compare(a, b, StringComparison.CurrentCultureIgnoreCase);
			}

			if ( Order == SortOrder.Descending ) return -result;
			if ( Order == SortOrder.Ascending ) return result;
			return 0;
		}
	}
}
