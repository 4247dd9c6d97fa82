/*
 * Builds a report document with Aspose.Words by appending headings, paragraphs, images, data
 * tables, picture tables, legends, a cover page and a header/footer at a DocumentBuilder cursor,
 * using a set of named paragraph styles. StartNewDocument must run first: it sets _document and
 * _documentbuilder and creates the styles that the other methods look up by name. AddSectionFile
 * and AddSectionRTF only place bookmarked empty paragraphs and record bookmark-to-file pairs in
 * _documentsubstitutions. Complete later imports each of those files after its bookmark. Files
 * listed in _deletestack are deleted by Close, so Close must follow Complete, because Complete
 * reads those files.
 */
using com.PrineRex.Utilities;
using System;
using System.IO;
using System.Data;
using System.Collections.Specialized;
using System.Drawing;
using Aspose.Words;
using Aspose.Words.Tables;
using System.Drawing.Printing;

namespace com.PrineRex.DocumentInterface
{
	/// <summary>
	/// Holds one document and its builder at a time, so a new StartNewDocument call replaces both;
	/// all content methods write at the builder's current position, in the order they are called.
	/// </summary>
	public class OpenWordInterface : IARGDocument
	{
        private const string _STNDFONT="Microsoft Sans Serif";
        /// <summary>
        /// Style names that CreateStyles adds and that GetStyle, GetHeaderStyle, AddTable,
        /// AddLegend, AddPictureTable and CoverPage look up; a name changed here changes both the
        /// creation and every lookup.
        /// </summary>
        private const string _STYLENORMAL = "ARG Normal";
        private const string _STYLEHEADING1 = "ARG Heading1";
        private const string _STYLEHEADING2 = "ARG Heading2";
        private const string _STYLEHEADING3 = "ARG Heading3";
        private const string _STYLESMALL = "ARG Small";
        private const string _STYLETABLE = "ARG Table";
        private const string _STYLEHEADER = "ARG HeaderFooter";
        private const string _STYLECOVER1= "ARG Cover1";
        private const string _STYLECOVER2 = "ARG Cover2";
        private const string _STYLECOVER3 = "ARG Cover3";
        /// <summary>
        /// Locale id given to each created style, reapplied to every style at the end of
        /// CreateStyles, and applied again before each Save.
        /// </summary>
        private const int   _LOCALID = 1033;

        /// <summary>
        /// Counter shared by AddSectionFile (bookmark names REPLACE0, REPLACE1, ...) and
        /// AddSectionRTF (temp file names), so one AddSectionRTF call uses two values: from 0 it
        /// writes tempargrtf0.rtf, then the bookmark becomes REPLACE1 and the counter ends at 2.
        /// </summary>
        private int      _idents = 0;
        private Document _document = null;
        private DocumentBuilder _documentbuilder = null;

        /// <summary>
        /// Maps bookmark name to source file path; AddSectionFile fills it and ProcessSubstitutions
        /// reads it, and it is never cleared.
        /// </summary>
        private NameValueCollection _documentsubstitutions = new NameValueCollection();
        /// <summary>
        /// Paths that CleanUp deletes; the same path may appear more than once, and a failed
        /// deletion is ignored.
        /// </summary>
        private StringCollection _deletestack = new StringCollection();
        /// <summary>
        /// False by default, so AddPageBreak and ForcePageBreak insert nothing until the
        /// AddPageBreaks setter turns it on.
        /// </summary>
        private bool _addpagebreaks = false;
        /// <summary>
        /// Only stored and returned through DisclaimerAdded; no other member of this class reads
        /// it.
        /// </summary>
        private bool _disclaimeradded=false;
        /// <summary>
        /// StartNewDocument calls _logger.Add on every path, and most catch blocks call it too, so
        /// Logger must be set before StartNewDocument.
        /// </summary>
        private ErrorLogger _logger = null;

        /// <summary>
        /// Write-only; it is read only through AddPageBreak and ForcePageBreak.
        /// </summary>
        public bool AddPageBreaks
        {
            set { _addpagebreaks = value; }
        }

        public bool DisclaimerAdded
        {
            get { return _disclaimeradded; }
            set{ _disclaimeradded = value; }
        }

        public ErrorLogger Logger
        {
            get { return _logger; }
            set { _logger = value; }
        }
        #region License+Clean+Cleanup
        
        /// <summary>
        /// Constructor.
        /// </summary>
        public OpenWordInterface()
		{
            // The license file is named by a bare relative path. Any failure to load it is
            // rethrown as a plain Exception that carries only the message text, so the original
            // exception type is not passed on.
            try
            {
                Aspose.Words.License l = new Aspose.Words.License();
                l.SetLicense(@"Aspose.Words.lic");
            }
            catch(Exception e)
            {
                throw new Exception("FATAL: Unable to start Word Interface :: "+e.Message);
            }
        }
        /// <summary>
        /// Clean up.
        /// </summary>
        private void CleanUp()
        {
            // Each delete runs in its own try so that one missing or locked file does not stop the
            // rest from being removed.
            foreach(string f in _deletestack)
            {
                try
                {
                    File.Delete(f);
                }
                catch 
                {
                }
            }
            // Clearing the list makes a second Close call do nothing.
            _deletestack.Clear();
        }
        
        #endregion

        #region StylesAndFormatting
        /// <summary>
        /// Gets a standard style.
        /// </summary>
        /// <param name="ft">Type of font</param>
        /// <returns>Style.</returns>
        private Aspose.Words.Style GetStyle(FontType ft)
        {
            // Starts from the normal style, so any FontType value that the switch does not match
            // falls back to the normal style.
            Style s = _document.Styles[_STYLENORMAL];

            switch (ft)
            {
                case FontType.Normal: s = _document.Styles[_STYLENORMAL]; break;
                case FontType.Heading1: s = _document.Styles[_STYLEHEADING1]; break;
                case FontType.Heading2: s = _document.Styles[_STYLEHEADING2]; break;
                case FontType.Heading3: s = _document.Styles[_STYLEHEADING3]; break;
                case FontType.Small: s = _document.Styles[_STYLESMALL]; break;
            }

            return s;
        }

        /// <summary>
        /// Gets the header or footer style.
        /// </summary>
        /// <returns>Style</returns>
        private Aspose.Words.Style GetHeaderStyle()
        {
            // Used for both the header and the footer paragraph.
            return _document.Styles[_STYLEHEADER];
        }

        /// <summary>
        /// Gets the number of pages in the document.
        /// </summary>
        /// <returns>Int pages.</returns>
        public int GetPageCount()
        {
            try
            {
                // Any exception while reading PageCount is swallowed, so a return of 0 means
                // either no pages or a failure.
                return this._document.PageCount;
            }
            catch 
            {
            }

            return 0;
        }

        #endregion

        #region Operations
        /// <summary>
        /// Create a new word document.
        /// </summary>
        /// <param name="filename">Filename to load(Empty String if new)</param>
        /// <returns>Success</returns>
        public bool StartNewDocument(string filename)
        {
            // Loads an existing file only when the name is non-empty and the file exists;
            // otherwise, or when loading throws, it starts a blank document.
            if ((filename != null)&&(filename.Length > 0)&&(File.Exists(filename)))
            {
                try
                {
                    // Logs before the load, so the log shows the name of a file that then failed
                    // to load.
                    this._logger.Add("NewDoc=" + filename, ErrorLogger.ErrorType.Information, "StartNewDocument");
                    _document = new Aspose.Words.Document(filename);
                }
                catch (Exception ee)
                {
                    this._logger.Add("Error starting new document.", ee, ErrorLogger.ErrorType.Error, "OpenWord:StartNewDocument");
                    _document = new Aspose.Words.Document();
                }
            }
            else
            {
                this._logger.Add("NewDoc= Blank", ErrorLogger.ErrorType.Information, "StartNewDocument");
                _document = new Aspose.Words.Document();
            }

            try
            {
                _documentbuilder = new DocumentBuilder(_document);
                // Moving to the end makes new content follow any text already in a loaded file.
                _documentbuilder.MoveToDocumentEnd();
            }
            catch(Exception er)
            {
                this._logger.Add("Document Builder Error", er, ErrorLogger.ErrorType.Error, "StartNewDocument");
            }
           
            try
            {
                // Styles.Add fails on a style that cannot be added, for example because of a name
                // clash in a loaded file. The catch logs it, and the styles added before the
                // failure stay in place.
                CreateStyles();
            }
            catch(Exception es)
            {
                this._logger.Add("Create Styles Error", es, ErrorLogger.ErrorType.Error, "StartNewDocument");
            }


            // Returns true on every path, so a fallback to a blank document shows only in the log.
            return true;
        }

        private void CreateStyles()
        {
            // Create normal
            Style normal = _document.Styles.Add(StyleType.Paragraph, _STYLENORMAL);
            // Font attributes are cleared before setting size and name, so only the values set
            // here apply to this style.
            normal.Font.ClearFormatting();
            normal.Font.Size = 10;
            normal.Font.Name = _STNDFONT;
            normal.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            normal.Font.LocaleId = _LOCALID;

            // Create Small
            Style small = _document.Styles.Add(StyleType.Paragraph, _STYLESMALL);
            small.Font.ClearFormatting();
            small.Font.Size = 8;
            small.Font.Name = _STNDFONT;
            small.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            small.Font.LocaleId = _LOCALID;

            // Create Table Style
            Style table = _document.Styles.Add(StyleType.Paragraph, _STYLETABLE);
            table.Font.ClearFormatting();
            table.Font.Size = 8;
            table.Font.Name = _STNDFONT;
            table.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            table.Font.LocaleId = _LOCALID;

            // Create Heading1
            Style heading1 = this._document.Styles.Add(StyleType.Paragraph,_STYLEHEADING1);
            // The heading styles set bold and paragraph spacing in points: 20 before and after for
            // Heading1, 15 for Heading2, 10 for Heading3.
            heading1.Font.Size = 16;
            heading1.Font.Bold = true;
            heading1.Font.Name = _STNDFONT;
            heading1.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            heading1.ParagraphFormat.SpaceAfter=20;
            heading1.ParagraphFormat.SpaceBefore = 20;
            heading1.Font.LocaleId = _LOCALID;

            // Create Heading2
            Style heading2 = this._document.Styles.Add(StyleType.Paragraph, _STYLEHEADING2);
            heading2.Font.Size = 14;
            heading2.Font.Bold = true;
            heading2.Font.Name = _STNDFONT;
            heading2.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            heading2.ParagraphFormat.SpaceAfter = 15;
            heading2.ParagraphFormat.SpaceBefore = 15;
            heading2.Font.LocaleId = _LOCALID;

            // Create Heading3
            Style heading3 = this._document.Styles.Add(StyleType.Paragraph, _STYLEHEADING3);
            heading3.Font.Size = 12;
            heading3.Font.Bold = true;
            heading3.Font.Name = _STNDFONT;
            heading3.ParagraphFormat.Alignment = ParagraphAlignment.Left;
            heading3.ParagraphFormat.SpaceAfter = 10;
            heading3.ParagraphFormat.SpaceBefore = 10;
            heading3.Font.LocaleId = _LOCALID;

            // Create Heading of Header
            Style header = this._document.Styles.Add(StyleType.Paragraph, _STYLEHEADER);
            // Paragraphs in the header and footer are centred at 9 points; HeaderFooter applies
            // this style to both.
            header.Font.Size = 9;
            header.Font.Bold = false;
            header.Font.Name = _STNDFONT;
            header.Font.LocaleId = _LOCALID;
            header.ParagraphFormat.Alignment = ParagraphAlignment.Center;

            // The three cover styles step down from 18 to 14 to 12 points and are all centred;
            // only CoverPage uses them.
            Style cover1 = this._document.Styles.Add(StyleType.Paragraph, _STYLECOVER1);
            cover1.Font.Size = 18;
            cover1.Font.Bold = true;
            cover1.Font.Name = _STNDFONT;
            cover1.Font.LocaleId = _LOCALID;
            cover1.ParagraphFormat.Alignment = ParagraphAlignment.Center;
            cover1.ParagraphFormat.SpaceAfter = 25;
            cover1.ParagraphFormat.SpaceBefore = 25;

            Style cover2 = this._document.Styles.Add(StyleType.Paragraph, _STYLECOVER2);
            cover2.Font.Size = 14;
            cover2.Font.Bold =true;
            cover2.Font.Name = _STNDFONT;
            cover2.ParagraphFormat.Alignment = ParagraphAlignment.Center;
            cover2.ParagraphFormat.SpaceAfter = 20;
            cover2.ParagraphFormat.SpaceBefore = 20;
            cover2.Font.LocaleId = _LOCALID;

            Style cover3 = this._document.Styles.Add(StyleType.Paragraph, _STYLECOVER3);
            // Unlike the others, cover3 clears paragraph formatting, not font formatting, before
            // its values are set.
            cover3.ParagraphFormat.ClearFormatting();
            cover3.Font.Size = 12;
            cover3.Font.Bold = false;
            cover3.Font.Name = _STNDFONT;
            cover3.ParagraphFormat.Alignment = ParagraphAlignment.Center;
            cover3.Font.LocaleId = _LOCALID;

            // Reapplies the locale to every style in the document, including built-in styles and
            // styles from a loaded file, and skips styles whose Font is null.
            foreach(Style s in _document.Styles)
            {
                if (s.Font != null)
                {
                    s.Font.LocaleId = _LOCALID;
                }
            }


        }
        /// <summary>
        /// Close off the document.
        /// </summary>
        public void Close()
        {
            // Deletes only the queued temporary files; the in-memory document and builder are left
            // as they are.
            CleanUp();
        }
        /// <summary>
        /// Save the document to disk.
        /// </summary>
        /// <param name="filename">File to save.</param>
        /// <param name="savetype">Type of file.</param>
        /// <returns>Success</returns>
        public bool Save(string filename, OutputType savetype)
        {
          
            try
            {

                // The locale is reapplied just before writing, so that styles added after
                // CreateStyles, such as those imported by ProcessSubstitutions, also get it.
                foreach (Style s in _document.Styles)
                {
                    if (s.Font != null)
                    {
                        s.Font.LocaleId = _LOCALID;

                    }
                }

                #region TEXT
                // Save does not run Complete, so the bookmarked placeholders stay empty unless
                // Complete was called first.
                if (savetype == OutputType.Text)
                {
                    _document.Save(filename, SaveFormat.Text);
                }
                #endregion

                #region DOC
                if (savetype == OutputType.Word)
                {
                    _document.Save(filename, SaveFormat.Doc);

                }
                #endregion

                #region RTF
                if (savetype == OutputType.RTF)
                {
                    _document.Save(filename, SaveFormat.Rtf);
                }
                #endregion

                // Only the types above are written; any other type (e.g. Pdf) writes no file.
                return (savetype == OutputType.Text) || (savetype == OutputType.Word) || (savetype == OutputType.RTF);
            }
            catch (Exception ee)
            {
                // Any write failure, such as a locked target file, is logged and turns into a
                // false return.
                this._logger.Add("Error Saving Document.", ee, ErrorLogger.ErrorType.Error, "OpenWord:Save");
            }

            return false;
            
        }
        /// <summary>
        /// Margins in (0.01 Inch) units.
        /// </summary>
        /// <param name="margins">Margins top-bottom, left-right.</param>
        /// <param name="landscape">Landscape else portrait.</param>
        public void Margins(System.Drawing.Printing.Margins margins, bool landscape)
        {
            // PageSetup here belongs to the section under the builder's cursor, and the paper size
            // is always set to Letter.
            PageSetup setup = _documentbuilder.PageSetup;
            setup.PaperSize = Aspose.Words.PaperSize.Letter;

            if (landscape)
            {
                setup.Orientation = Orientation.Landscape;
            }
            else
            {
                setup.Orientation = Orientation.Portrait;
            }

            // Values are hundredths of an inch, and dividing by 100.0 avoids integer division: Top
            // = 75 gives 0.75 inch, where 75 / 100 would give 0.
            setup.TopMargin = ConvertUtil.InchToPoint(margins.Top / 100.0);
            setup.BottomMargin = ConvertUtil.InchToPoint(margins.Bottom / 100.0);
            setup.LeftMargin = ConvertUtil.InchToPoint(margins.Left / 100.0);
            setup.RightMargin = ConvertUtil.InchToPoint(margins.Right / 100.0);
            // The header and footer distance is fixed at 0.2 inch, whatever margins are passed in.
            setup.HeaderDistance = ConvertUtil.InchToPoint(0.2);
            setup.FooterDistance = ConvertUtil.InchToPoint(0.2);

        }
        /// <summary>
        /// Gets the printable area.
        /// </summary>
        /// <returns>Width of page.</returns>
        private double GetPrintableWidth()
        {
            // The result, in points, is the page width minus the left and right margins of the
            // current section, so Margins should run before any image or table that sizes itself
            // from this value.
            PageSetup setup = _documentbuilder.PageSetup;
            return setup.PageWidth - setup.LeftMargin - setup.RightMargin;
        }
        /// <summary>
        /// Add heading.
        /// </summary>
        /// <param name="text">Text.</param>
        /// <param name="font">Font.</param>
        public void AddHeading(string text, FontType font)
        {
            // The style set on the builder stays in force for the paragraphs that follow, until
            // another call changes it.
            _documentbuilder.ParagraphFormat.Style = GetStyle(font);
            _documentbuilder.Writeln(text);
        }

        /// <summary>
        /// Adds break to document.
        /// </summary>
        public void AddParagraphBreak()
        {
            _documentbuilder.InsertBreak(BreakType.ParagraphBreak);
        }

        /// <summary>
        /// Add page break.
        /// </summary>
        public void AddPageBreak()
        {
            // Does nothing unless AddPageBreaks was set to true.
            if (_addpagebreaks)
            {
                _documentbuilder.InsertBreak(BreakType.PageBreak);
            }
        }

        /// <summary>
        /// Force a page break.
        /// </summary>
        public void ForcePageBreak()
        {
            if(_addpagebreaks)
            {
                // Has the same effect as calling AddPageBreak directly.
                AddPageBreak();
            }
        }

        /// <summary>
        /// Add normal paragraph.
        /// </summary>
        /// <param name="text">Text.</param>
        /// <param name="font">Font.</param>
        public void AddParagraph(string text,FontType font)
        {
            // Same steps as AddHeading; both write the text as its own paragraph in the chosen
            // style.
            _documentbuilder.ParagraphFormat.Style = GetStyle(font);
            _documentbuilder.Writeln(text);
        }

        /// <summary>
        /// Add Image.
        /// </summary>
        /// <param name="filename">Filename of image.</param>
        public void AddImage(string filename, bool addtodeletions, int forcescale)
        {
            // The file is queued for deletion only after a successful insertion; if loading or
            // inserting throws, the exception propagates and the path is not queued.
            Image img = ImageRelated.Load(filename);
            AddImage(img, forcescale);
            if (addtodeletions)
            {
                _deletestack.Add(filename);
            }
        }

        public void AddImage(string filename, bool addtodeletions)
        {
            Image img = ImageRelated.Load(filename);
            // Uses the fit-to-width overload, which has no forced scale.
            this.AddImage(img);
            if (addtodeletions)
            {
                _deletestack.Add(filename);
            }
        }
        /// <summary>
        /// Add image.
        /// </summary>
        /// <param name="image">Image object.</param>
        public void AddImage(Image image)
        {

            // An image narrower than the printable width goes in at its natural size. A wider one
            // is scaled to exactly that width, keeping its proportions: for a 468 pt width and an
            // image of 936 x 600 pt, s = 0.5 and the image becomes 468 x 300 pt.
            double pw = GetPrintableWidth();
           
            double w = ConvertUtil.PixelToPoint(image.Width);
            double h = ConvertUtil.PixelToPoint(image.Height);

            // An image exactly as wide as the printable area takes the else branch with s = 1, so
            // it keeps its size.
            if (w < pw)
            {
                _documentbuilder.InsertImage(image);
            }
            else
            {
                double s = pw / w;
                w = w * s;
                h = h * s;
                _documentbuilder.InsertImage(image, w, h);
            }

            // Ends the paragraph that holds the image, so the next content starts on a new line.
            _documentbuilder.Writeln();
        }
        /// <summary>
        /// Add image.
        /// </summary>
        /// <param name="image">Image object.</param>
        public void AddImage(Image image, int forcescale)
        {

            // forcescale of 100 or more keeps the natural size. A value from 21 to 99 multiplies
            // the size by forcescale / 100. A value of 20 or less, including 0 or a negative
            // value, inserts the fitted size with no extra scaling.
            double pw = GetPrintableWidth();

            double w = ConvertUtil.PixelToPoint(image.Width);
            double h = ConvertUtil.PixelToPoint(image.Height);

            if (w < pw)
            {
                if (forcescale >= 100)
                {
                    _documentbuilder.InsertImage(image);
                }
                else
                {
                    // For a narrow image, e.g. 200 pt wide with forcescale 50, the image is
                    // inserted at 100 pt.
                    if ((forcescale > 20) && (forcescale < 100))
                    {
                        double scale = forcescale / 100.0;
                        w = w * scale;
                        h = h * scale;
                    }

                    _documentbuilder.InsertImage(image, w, h);
                }
            }
            else
            {
                // Wide images are first fitted to the printable width and then scaled: with a 468
                // pt width, a 936 pt image and forcescale 50, the image ends at 234 pt.
                double s = pw / w;
                w = w * s;
                h = h * s;

                if ((forcescale > 20) && (forcescale < 100))
                {
                    double scale = forcescale / 100.0;
                    w = w * scale;
                    h = h * scale;
                }

                _documentbuilder.InsertImage(image, w, h);
            }

            _documentbuilder.Writeln();
        }

        /// <summary>
        /// Adds a section of images.
        /// </summary>
        /// <param name="sectiontitle">Section title.</param>
        /// <param name="filenames">Files.</param>
        /// <param name="subtexts">Subtexts</param>
        /// <param name="titles">Titles.</param>
        public void AddImages(string sectiontitle, string[] filenames, string[] subtexts, string[] titles, bool addtodeletions, int forcescale)
        {
            // Lays out images in a grid table: one column by default, two columns with forcescale
            // fixed at 50 when forcescale is below 70, and three columns at 33 in landscape, which
            // overrides the other cases.
            ForcePageBreak();
            AddHeading(sectiontitle, FontType.Heading3);
            int count = filenames.Length;
           
            int pc = 1;
            if (forcescale < 70)
            {
                pc = 2;
                forcescale = 50;
            }

            if (_documentbuilder.PageSetup.Orientation == Orientation.Landscape)
            {
                pc = 3;
                forcescale = 33;
            }

            // Rows = count / columns, rounded up: 5 images in 2 columns gives 2 rows plus 1 for
            // the remainder, so 3 rows.
            int rows = count / pc;
            if ((count % pc) > 0)
            {
                rows++;
            }

            int index = 0;

            // Each column gets an equal share of the printable width. Images are scaled against
            // the full printable width, not the cell, so forcescale 50 or 33 gives images about
            // one column wide.
            double w = GetPrintableWidth() / pc;

            _documentbuilder.CellFormat.ClearFormatting();
            _documentbuilder.StartTable();
            _documentbuilder.RowFormat.HeadingFormat = false;
            for (int r = 0; r < rows; r++)
            {
                for (int c = 0; c < pc; c++)
                {
                    // Cells past the last file still get inserted with empty strings, so the last
                    // row stays complete. titles and subtexts may be shorter than filenames, and
                    // missing entries count as empty.
                    string subtext="";
                    string title="";
                    string filename="";

                    if (index < count)
                    {
                        filename = filenames[index];
                    }
                    if (index < subtexts.Length)
                    {
                        subtext = subtexts[index];
                    }
                    if (index < titles.Length)
                    {
                        title = titles[index];
                    }
                    index++;


                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = w;
                    _documentbuilder.CellFormat.BottomPadding = 5;
                    _documentbuilder.CellFormat.TopPadding = 5;
                    _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;

                    if (title.Length > 0)
                    {
                        _documentbuilder.ParagraphFormat.Style = GetStyle(FontType.Normal);
                        _documentbuilder.Writeln(title);
                    }

                    if (filename.Length > 0)
                    {
                        // The cell's paragraph format is the one last set on the builder. The
                        // title, when present, has just set the normal style.
                        this.AddImage(filename,addtodeletions, forcescale);
                        if (subtext.Length > 0)
                        {
                            _documentbuilder.ParagraphFormat.Style = GetStyle(FontType.Small);
                            // Write, not Writeln, so the caption stays in the last paragraph of
                            // the cell.
                            _documentbuilder.Write(subtext);
                        }

                    }
                }
                _documentbuilder.EndRow();
            }

            _documentbuilder.EndTable();

            
        }
        /// <summary>
        /// Add a data table.
        /// </summary>
        /// <param name="table">DataTable</param>
        /// <param name="widths">Widths of columns (NULL for automatic).</param>
        /// <param name="subtext">Text under the table.</param>
        public void AddTable(DataTable table,float[] widths,string subtext)
        {
            try
            {
                // widths are in inches. Given widths are taken from the printable width, and the
                // remaining columns share what is left equally: with 6.5 in printable, 4 columns
                // and widths {1, 2}, columns 3 and 4 get 1.75 in each.
                double pw = this.GetPrintableWidth();
                int rows = table.Rows.Count;
                int columns = table.Columns.Count;

                double[] mw = new double[columns];

                for (int i = 0; i < columns; i++)
                {
                    mw[i] = ConvertUtil.InchToPoint(1.5);
                }


                double minus = pw;

                int pos = 0;
                if(widths != null)
                {
                    try
                    {
                        // If widths has more entries than the table has columns, mw[pos++] throws
                        // once pos reaches the column count. The empty catch ends the loop with
                        // every column already set.
                        for(int i=0;i < widths.Length;i++)
                        {
                            double ww = ConvertUtil.InchToPoint(widths[i]);
                            minus -= ww;
                            mw[pos++] = ww;
                        }
                    }
                    catch
                    {
                    }
                }

                if (columns > pos)
                {
                    double ow = minus / (columns-pos);

                    for(int i=pos; i < columns;i++)
                    {
                        mw[i] = ow;
                    }
                }
                
                // The table style is set before the header row, so header cells are 8 points.
                _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLETABLE];
                

                _documentbuilder.CellFormat.ClearFormatting();
                _documentbuilder.StartTable();
                // The header row is marked as a heading row, so it repeats at the top of each page
                // the table spans. It is turned off again before the data rows.
                _documentbuilder.RowFormat.HeadingFormat = true;

                Color backgcolor = Color.LightGray;
                Color col1 = Color.White;
                Color col2 = Color.AliceBlue;

                for (int i = 0; i < columns; i++)
                {
                    string col = table.Columns[i].ColumnName;
                    // An extended property "Verbose_" + column name, when present, replaces the
                    // column name as the header text.
                    if (null != table.ExtendedProperties["Verbose_" + col])
                    {
                        col = table.ExtendedProperties["Verbose_" + col].ToString(); ;
                    }


                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = mw[i];
                    _documentbuilder.CellFormat.Shading.BackgroundPatternColor = backgcolor;
                    _documentbuilder.CellFormat.BottomPadding = 5;
                    _documentbuilder.CellFormat.TopPadding = 5;
                    _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;
                    _documentbuilder.Write(col);
                }
                _documentbuilder.EndRow();

                _documentbuilder.RowFormat.HeadingFormat = false;
                _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLETABLE];
                // Toggled at the start of each row, so the first data row is white, the second
                // AliceBlue, and so on alternately.
                bool one = false;
                for (int r = 0; r < rows; r++)
                {
                    one = !one;
                    DataRow row = table.Rows[r];

                    for(int i=0;i < columns ;i++)
                    {
                        string col = table.Columns[i].ColumnName;
                        // An optional "Format_" + column name extended property supplies a format
                        // string for DateTime and Double columns; a null format gives the default
                        // ToString output.
                        string format = (string)table.ExtendedProperties["Format_" + col];

                        string cd="";

                        // DBNull shows as an empty cell. Only DateTime, Double and String columns
                        // produce text; a value of any other column type also leaves the cell
                        // empty.
                        if (!(row[i] is System.DBNull))
                        {
                            Type ctype = table.Columns[i].DataType;

                            if (ctype.ToString().CompareTo("System.DateTime") == 0)
                            {
                                DateTime dt = (DateTime)row[i];

                                if (format != null)
                                {
                                    cd = dt.ToString(format);
                                }
                                else
                                {
                                    cd = dt.ToString();
                                }
                            }
                            if (ctype.ToString().CompareTo("System.Double") == 0)
                            {
                                // d starts at Double.MaxValue and is reset to it when the cast or
                                // format fails, so a failed value never passes the "< 10" tests
                                // below.
                                double d= Double.MaxValue;
                                try
                                {
                                    d = (double)row[i];
                                    cd = d.ToString(format);
                                }
                                catch
                                {
                                    d = Double.MaxValue;
                                    cd = "";
                                }

                                // Matches raw column names, not the Verbose_ header text, that
                                // start with "HCHO" (any case) or "formaldehyde"
                                // (case-insensitive). If the name contains "ppb", values below 10
                                // show "< 10"; otherwise values below 10 show "< 12". A value of
                                // exactly 0 shows "---" in either case. Example: column "HCHO mg"
                                // with value 3.2 shows "< 12".
                                if ((col.ToUpper().StartsWith("HCHO")) || (col.ToLower().StartsWith("formaldehyde")))
                                {
                                    if (col.ToLower().Contains("ppb"))
                                    {
                                        if (d < 10)
                                        {
                                            cd = "< 10";
                                        }
                                    }
                                    else
                                    {
                                        if (d < 10)
                                        {
                                            cd = "< 12";
                                        }
                                    }

                                    if (d == 0.0)
                                    {
                                        cd = "---";
                                    }
                                }


                            }
                            if (ctype.ToString().CompareTo("System.String") == 0)
                            {
                                cd = (string)row[i];
                            }
                        }

                        _documentbuilder.InsertCell();
                        _documentbuilder.CellFormat.Width = mw[i];
                        _documentbuilder.CellFormat.ClearFormatting();
                        // Data cells use 3 points of top and bottom padding against 5 in the
                        // header row, so data rows are tighter.
                        _documentbuilder.CellFormat.BottomPadding = 3;
                        _documentbuilder.CellFormat.TopPadding = 3;
                        _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;

                        if (one)
                        {
                            _documentbuilder.CellFormat.Shading.BackgroundPatternColor = col1;
                        }
                        else
                        {
                            _documentbuilder.CellFormat.Shading.BackgroundPatternColor = col2;
                        }
                        _documentbuilder.Write(cd);

                    }

                    _documentbuilder.EndRow();
                }

                _documentbuilder.EndTable();
                // A null subtext throws here, after the table is already written. The catch logs
                // it, and the trailing paragraph is not added.
                if (subtext.Length > 0)
                {
                    _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLESMALL];
                    _documentbuilder.Writeln(subtext);
                }

                // A separate paragraph keeps whatever follows from joining onto the table.
                _documentbuilder.InsertParagraph();
                
            }
            catch(Exception ee)
            {
                // Rows written before a failure stay in the document; the error is only logged.
                this._logger.Add("Error building table.", ee, ErrorLogger.ErrorType.Error, "OpenWord:InsertTable");
            }
        }
        /// <summary>
        /// Add a standard section.
        /// </summary>
        /// <param name="normaltext">Normal body text.</param>
        /// <param name="heading">Heading of section (optional).</param>
        /// <param name="font">Font of heading.</param>
        public void AddSection(string normaltext, string heading, FontType font)
        {
            // KeepWithNext holds the heading on the same page as the body text, and it is turned
            // off again before the body, so the setting does not carry on to later paragraphs.
            if ((heading != null) && (heading.Length > 0))
            {
                _documentbuilder.ParagraphFormat.KeepWithNext = true;
                _documentbuilder.ParagraphFormat.Style = GetStyle(font);
                _documentbuilder.Writeln(heading);
            }

            _documentbuilder.ParagraphFormat.KeepWithNext = false;
            _documentbuilder.ParagraphFormat.Style = GetStyle(FontType.Normal);
            _documentbuilder.Writeln(normaltext);

        }
        /// <summary>
        /// Add section from either .txt,.rtf, or .doc
        /// </summary>
        /// <param name="normalfile">File to add.</param>
        /// <param name="heading">Heading of section (optional).</param>
        /// <param name="font">Font of heading.</param>
        public void AddSectionFile(string normalfile, string heading, FontType font)
        {

            // The heading follows the same keep-with-next rule as AddSection. The file itself is
            // not read here, only recorded, so it must still exist when Complete runs.
            if ((heading != null) && (heading.Length > 0))
            {
                _documentbuilder.ParagraphFormat.Style = GetStyle(font);
                _documentbuilder.ParagraphFormat.KeepWithNext = true;
                _documentbuilder.Writeln(heading);
            }

            _documentbuilder.ParagraphFormat.KeepWithNext = false;
            _documentbuilder.ParagraphFormat.Style = GetStyle(FontType.Normal);

            // The counter makes each bookmark name unique, so each bookmark appears once as a key
            // in _documentsubstitutions.
            string ident = "REPLACE" + _idents.ToString();
            _idents++;

            // Wraps one empty paragraph in the bookmark. ProcessSubstitutions later inserts the
            // file's content after that paragraph.
            _documentbuilder.StartBookmark(ident);
            _documentbuilder.Writeln();
            _documentbuilder.EndBookmark(ident);
            _documentsubstitutions.Add(ident, normalfile);
        }

        /// <summary>
        /// Adds a section from RTF
        /// </summary>
        /// <param name="rtfdata">RTF data.</param>
        /// <param name="heading">Heading of section (optional).</param>
        /// <param name="font">Font of heading.</param>
        public void AddSectionRTF(string rtfdata, string heading, FontType font)
        {
            // The temp file sits in an ARGTemp folder under the user's application data folder,
            // and its name uses the shared counter, so it does not clash with earlier sections.
            string directory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\\ARGTemp\\";
            string filename = directory+"tempargrtf" + _idents.ToString() + ".rtf";
            _idents++;
            try
            {
               
                Directory.CreateDirectory(directory);
                // Errors from creating the folder or deleting an old file are ignored; the
                // StreamWriter below opens with append set to false, so it overwrites any leftover
                // file.
                File.Delete(filename);
            }
            catch
            {
            }

            using (StreamWriter writer = new StreamWriter(filename, false))
            {
                // WriteLine adds a line break after the RTF text before the file is closed.
                writer.WriteLine(rtfdata);
            }

            AddSectionFile(filename, heading, font);

            // The file is deleted only by Close, after Complete has imported it; deleting it
            // earlier would leave the placeholder empty.
            _deletestack.Add(filename);

        }

        /// <summary>
        /// Add a table with picture and title and stuff.
        /// </summary>
        /// <param name="rtf1">Lable text.</param>
        /// <param name="rtf2">Item Text.</param>
        /// <param name="image">Image.</param>
        public void AddPictureTable(string rtf1, string rtf2, Image image)
        {
            // Splits the printable width 40/60 between an image cell and a text cell. The image
            // goes in at its natural size, without fitting.
            double pw = GetPrintableWidth() * 0.4;
            double w2 = GetPrintableWidth() * 0.6;

            _documentbuilder.StartTable();

            
            _documentbuilder.CellFormat.ClearFormatting();

            _documentbuilder.InsertCell();
            _documentbuilder.CellFormat.Width = pw;
            _documentbuilder.CellFormat.Shading.BackgroundPatternColor = Color.White;
            _documentbuilder.CellFormat.ClearFormatting();
            _documentbuilder.CellFormat.BottomPadding = 5;
            _documentbuilder.CellFormat.TopPadding = 5;
            _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;
            _documentbuilder.InsertImage(image);

            _documentbuilder.InsertCell();
            _documentbuilder.CellFormat.Width = w2;
            _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLENORMAL];
            // The bookmarks land inside the second cell, so at Complete both RTF texts are
            // imported into that cell, after their placeholder paragraphs.
            AddSectionRTF(rtf1, null, FontType.Normal);
            AddSectionRTF(rtf2, null, FontType.Normal);
           
            _documentbuilder.EndRow();
            _documentbuilder.EndTable();
        }
        /// <summary>
        /// Adds an array of images as a table.
        /// </summary>
        /// <param name="rtf1">Label data.</param>
        /// <param name="rtf2">Item data.</param>
        /// <param name="image">Images</param>
        /// <param name="models">Model names.</param>
        public void AddPictureTable(string[] rtf1s, string[] rtf2s, Image[] images, string[] models)
        {
            try
            {
                // One row per image, with the same 40/60 split. rtf1s, rtf2s and models must have
                // at least images.Length entries; a shorter array throws an index error, which is
                // caught and logged, leaving the rows already written.
                double pw = GetPrintableWidth() * 0.4;
                double w2 = GetPrintableWidth() * 0.6;

                _documentbuilder.StartTable();

                _documentbuilder.CellFormat.ClearFormatting();

                for (int i = 0; i < images.Length; i++)
                {
                    Image img = images[i];

                    string t1 = rtf1s[i];
                    string t2 = rtf2s[i];
                    string model = models[i];

                    double ratio = 0;
                    if (img != null)
                    {
                        // The ratio uses pixel sizes, so the image is scaled to the full cell
                        // width with its shape kept: a 400 x 300 image in a 187.2 pt cell becomes
                        // 187.2 x 140.4 pt.
                        ratio = (double)img.Height / img.Width;
                    }

                    // When img is null, the ratio is 0, but newh is never used because the insert
                    // below is skipped.
                    double neww = pw;
                    double newh = pw * ratio;

                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = pw;
                    _documentbuilder.CellFormat.Shading.BackgroundPatternColor = Color.White;
                    _documentbuilder.CellFormat.BottomPadding = 5;
                    _documentbuilder.CellFormat.TopPadding = 5;
                    _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;
                    if (img != null)
                    {
                        // A null image leaves the cell empty, so the row still has its two cells.
                        _documentbuilder.InsertImage(img, neww, newh);
                    }

                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = w2;
                    _documentbuilder.CellFormat.FitText = true;
                    _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLENORMAL];

                    // The model name goes in as a Heading3 paragraph at the top of the text cell,
                    // followed by the two RTF placeholders.
                    this.AddHeading(model, FontType.Heading3);
                    AddSectionRTF(t1, null, FontType.Normal);
                    AddSectionRTF(t2, null, FontType.Normal);
                    
                    _documentbuilder.EndRow();
                }
                _documentbuilder.EndTable();
            }
            catch (Exception er)
            {
                this._logger.Add("Error adding picture table.", er, ErrorLogger.ErrorType.Error, "OpenWord:AddPictureTable");
            }
        }
        /// <summary>
        /// Adds a row of colors.
        /// </summary>
        /// <param name="names">Color names</param>
        /// <param name="colors">Colors.</param>
        public void AddLegend(string[] names, Color[] colors)
        {
            try
            {
                // Each legend entry is a colour swatch cell (3% of the printable width) and a name
                // cell (17%), so five entries fill 100% of a row.
                double w1 = GetPrintableWidth() * 0.17;
                double w2 = GetPrintableWidth() * 0.03;

                _documentbuilder.StartTable();

                _documentbuilder.CellFormat.Borders.ClearFormatting();
                _documentbuilder.CellFormat.ClearFormatting();

                // colors must have at least as many entries as names; otherwise the index error is
                // caught and logged.
                for (int i = 0; i < names.Length; i++)
                {

                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = w2;
                    _documentbuilder.CellFormat.FitText = false;
                    _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLENORMAL];
                    _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;
                    _documentbuilder.CellFormat.Shading.BackgroundPatternColor = colors[i];

                    _documentbuilder.InsertCell();
                    _documentbuilder.CellFormat.Width = w1;
                    _documentbuilder.CellFormat.FitText = true;
                    _documentbuilder.ParagraphFormat.Style = _document.Styles[_STYLENORMAL];
                    _documentbuilder.CellFormat.VerticalAlignment = CellVerticalAlignment.Center;
                    _documentbuilder.CellFormat.Shading.BackgroundPatternColor = Color.White;
                    this.AddHeading(names[i], FontType.Small);

                    // Ends a row after every fifth entry. With 12 names, rows end after entries 5
                    // and 10, and the last two entries are followed directly by EndTable.
                    if (((i + 1) % 5) == 0)
                    {
                        _documentbuilder.EndRow();
                    }
                   
                }

                _documentbuilder.EndTable();
            }
            catch (Exception er)
            {
                this._logger.Add("Error adding legend table.", er, ErrorLogger.ErrorType.Error, "OpenWord:AddPictureTable");
            }
        }
        /// <summary>
        /// Adds a cover page.
        /// </summary>
        /// <param name="logopath">Logo path.</param>
        /// <param name="company">Company name.</param>
        /// <param name="text1">Document name.</param>
        /// <param name="text2">Title line.</param>
        public void CoverPage(string logopath, string company, string text1, string text2)
        {
           
            // Paragraph formatting is cleared both before and after, so cover styles and the
            // centred logo alignment do not leak into later content.
            _documentbuilder.ParagraphFormat.ClearFormatting();

            bool added = false;

            // Each part is optional and appears only when its string is non-empty; each string
            // must be non-null because Length is read directly.
            if (company.Length > 0)
            {
                Style cover1 = _document.Styles[_STYLECOVER1];
                _documentbuilder.ParagraphFormat.Style = cover1;
                _documentbuilder.Writeln(company);
                added = true;
            }

            if ((logopath.Length > 0) && (File.Exists(logopath)))
            {
                // The logo is centred by setting alignment directly. It is passed with
                // addtodeletions false, so the logo file is never queued for deletion.
                _documentbuilder.ParagraphFormat.Alignment = ParagraphAlignment.Center;
                AddImage(logopath, false);
                added = true;
                AddParagraphBreak();
            }

            if (text1.Length > 0)
            {
                Style cover2 = _document.Styles[_STYLECOVER2];
                _documentbuilder.ParagraphFormat.Style = cover2;
                _documentbuilder.Writeln(text1);
                added = true;
            }

            if (text2.Length > 0)
            {
                Style cover3 = _document.Styles[_STYLECOVER3];
                _documentbuilder.ParagraphFormat.Style = cover3;
                _documentbuilder.Writeln(text2);
                added = true;
            }

            // A break follows the cover only when at least one part was written, and only if
            // AddPageBreaks is on.
            if (added)
            {
                AddPageBreak();
            }

            _documentbuilder.ParagraphFormat.ClearFormatting();
        }

        /// <summary>
        /// Adds a header and footer.
        /// </summary>
        /// <param name="header">Header text.</param>
        /// <param name="footer">Footer text.</param>
        /// <param name="addpagenumbers">True to add page numbers.</param>
        public void HeaderFooter(string header, string footer,bool addpagenumbers)
        {
            PageSetup ps = _documentbuilder.PageSetup;

            // Writes into the primary header and footer of the section under the cursor. The
            // header style is set again after each move because the cursor is now in a different
            // paragraph.
            _documentbuilder.MoveToHeaderFooter(HeaderFooterType.HeaderPrimary);
            _documentbuilder.ParagraphFormat.Style = GetHeaderStyle();
            _documentbuilder.Write(header);
            _documentbuilder.MoveToHeaderFooter(HeaderFooterType.FooterPrimary);
            _documentbuilder.ParagraphFormat.Style = GetHeaderStyle();
            _documentbuilder.Write(footer);
            if (addpagenumbers)
            {
                // The text is followed by live PAGE and NUMPAGES fields, so a footer "Report"
                // renders as "Report  Page 3 of 10".
                _documentbuilder.Write("  Page ");
                _documentbuilder.InsertField("PAGE", "");
                _documentbuilder.Write(" of ");
                _documentbuilder.InsertField("NUMPAGES", "");
            }

            // Moves the cursor back to the body, so content added later goes into the document and
            // not the footer.
            _documentbuilder.MoveToDocumentEnd();
        }
        /// <summary>
        /// Process text file substitutions.
        /// </summary>
        protected void ProcessSubstitutions()
        {
            // Each entry is handled in its own try, so a bad file is logged and the remaining
            // entries still run. A file that no longer exists is skipped silently, leaving its
            // placeholder paragraph empty.
            foreach (string ident in this._documentsubstitutions.AllKeys)
            {
                string source = _documentsubstitutions[ident];

                try
                {

                    if (File.Exists(source))
                    {
                        // The source file is opened as a document in its own right; this is how
                        // .txt, .rtf and .doc sources all end up as nodes.
                        Document sub = new Document(source);
                        // The bookmark's parent is the empty paragraph written by AddSectionFile,
                        // so the file's body goes directly after it, in the same story (body or
                        // table cell).
                        InsertDocument(_document.Range.Bookmarks[ident].BookmarkStart.ParentNode, sub);
                    }
                }
                catch(Exception ee)
                {
                    this._logger.Add("Error processing substitutions.",ee, ErrorLogger.ErrorType.Error, "OpenWord:ProcessSubstitutions");
                }
            }

            
        }

        /// <summary>
        /// Complete document.
        /// </summary>
        public void Complete()
        {
            // Call once. The substitution list is kept, but the bookmarks are gone after the first
            // call, so a second call logs an error for each entry and inserts nothing.
            ProcessSubstitutions();
            // Removes the REPLACE bookmarks from the output; the imported content and the empty
            // placeholder paragraphs remain.
            _document.Range.Bookmarks.Clear();
        }

        /// <summary>
        /// Inserts the document.
        /// </summary>
        /// <param name="insertAfterNode">The insert after node.</param>
        /// <param name="srcDoc">The source document.</param>
        private void InsertDocument(Node insertAfterNode, Document srcDoc)
        {
            // Make sure that the node is either a paragraph or table.
            if ((insertAfterNode.NodeType != NodeType.Paragraph) & (insertAfterNode.NodeType != NodeType.Table))
                throw new ArgumentException("The destination node should be either paragraph or table.");

            // We will be inserting into the parent of the destination paragraph.
            CompositeNode dstStory = insertAfterNode.ParentNode;

            // This object will be translating styles and lists during the import.
            NodeImporter importer = new NodeImporter(srcDoc, insertAfterNode.Document, ImportFormatMode.KeepSourceFormatting);

            // Loop through all sections in the source document.
            foreach (Section srcSection in srcDoc.Sections)
            {
                // Loop through all block level nodes (paragraphs and tables) in the body of the section.
                foreach (Node srcNode in srcSection.Body)
                {

                    // Let's skip the node if it is a last empty paragraph in a section.
                    if (srcNode.NodeType == NodeType.Paragraph)
                    {
                        // The break leaves the rest of this section's body, not just the one node.
                        // Because the end-of-section paragraph is last, the effect is to drop that
                        // final empty paragraph.
                        Paragraph para = (Paragraph)srcNode;
                        if (para.IsEndOfSection && !para.HasChildNodes)
                            break;
                    }

                    // This creates a clone of the node, suitable for insertion into the destination document.
                    Node newNode = importer.ImportNode(srcNode, true);

                    // Insert new node after the reference node.
                    dstStory.InsertAfter(newNode, insertAfterNode);
                    // Moving the anchor forward keeps the source order: nodes A, B, C come out as
                    // A, B, C. Without it, each would be inserted right after the placeholder,
                    // giving C, B, A.
                    insertAfterNode = newNode;

                   
                }
            }
        }

		#endregion


    }
}
