using System;
using System.IO;
using System.Windows.Forms;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
	/// <summary>
	/// Interface used by our report elements (Graph, text etc) to load, save, edit and render.
	/// </summary>
	public interface IReportElement
	{
		/// <summary>
		/// load from a saved .gwr file check here that we're a really one and that we belong to this file
		/// </summary>
		/// <param name="fs">File to load from</param>
		void Load( FileStream fs );
		
		/// <summary>
		/// Save to a file
		/// </summary>
		/// <param name="fs">File to save to</param>
		void Save( FileStream fs );
		
		/// <summary>
		/// Renders the datafile to the parent AIROS object.
		/// </summary>
		/// <param name="doc">Document that the element & its associaed file will be rendered to.</param>
		void RenderTo( IARGDocument doc );

		
		/// <summary>
		/// Type of report element described by this class.
		/// </summary>
		/// <value>enumeration value</value>
		ReportElements ElementCode { get; }
	
		/// <summary>
		/// Setup data this element renders from; dialogs receive it through SetInPlaceEdit when an
		/// existing element is edited.
		/// </summary>
		IReportData Storage { get; }

		/// <summary>
		/// Short display name of the element; Description gives the longer explanation.
		/// </summary>
		string Name {get;}

		/// <summary>
		/// Returns a simple description of what this item is.
		/// </summary>
		string Description { get; }
	
		/// <summary>
		/// Progress of the current operation as a percentage, expected to run from 0 to 100.
		/// </summary>
		int PercentComplete { get; }

		/// <summary>
		/// Selects full or trial processing; each element is told the mode rather than working it
		/// out itself.
		/// </summary>
		LicenseType LicenseMode { get; set; }

		/// <summary>
		/// Does a recursive replace of %keyword (or scan for missing substitutions).  For performance reasons this is limited to
		/// substitutions without any (complicated and time-consuming) per-cellvalue formatting instructions.
		/// </summary>
		/// <param name="subs">Substitutions mapping keywords to replacement values.</param>
		/// <param name="mode">Whether to replace values or scan for unreplaced keywords.</param>
		void DoSubstitutions( Substitutions subs, SubstitutionMode mode );
	}
	
	/// <summary>
	/// Controls how we process a report if associated with a competing product.
	/// </summary>
	public enum LicenseType
	{
		/// <summary>
		/// Indoor Air Quality ARGUS Would be the default in most cases.
		/// </summary>
		IAQ			= 0,
		/// <summary>
		/// Trial processing of the report.
		/// </summary>
		Trial		= 1,
		/// <summary>
		/// Not yet known (before the generator hands its mode on).
		/// </summary>
		Unknown		= 2,
		/// <summary>
		/// Free processing, as the generator starts.
		/// </summary>
		Free		= 3,
		None		= Free,
	}

	/// <summary>
	/// Every <c>IReportElement</c> must identify itself by one of these codes. 
	/// </summary>
	public enum ReportElements
	{
        /// <summary>
        ///     Error: Cannot load the specified report element.
        /// </summary>
        Error = 0,

        /// <summary>
        ///     Header: This is the header at the top of each page.
        /// </summary>
        Header = 1,

        /// <summary>
        ///     Footer: This is the footer at the bottom of each page.
        /// </summary>
        Footer = 2,

        /// <summary>
        ///     Cover: This is the cover page containing the client name, address, floor plan and so on.
        /// </summary>
        Cover = 3,

        /// <summary>
        ///     Text Block: This is a block of text.
        /// </summary>
        TextBlock = 4,

        /// <summary>
        ///     Location Picturess: This is a table of location pictures.
        /// </summary>
        Locations = 5,

        /// <summary>
        ///     Site Table: This is a list of measurement sites.
        /// </summary>
        SiteTable = 6,

        /// <summary>
        ///     Page Break: A break separating two pages.
        /// </summary>
        PageBreak = 7,

        /// <summary>
        ///     Outdoor Air Table: Outdoor comparison data.
        /// </summary>
        OutdoorAirTable = 8,

        /// <summary>
        ///     Measurement Parameter: Data for a single measured variable.
        /// </summary>
        MeasurementParameter = 9,

        /// <summary>
        ///     Calibration: Any dated calibration entries.
        /// </summary>
        Calibration = 10,

        /// <summary>
        ///     Equipment: The model and serial number of equipment used for this data set.
        /// </summary>
        Equipment = 11,

        /// <summary>
        ///     Linked File: A Word or another Argus file to paste into this report.
        /// </summary>
        LinkedFile = 12,

        /// <summary>
        ///     Image: An image.
        /// </summary>
        Image = 13,

        /// <summary>
        ///     Primary Site: Primary sample site; used for microbial qualification only.
        /// </summary>
        PrimarySite = 14,

        /// <summary>
        ///     Automatic Alarm Checkbox: Automatic alarm checkbox; used for microbial qualification only.
        /// </summary>
        AutoAlarmData = 15,

        /// <summary>
        ///     Text: Generic text block, with replacement variables.
        /// </summary>
        Text = 16,

        /// <summary>
        /// Values from here on are stored in saved files, so existing numbers must never be
        /// renumbered or reused; new kinds go at the end.
        /// </summary>
        LEED = 17,

        /// <summary>
        /// Elements identify themselves by this code when loading, and an unknown code would be
        /// treated as Error.
        /// </summary>
        WELL = 18,

        /// <summary>
        /// Last defined code; keep the numbering contiguous when adding further elements after it.
        /// </summary>
        OnePage = 19,
	}

	/// <summary> Controls how we do a substitution; replace the value or scan for unreplaced keywords.
	/// 	
	/// </summary>
	public enum SubstitutionMode
	{
		/// <summary>
		/// Writes replacement values into the element text.
		/// </summary>
		Replace,	// replace values
		/// <summary>
		/// Leaves the text unchanged and only reports keywords that have no substitution.
		/// </summary>
		Scan		// scan unreplaced keywords
	}
}
