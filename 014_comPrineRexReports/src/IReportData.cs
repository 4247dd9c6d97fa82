namespace com.PrineRex.Reports
{
	/// <summary>
	/// Saves setup information used to render our various report elements.
	/// </summary>
	public interface IReportData
	{
		/// <summary>
		/// Title shown above the rendered element.
		/// </summary>
		string HeadLine { get; set; }

		/// <summary>
		/// File the element reads its data from.
		/// </summary>
		string DataPath { get; set; }
	}
}
