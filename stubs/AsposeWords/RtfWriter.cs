// Stand-in for Aspose.Words (saving): writes the document tree as RTF, or as plain text.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using Aspose.Words.Tables;

namespace Aspose.Words
{
    internal class RtfWriter
    {
        private readonly StringBuilder _sb = new StringBuilder();
        private readonly List<string> _fonts = new List<string>();
        private readonly List<Color> _colors = new List<Color>();

        private static int Twips(double points) { return (int)Math.Round(points * 20.0); }

        public static string Write(Document doc)
        {
            return new RtfWriter().Run(doc);
        }

        private string Run(Document doc)
        {
            _fonts.Add("Times New Roman");
            StringBuilder body = new StringBuilder();
            StringBuilder hold = body;
            foreach (Section s in doc.Sections)
            {
                PageSetup ps = s.PageSetup;
                _sb.Length = 0;
                if (hold.Length > 0)
                {
                    _sb.Append(@"\sect\sectd");
                }
                _sb.AppendFormat(@"\pgwsxn{0}\pghsxn{1}\marglsxn{2}\margrsxn{3}\margtsxn{4}\margbsxn{5}\headery{6}\footery{7}{8}",
                    Twips(ps.PageWidth), Twips(ps.PageHeight), Twips(ps.LeftMargin), Twips(ps.RightMargin),
                    Twips(ps.TopMargin), Twips(ps.BottomMargin), Twips(ps.HeaderDistance), Twips(ps.FooterDistance),
                    ps.Orientation == Orientation.Landscape ? @"\lndscpsxn" : "");
                _sb.AppendLine();
                HeaderFooter h = s.GetHeaderFooter(HeaderFooterType.HeaderPrimary, false);
                // Only the primary header and footer are written, and first-page and even-page
                // ones are left out, whereas Aspose.Words saves every header and footer of a
                // section.
                HeaderFooter f = s.GetHeaderFooter(HeaderFooterType.FooterPrimary, false);
                if (h != null) { _sb.Append(@"{\header "); Blocks(h); _sb.AppendLine("}"); }
                if (f != null) { _sb.Append(@"{\footer "); Blocks(f); _sb.AppendLine("}"); }
                Blocks(s.Body);
                hold.Append(_sb.ToString());
            }

            PageSetup first = doc.Sections[0].PageSetup;
            StringBuilder head = new StringBuilder();
            head.Append(@"{\rtf1\ansi\ansicpg1252\deff0{\fonttbl");
            for (int i = 0; i < _fonts.Count; i++)
            {
                // Every font is declared Swiss with character set 0 whatever its real family,
                // whereas Aspose.Words writes each font's own family and charset.
                head.Append(@"{\f" + i + @"\fswiss\fcharset0 " + _fonts[i] + ";}");
            }
            head.Append(@"}{\colortbl;");
            foreach (Color c in _colors)
            {
                head.AppendFormat(@"\red{0}\green{1}\blue{2};", c.R, c.G, c.B);
            }
            head.AppendLine("}");
            head.AppendFormat(@"\paperw{0}\paperh{1}\margl{2}\margr{3}\margt{4}\margb{5}{6}",
                Twips(first.PageWidth), Twips(first.PageHeight), Twips(first.LeftMargin), Twips(first.RightMargin),
                Twips(first.TopMargin), Twips(first.BottomMargin), first.Orientation == Orientation.Landscape ? @"\landscape" : "");
            head.AppendLine();
            head.Append(body.ToString());
            head.AppendLine("}");
            return head.ToString();
        }

        private int FontIndex(string name)
        {
            if (string.IsNullOrEmpty(name)) return 0;
            int i = _fonts.IndexOf(name);
            if (i < 0) { _fonts.Add(name); i = _fonts.Count - 1; }
            return i;
        }

        private int ColorIndex(Color c)
        {
            int i = _colors.FindIndex(x => x.ToArgb() == c.ToArgb());
            if (i < 0) { _colors.Add(c); i = _colors.Count - 1; }
            return i + 1;
        }

        private void Blocks(CompositeNode story)
        {
            foreach (Node n in story.Children)
            {
                if (n is Paragraph) Para((Paragraph)n, false);
                else if (n is Table) TableOut((Table)n);
            }
        }

        private void Para(Paragraph p, bool intable)
        {
            ParagraphFormat pf = p.ParagraphFormat;
            Style st = pf.Style;
            Font sf = st == null ? new Font() : st.Font;
            ParagraphAlignment al = pf.Alignment ?? (st == null ? null : st.ParagraphFormat.Alignment) ?? ParagraphAlignment.Left;
            double before = st == null ? pf.SpaceBefore : Math.Max(pf.SpaceBefore, st.ParagraphFormat.SpaceBefore);
            double after = st == null ? pf.SpaceAfter : Math.Max(pf.SpaceAfter, st.ParagraphFormat.SpaceAfter);

            _sb.Append(@"\pard\plain");
            if (intable) _sb.Append(@"\intbl");
            _sb.Append(al == ParagraphAlignment.Center ? @"\qc" : al == ParagraphAlignment.Right ? @"\qr" : al == ParagraphAlignment.Justify ? @"\qj" : @"\ql");
            if (before > 0) _sb.Append(@"\sb" + Twips(before));
            if (after > 0) _sb.Append(@"\sa" + Twips(after));
            if (pf.KeepWithNext) _sb.Append(@"\keepn");
            _sb.Append(' ');

            foreach (Node n in p.Children)
            {
                if (n is Run)
                {
                    Run r = (Run)n;
                    string name = r.Font.Name ?? sf.Name;
                    double size = r.Font.Size > 0 ? r.Font.Size : (sf.Size > 0 ? sf.Size : 12);
                    _sb.Append(@"{\f" + FontIndex(name) + @"\fs" + (int)Math.Round(size * 2));
                    if (r.Font.Bold || sf.Bold) _sb.Append(@"\b");
                    if (r.Font.Italic || sf.Italic) _sb.Append(@"\i");
                    _sb.Append(' ').Append(Escape(r.Text)).Append('}');
                }
                else if (n is Shape)
                {
                    Shape s = (Shape)n;
                    _sb.AppendFormat(@"{{\pict\pngblip\picw{0}\pich{1}\picwgoal{2}\pichgoal{3}", s.PixelWidth, s.PixelHeight, Twips(s.Width), Twips(s.Height));
                    _sb.AppendLine();
                    for (int i = 0; i < s.Png.Length; i++)
                    {
                        _sb.Append(s.Png[i].ToString("x2"));
                        if (i % 64 == 63) _sb.AppendLine();
                    }
                    _sb.Append('}');
                }
                else if (n is FieldStart)
                {
                    // The field result is always written as 1, whereas Aspose.Words saves the
                    // field's current result.
                    _sb.Append(@"{\field{\*\fldinst " + Escape(((FieldStart)n).Code) + @" }{\fldrslt 1}}");
                }
                else if (n is PageBreakNode)
                {
                    _sb.Append(@"\page ");
                }
                else if (n is BookmarkStart)
                {
                    _sb.Append(@"{\*\bkmkstart " + ((BookmarkStart)n).Name + "}");
                }
                else if (n is BookmarkEnd)
                {
                    _sb.Append(@"{\*\bkmkend " + ((BookmarkEnd)n).Name + "}");
                }
            }
            _sb.AppendLine(intable ? "" : @"\par");
        }

        private void TableOut(Table t)
        {
            Row first = t.Children.Count > 0 ? (Row)t.Children[0] : null;
            foreach (Row r in t.Children)
            {
                _sb.Append(@"\trowd\trgaph108");
                if (r.HeadingFormat) _sb.Append(@"\trhdr");
                int right = 0;
                for (int i = 0; i < r.Children.Count; i++)
                {
                    CellFormat cf = ((Cell)r.Children[i]).CellFormat;
                    double w = cf.Width;
                    // A cell whose width was cleared takes its column's width from the first row.
                    if (w <= 0 && first != null && i < first.Children.Count) w = ((Cell)first.Children[i]).CellFormat.Width;
                    if (w <= 0) w = 108;
                    if (cf.VerticalAlignment == CellVerticalAlignment.Center) _sb.Append(@"\clvertalc");
                    if (cf.Borders.Visible) _sb.Append(@"\clbrdrt\brdrs\clbrdrl\brdrs\clbrdrb\brdrs\clbrdrr\brdrs");
                    Color bg = cf.Shading.BackgroundPatternColor;
                    if (!bg.IsEmpty) _sb.Append(@"\clcbpat" + ColorIndex(bg));
                    right += Twips(w);
                    _sb.Append(@"\cellx" + right);
                }
                _sb.AppendLine();
                foreach (Cell c in r.Children)
                {
                    foreach (Node n in c.Children)
                    {
                        if (n is Paragraph)
                        {
                            Para((Paragraph)n, true);
                            _sb.Append(n == c.Children[c.Children.Count - 1] ? @"\cell " : @"\par ");
                        }
                        else if (n is Table)
                        {
                            _sb.Append(@"\pard\intbl ");
                            // A nested table is flattened into one text line per row inside the
                            // outer cell, whereas Aspose.Words writes nested tables as tables.
                            foreach (string line in TextWriter.Lines((Table)n)) _sb.Append(Escape(line)).Append(@"\line ");
                            if (n == c.Children[c.Children.Count - 1]) _sb.Append(@"\cell ");
                        }
                    }
                }
                _sb.AppendLine(@"\row");
            }
            _sb.AppendLine(@"\pard");
        }

        internal static string Escape(string text)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char ch in text ?? "")
            {
                if (ch == '\\' || ch == '{' || ch == '}') sb.Append('\\').Append(ch);
                else if (ch == '\n' || ch == '\v') sb.Append(@"\line ");
                else if (ch == '\r') { }
                else if (ch == '\t') sb.Append(@"\tab ");
                else if (ch > 127) sb.Append(@"\u" + (short)ch + "?");
                else sb.Append(ch);
            }
            return sb.ToString();
        }
    }

    internal static class TextWriter
    {
        public static string Write(Document doc)
        {
            StringBuilder sb = new StringBuilder();
            foreach (Section s in doc.Sections)
            {
                foreach (string line in Lines(s.Body)) sb.Append(line).Append("\r\n");
            }
            return sb.ToString();
        }

        public static List<string> Lines(CompositeNode story)
        {
            List<string> lines = new List<string>();
            foreach (Node n in story.Children)
            {
                if (n is Paragraph) lines.Add(ParaText((Paragraph)n));
                else if (n is Table)
                {
                    foreach (Row r in ((CompositeNode)n).Children)
                    {
                        List<string> cells = new List<string>();
                        foreach (Cell c in r.Children) cells.Add(string.Join(" ", Lines(c)).Trim());
                        lines.Add(string.Join("\t", cells));
                    }
                }
            }
            return lines;
        }

        private static string ParaText(Paragraph p)
        {
            StringBuilder sb = new StringBuilder();
            foreach (Node n in p.Children)
            {
                if (n is Run) sb.Append(((Run)n).Text.Replace('\v', ' '));
                else if (n is FieldStart) sb.Append("1");
            }
            return sb.ToString();
        }
    }
}
