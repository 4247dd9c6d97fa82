// Stand-in for C1FlexGrid (C1.Win.C1FlexGrid): the members the report generator's text substitution grid calls
// (a row appended with Rows.Add(), cells read and written by column, the sort position glyph setting).
namespace C1.Win.C1FlexGrid
{
	public enum ShowSortPositionEnum { None, Auto }

	public partial class C1FlexGrid
	{
		public ShowSortPositionEnum ShowSortPosition { get; set; }
	}

	public partial class RowCollection
	{
		/// <summary>Appends an empty row and returns it.</summary>
		public Row Add()
		{
			Row r = new Row(_grid);
			base.Add(r);
			_grid.Rebuild();
			return r;
		}
	}

	public partial class Column
	{
		/// <summary>The cell of this column in the given row.</summary>
		public object this[int row]
		{
			get { return Grid.Rows[row][Index]; }
			set { Grid.Rows[row][Index] = value; }
		}
	}
}
