using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// This interface allows us to call an edit method for a report element after it has been added or when an existing one is double-clicked.
	/// </summary>
	interface IEditableDialog
	{
		/// <summary>
		/// Sets up for editing an existing report element
		/// </summary>
		/// <param name="data">Descriptor for the item to be edited</param>
		/// <param name="replacepos">Mmaybe used in the future; now ignored</param>
		void SetInPlaceEdit( IReportData data, int replacepos );
		
		/// <summary>
		/// Does the editing
		/// </summary>
		void DoEdit();
	}
}
