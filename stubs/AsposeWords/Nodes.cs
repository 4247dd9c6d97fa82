// Stand-in for Aspose.Words (the document tree: Document, Section, Body, Paragraph, runs, images, fields, bookmarks, tables).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Aspose.Words.Tables;

namespace Aspose.Words
{
    public abstract class Node
    {
        internal Document _doc;

        public abstract NodeType NodeType { get; }
        public CompositeNode ParentNode { get; internal set; }
        public Document Document { get { return _doc; } }

        internal abstract Node CloneTo(Document doc);
        internal virtual void WalkInto(List<Node> list) { list.Add(this); }
    }

    public abstract class CompositeNode : Node, IEnumerable
    {
        internal readonly List<Node> Children = new List<Node>();

        public bool HasChildNodes { get { return Children.Count > 0; } }

        public Node AppendChild(Node node)
        {
            // Aspose.Words first removes a node from any parent it already has. This stub does
            // not, so a node appended from elsewhere stays listed in both parents.
            node.ParentNode = this;
            Children.Add(node);
            return node;
        }

        public Node InsertAfter(Node newChild, Node refChild)
        {
            newChild.ParentNode = this;
            Children.Insert(Children.IndexOf(refChild) + 1, newChild);
            return newChild;
        }

        public Node InsertBefore(Node newChild, Node refChild)
        {
            newChild.ParentNode = this;
            // In Aspose.Words a null refChild puts the node at the end. Here it goes first,
            // because IndexOf gives -1 and Math.Max turns that into 0.
            Children.Insert(Math.Max(0, Children.IndexOf(refChild)), newChild);
            return newChild;
        }

        internal void Remove(Node child) { Children.Remove(child); }

        internal T CopyChildren<T>(T copy, Document doc) where T : CompositeNode
        {
            copy._doc = doc;
            foreach (Node n in Children)
            {
                copy.AppendChild(n.CloneTo(doc));
            }
            return copy;
        }

        internal override void WalkInto(List<Node> list)
        {
            list.Add(this);
            foreach (Node n in Children)
            {
                n.WalkInto(list);
            }
        }

        public IEnumerator GetEnumerator() { return new List<Node>(Children).GetEnumerator(); }
    }

    public class Run : Node
    {
        public string Text;
        public readonly Font Font;

        public Run(Document doc, string text, Font font) { _doc = doc; Text = text; Font = font ?? new Font(); }
        public override NodeType NodeType { get { return NodeType.Run; } }
        internal override Node CloneTo(Document doc) { return new Run(doc, Text, Font.Clone()); }
    }

    /// <summary>An inline picture, kept as PNG with its size in points.</summary>
    public class Shape : Node
    {
        public readonly byte[] Png;
        public readonly int PixelWidth, PixelHeight;
        public double Width, Height;

        public Shape(Document doc, byte[] png, int pw, int ph, double w, double h)
        {
            _doc = doc; Png = png; PixelWidth = pw; PixelHeight = ph; Width = w; Height = h;
        }
        public override NodeType NodeType { get { return NodeType.Shape; } }
        internal override Node CloneTo(Document doc) { return new Shape(doc, Png, PixelWidth, PixelHeight, Width, Height); }
    }

    public class FieldStart : Node
    {
        public readonly string Code;
        public FieldStart(Document doc, string code) { _doc = doc; Code = code; }
        public override NodeType NodeType { get { return NodeType.FieldStart; } }
        internal override Node CloneTo(Document doc) { return new FieldStart(doc, Code); }
    }

    internal class PageBreakNode : Node
    {
        public PageBreakNode(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Run; } }
        internal override Node CloneTo(Document doc) { return new PageBreakNode(doc); }
    }

    public class BookmarkStart : Node
    {
        public readonly string Name;
        public BookmarkStart(Document doc, string name) { _doc = doc; Name = name; }
        public override NodeType NodeType { get { return NodeType.BookmarkStart; } }
        internal override Node CloneTo(Document doc) { return new BookmarkStart(doc, Name); }
    }

    public class BookmarkEnd : Node
    {
        public readonly string Name;
        public BookmarkEnd(Document doc, string name) { _doc = doc; Name = name; }
        public override NodeType NodeType { get { return NodeType.BookmarkEnd; } }
        internal override Node CloneTo(Document doc) { return new BookmarkEnd(doc, Name); }
    }

    public class Paragraph : CompositeNode
    {
        public ParagraphFormat ParagraphFormat = new ParagraphFormat();

        public Paragraph(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Paragraph; } }

        public bool IsEndOfSection
        {
            get { return ParentNode is Body && ParentNode.Children.IndexOf(this) == ParentNode.Children.Count - 1; }
        }

        internal override Node CloneTo(Document doc)
        {
            Paragraph p = CopyChildren(new Paragraph(doc), doc);
            p.ParagraphFormat = ParagraphFormat.Clone();
            // A style of another document is carried over by name.
            if (p.ParagraphFormat.Style != null && doc != _doc)
            {
                Style src = p.ParagraphFormat.Style;
                Style s = doc.Styles[src.Name];
                if (s == null)
                {
                    s = doc.Styles.Add(src.Type, src.Name);
                    s.Font.Name = src.Font.Name; s.Font.Size = src.Font.Size; s.Font.Bold = src.Font.Bold; s.Font.Italic = src.Font.Italic;
                    s.ParagraphFormat.Alignment = src.ParagraphFormat.Alignment;
                }
                p.ParagraphFormat.Style = s;
            }
            return p;
        }
    }

    public class Body : CompositeNode
    {
        public Body(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Body; } }
        internal override Node CloneTo(Document doc) { return CopyChildren(new Body(doc), doc); }
    }

    public class HeaderFooter : CompositeNode
    {
        public readonly HeaderFooterType HeaderFooterType;
        public HeaderFooter(Document doc, HeaderFooterType type) { _doc = doc; HeaderFooterType = type; }
        public override NodeType NodeType { get { return NodeType.HeaderFooter; } }
        internal override Node CloneTo(Document doc) { return CopyChildren(new HeaderFooter(doc, HeaderFooterType), doc); }
    }

    public class Section : CompositeNode
    {
        public readonly PageSetup PageSetup = new PageSetup();
        public Body Body { get { return (Body)Children.Find(n => n is Body); } }

        public Section(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Section; } }

        internal HeaderFooter GetHeaderFooter(HeaderFooterType type, bool create)
        {
            HeaderFooter hf = (HeaderFooter)Children.Find(n => n is HeaderFooter && ((HeaderFooter)n).HeaderFooterType == type);
            if (hf == null && create)
            {
                hf = new HeaderFooter(_doc, type);
                AppendChild(hf);
                hf.AppendChild(new Paragraph(_doc));
            }
            return hf;
        }

        internal override Node CloneTo(Document doc) { return CopyChildren(new Section(doc), doc); }
    }

    public class SectionCollection : IEnumerable
    {
        private readonly Document _doc;
        internal SectionCollection(Document doc) { _doc = doc; }
        public int Count { get { return _doc.Children.Count; } }
        public Section this[int i] { get { return (Section)_doc.Children[i]; } }
        public IEnumerator GetEnumerator() { return _doc.GetEnumerator(); }
    }

    public class Bookmark
    {
        public readonly BookmarkStart BookmarkStart;
        internal Bookmark(BookmarkStart start) { BookmarkStart = start; }
        public string Name { get { return BookmarkStart.Name; } }
    }

    public class BookmarkCollection
    {
        private readonly Document _doc;
        internal BookmarkCollection(Document doc) { _doc = doc; }

        private List<Node> Marks()
        {
            List<Node> all = new List<Node>();
            _doc.WalkInto(all);
            return all.FindAll(n => n is BookmarkStart || n is BookmarkEnd);
        }

        public Bookmark this[string name]
        {
            get
            {
                Node n = Marks().Find(m => m is BookmarkStart && ((BookmarkStart)m).Name == name);
                return n == null ? null : new Bookmark((BookmarkStart)n);
            }
        }

        public int Count { get { return Marks().FindAll(m => m is BookmarkStart).Count; } }

        public void Clear()
        {
            foreach (Node n in Marks())
            {
                n.ParentNode.Remove(n);
            }
        }
    }

    public class Range
    {
        public readonly BookmarkCollection Bookmarks;
        internal Range(Document doc) { Bookmarks = new BookmarkCollection(doc); }
    }

    public class NodeImporter
    {
        private readonly Document _dst;
        /// <summary>
        /// Unlike Aspose.Words, this stub ignores srcDoc and mode, and ImportNode copies children
        /// even when isImportChildren is false. Paragraph styles are always matched to a
        /// destination style by name.
        /// </summary>
        public NodeImporter(Document srcDoc, Document dstDoc, ImportFormatMode mode) { _dst = dstDoc; }
        public Node ImportNode(Node srcNode, bool isImportChildren) { return srcNode.CloneTo(_dst); }
    }

    public class Document : CompositeNode
    {
        public readonly StyleCollection Styles = new StyleCollection();
        public readonly SectionCollection Sections;
        public readonly Range Range;

        public override NodeType NodeType { get { return NodeType.Document; } }

        public Document()
        {
            _doc = this;
            Sections = new SectionCollection(this);
            Range = new Range(this);
            Section s = new Section(this);
            AppendChild(s);
            Body b = new Body(this);
            s.AppendChild(b);
            b.AppendChild(new Paragraph(this));
        }

        /// <summary>Loads an RTF file (also a .doc this stand-in wrote) or plain text.</summary>
        public Document(string fileName) : this()
        {
            string text = File.ReadAllText(fileName);
            Body body = Sections[0].Body;
            body.Children.Clear();
            if (text.TrimStart().StartsWith(@"{\rtf"))
            {
                RtfReader.Read(text, this, body);
            }
            else
            {
                foreach (string line in text.Replace("\r\n", "\n").Split('\n'))
                {
                    Paragraph p = new Paragraph(this);
                    p.AppendChild(new Run(this, line, null));
                    body.AppendChild(p);
                }
            }
            if (!body.HasChildNodes)
            {
                body.AppendChild(new Paragraph(this));
            }
        }

        /// <summary>Pages counted from the page breaks written (no layout is done).</summary>
        public int PageCount
        {
            get
            {
                List<Node> all = new List<Node>();
                WalkInto(all);
                return 1 + all.FindAll(n => n is PageBreakNode).Count;
            }
        }

        /// <summary>
        /// SaveFormat.Doc writes RTF here as well, where Aspose.Words writes the binary Word
        /// format.
        /// </summary>
        public void Save(string fileName, SaveFormat format)
        {
            // RTF escapes every character past ASCII; text is UTF-8 without a byte order mark.
            if (format == SaveFormat.Text)
                File.WriteAllText(fileName, TextWriter.Write(this), new System.Text.UTF8Encoding(false));
            else
                File.WriteAllText(fileName, RtfWriter.Write(this), System.Text.Encoding.ASCII);
        }

        internal override Node CloneTo(Document doc) { throw new NotSupportedException(); }
    }
}

namespace Aspose.Words.Tables
{
    public class Table : CompositeNode
    {
        public Table(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Table; } }
        internal override Node CloneTo(Document doc) { return CopyChildren(new Table(doc), doc); }
    }

    public class Row : CompositeNode
    {
        public bool HeadingFormat;
        public Row(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Row; } }
        internal override Node CloneTo(Document doc) { Row r = CopyChildren(new Row(doc), doc); r.HeadingFormat = HeadingFormat; return r; }
    }

    public class Cell : CompositeNode
    {
        public CellFormat CellFormat = new CellFormat();
        public Cell(Document doc) { _doc = doc; }
        public override NodeType NodeType { get { return NodeType.Cell; } }
        internal override Node CloneTo(Document doc) { Cell c = CopyChildren(new Cell(doc), doc); c.CellFormat = CellFormat.Clone(); return c; }
    }
}
