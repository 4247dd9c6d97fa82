using System.Collections.Specialized;

namespace com.PrineRex.Analysis
{
	/// <summary>
	/// One step of a GenericWizard run: the XML that builds its input page, the shared results,
	/// the check of the user's entries, and the calculation.
	/// </summary>
	public interface IExperiment
	{
		/// <summary>
		/// Query XML: a root with caption, heading and instructions attributes, and one child per
		/// row with name, desc, type and an optional unit attribute.
		/// </summary>
		string GetQueryXML { get; }

		ExperimentData Data { get; set; }

		/// <summary>
		/// Runs the step. Null or an empty collection means success; otherwise each line is an
		/// error and the wizard stops.
		/// </summary>
		StringCollection Process();

		/// <summary>
		/// Checks and keeps the entries (the wizard's experimentsettings XML); returns the
		/// problems found, empty when the entries are accepted.
		/// </summary>
		StringCollection ValidateAndExtractUserInput(string xmlinput);
	}
}
