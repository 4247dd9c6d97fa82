/*
 * Declares what the report generator can do with an output document: start one, set up the cover
 * page, header, footer and margins, and add headings, paragraphs, sections, tables and images. It
 * can then complete, save as an OutputType and close the document. Text styles are given as
 * FontType values.
 */
using com.PrineRex.Utilities;
using System;
using System.Data;
using System.Drawing;

namespace com.PrineRex.DocumentInterface
{
	/// <summary>
	/// A report document the generator writes into.
	/// </summary>
	public interface IARGDocument
	{
		ErrorLogger Logger { get; set; }
		/// <summary>
		/// There is only a setter, so callers can switch page breaks but cannot read the setting
		/// back.
		/// </summary>
		bool AddPageBreaks { set; }

		bool StartNewDocument(string filename);
		void Complete();
		bool Save(string filename, OutputType savetype);
		void Close();

		void CoverPage(string logopath, string company, string text1, string text2);
		void HeaderFooter(string header, string footer, bool addpagenumbers);
		void Margins(System.Drawing.Printing.Margins margins, bool landscape);

		void AddHeading(string text, FontType font);
		void AddParagraph(string text, FontType font);
		void AddParagraphBreak();
		void ForcePageBreak();
		void AddSection(string normaltext, string heading, FontType font);
		void AddSectionRTF(string rtfdata, string heading, FontType font);
		void AddSectionFile(string normalfile, string heading, FontType font);
		void AddTable(DataTable table, float[] widths, string subtext);
		void AddImage(string filename, bool addtodeletions);
		void AddImage(string filename, bool addtodeletions, int forcescale);
		void AddImage(Image image);
		void AddImages(string sectiontitle, string[] filenames, string[] subtexts, string[] titles, bool addtodeletions, int forcescale);
	}
}
