// Stand-in for Aspose.Words (DocumentBuilder): writes paragraphs, breaks, images, fields, bookmarks and tables at a cursor.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Aspose.Words.Tables;

namespace Aspose.Words
{
    public class DocumentBuilder
    {
        private readonly Document _document;
        private CompositeNode _story;
        private Paragraph _para;
        private Section _section;
        private readonly Stack<Table> _tables = new Stack<Table>();
        private readonly Stack<CompositeNode> _outerstory = new Stack<CompositeNode>();
        private readonly Stack<Paragraph> _outerpara = new Stack<Paragraph>();
        private Row _row;
        private Cell _cell;

        /// <summary>
        /// In Aspose.Words this returns the current paragraph's own format, so a change applies at
        /// once. Here it is one separate object that is copied onto a paragraph only in Write,
        /// InsertParagraph and when a cell is finished, and it does not follow the cursor when the
        /// cursor moves.
        /// </summary>
        public readonly ParagraphFormat ParagraphFormat = new ParagraphFormat();
        /// <summary>
        /// In Aspose.Words this is the current cell's own format. Here it is copied onto a cell
        /// only when the next cell is inserted or the row ends.
        /// </summary>
        public readonly CellFormat CellFormat = new CellFormat();
        public readonly RowFormat RowFormat = new RowFormat();

        public DocumentBuilder(Document doc)
        {
            _document = doc;
            MoveToDocumentEnd();
        }

        public Document Document { get { return _document; } }
        public PageSetup PageSetup { get { return _section.PageSetup; } }

        public void MoveToDocumentEnd()
        {
            _section = _document.Sections[_document.Sections.Count - 1];
            MoveToStoryEnd(_section.Body);
        }

        public void MoveToHeaderFooter(HeaderFooterType type)
        {
            MoveToStoryEnd(_section.GetHeaderFooter(type, true));
        }

        private void MoveToStoryEnd(CompositeNode story)
        {
            _story = story;
            _para = story.Children.FindLast(n => n is Paragraph) as Paragraph;
            if (_para == null)
            {
                _para = new Paragraph(_document);
                story.AppendChild(_para);
            }
        }

        private Font CurrentFont()
        {
            Style s = ParagraphFormat.Style;
            return s == null ? new Font() : s.Font.Clone();
        }

        public void Write(string text)
        {
            if (!string.IsNullOrEmpty(text))
            {
                _para.AppendChild(new Run(_document, text, null));
            }
            _para.ParagraphFormat = ParagraphFormat.Clone();
        }

        public void Writeln(string text)
        {
            Write(text);
            InsertParagraph();
        }

        public void Writeln() { Writeln(null); }

        /// <summary>Ends the current paragraph and starts a new one after it.</summary>
        public Paragraph InsertParagraph()
        {
            _para.ParagraphFormat = ParagraphFormat.Clone();
            Paragraph next = new Paragraph(_document);
            _story.InsertAfter(next, _para);
            _para = next;
            return next;
        }

        public void InsertBreak(BreakType type)
        {
            if (type == BreakType.PageBreak)
            {
                _para.AppendChild(new PageBreakNode(_document));
            }
            else if (type == BreakType.LineBreak)
            {
                _para.AppendChild(new Run(_document, "\v", null));
                return;
            }
            InsertParagraph();
        }

        public Shape InsertImage(Image image)
        {
            return InsertImage(image, ConvertUtil.PixelToPoint(image.Width), ConvertUtil.PixelToPoint(image.Height));
        }

        public Shape InsertImage(Image image, double width, double height)
        {
            byte[] png;
            using (MemoryStream ms = new MemoryStream())
            {
                image.Save(ms, ImageFormat.Png);
                png = ms.ToArray();
            }
            Shape s = new Shape(_document, png, image.Width, image.Height, width, height);
            _para.AppendChild(s);
            return s;
        }

        /// <summary>
        /// Aspose.Words inserts a whole field: its code, a separator, the result and an end. This
        /// stub appends a lone FieldStart that holds the code and ignores fieldValue.
        /// </summary>
        public FieldStart InsertField(string fieldCode, string fieldValue)
        {
            FieldStart f = new FieldStart(_document, fieldCode);
            _para.AppendChild(f);
            return f;
        }

        public BookmarkStart StartBookmark(string name)
        {
            return (BookmarkStart)_para.AppendChild(new BookmarkStart(_document, name));
        }

        public BookmarkEnd EndBookmark(string name)
        {
            return (BookmarkEnd)_para.AppendChild(new BookmarkEnd(_document, name));
        }

        #region Tables
        /// <summary>A table goes in before the cursor's paragraph, which stays after it.</summary>
        public Table StartTable()
        {
            Table t = new Table(_document);
            _story.InsertBefore(t, _para);
            _tables.Push(t);
            _outerstory.Push(_story);
            _outerpara.Push(_para);
            _row = null;
            _cell = null;
            return t;
        }

        private void FinishCell()
        {
            if (_cell != null)
            {
                _cell.CellFormat = CellFormat.Clone();
                _para.ParagraphFormat = ParagraphFormat.Clone();
                _cell = null;
            }
        }

        public Cell InsertCell()
        {
            FinishCell();
            if (_row == null)
            {
                _row = new Row(_document);
                _tables.Peek().AppendChild(_row);
            }
            _cell = new Cell(_document);
            _row.AppendChild(_cell);
            _story = _cell;
            _para = new Paragraph(_document);
            _cell.AppendChild(_para);
            return _cell;
        }

        public Row EndRow()
        {
            FinishCell();
            Row r = _row;
            if (r != null)
            {
                r.HeadingFormat = RowFormat.HeadingFormat;
            }
            _row = null;
            return r;
        }

        public Table EndTable()
        {
            if (_row != null)
            {
                EndRow();
            }
            Table t = _tables.Pop();
            _story = _outerstory.Pop();
            _para = _outerpara.Pop();
            // A table nested in a cell goes back to that cell's row.
            _cell = _story as Cell;
            _row = _cell == null ? null : (Row)_cell.ParentNode;
            // An empty table is dropped.
            if (!t.HasChildNodes)
            {
                _story.Remove(t);
            }
            return t;
        }
        #endregion
    }
}
