// Stand-in for C1Preview (C1.C1Preview.C1PrintDocument and its render objects): keeps a page header and blocks of text
// and prints them, paged, through a System.Drawing.Printing.PrintDocument.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;

namespace C1.C1Preview
{
    public enum UnitTypeEnum { Document, Inch, Cm, Mm, Point, Pixel }
    public enum AlignHorzEnum { Left, Center, Right, Justify }
    public enum AlignVertEnum { Top, Center, Bottom }

    public class Style
    {
        public AlignHorzEnum TextAlignHorz { get; set; }
        public AlignVertEnum TextAlignVert { get; set; }
    }

    public class RenderObject
    {
        public RenderObject() { Style = new Style(); }
        public Style Style { get; private set; }
        /// <summary>A length such as "0.5in"; null lets the object take the height of its content.</summary>
        public string Height { get; set; }

        internal static float Inches(string length, float fallback)
        {
            if (string.IsNullOrEmpty(length)) return fallback;
            string s = length.Trim().ToLowerInvariant();
            float factor = 1f;
            // A number with no unit is taken as inches whatever DefaultUnit says, whereas in
            // C1Preview a bare number is read in the document's default unit.
            if (s.EndsWith("in")) s = s.Substring(0, s.Length - 2);
            else if (s.EndsWith("cm")) { s = s.Substring(0, s.Length - 2); factor = 1f / 2.54f; }
            else if (s.EndsWith("mm")) { s = s.Substring(0, s.Length - 2); factor = 1f / 25.4f; }
            else if (s.EndsWith("pt")) { s = s.Substring(0, s.Length - 2); factor = 1f / 72f; }
            float v;
            return float.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out v) ? v * factor : fallback;
        }

        /// <summary>Draws the object into bounds (in hundredths of an inch).</summary>
        internal virtual void Draw(Graphics g, RectangleF bounds) { }
    }

    public class RenderText : RenderObject
    {
        public RenderText(string text, Font font, AlignHorzEnum align)
        {
            Text = text;
            Font = font;
            Style.TextAlignHorz = align;
        }

        public string Text { get; set; }
        public Font Font { get; set; }

        internal override void Draw(Graphics g, RectangleF bounds)
        {
            using (StringFormat sf = new StringFormat())
            {
                sf.Alignment = Style.TextAlignHorz == AlignHorzEnum.Center ? StringAlignment.Center
                    : Style.TextAlignHorz == AlignHorzEnum.Right ? StringAlignment.Far : StringAlignment.Near;
                sf.LineAlignment = Style.TextAlignVert == AlignVertEnum.Center ? StringAlignment.Center
                    : Style.TextAlignVert == AlignVertEnum.Bottom ? StringAlignment.Far : StringAlignment.Near;
                g.DrawString(Text ?? "", Font, Brushes.Black, bounds, sf);
            }
        }
    }

    public class RenderArea : RenderObject
    {
        public RenderArea() { Children = new List<RenderObject>(); }
        public List<RenderObject> Children { get; private set; }

        internal override void Draw(Graphics g, RectangleF bounds)
        {
            // Each child is drawn into the whole area, on top of the others, whereas C1Preview
            // lays the children out one after another.
            foreach (RenderObject child in Children) child.Draw(g, bounds);
        }
    }

    public class C1PageSettings
    {
        public C1PageSettings(bool landscape, PaperKind paperKind, bool color, string leftMargin, string topMargin,
            string rightMargin, string bottomMargin, PaperSourceKind paperSource, int copies, string printerName,
            PrinterResolutionKind resolutionKind, int xResolution, int yResolution)
        {
            // The color, paper source, copies, printer name and resolution arguments are dropped,
            // and EndDoc applies only Landscape and the margins, not PaperKind, so these settings
            // do not reach the printer as they do in C1Preview.
            Landscape = landscape;
            PaperKind = paperKind;
            LeftMargin = leftMargin; TopMargin = topMargin; RightMargin = rightMargin; BottomMargin = bottomMargin;
        }

        public bool Landscape { get; set; }
        public PaperKind PaperKind { get; set; }
        public string LeftMargin { get; set; }
        public string TopMargin { get; set; }
        public string RightMargin { get; set; }
        public string BottomMargin { get; set; }
    }

    public class PageLayout
    {
        public C1PageSettings PageSettings { get; set; }
        public RenderObject PageHeader { get; set; }
    }

    public class PageLayouts
    {
        public PageLayouts() { Default = new PageLayout(); }
        public PageLayout Default { get; private set; }
    }

    public class C1PrintDocument : Component, ISupportInitialize
    {
        private readonly List<KeyValuePair<string, Font>> _blocks = new List<KeyValuePair<string, Font>>();
        private int _next;

        public C1PrintDocument()
        {
            PageLayouts = new PageLayouts();
            PrintDocument = new PrintDocument();
            PrintDocument.BeginPrint += delegate { _next = 0; };
            PrintDocument.PrintPage += PrintPage;
        }

        public UnitTypeEnum DefaultUnit { get; set; }
        public PageLayouts PageLayouts { get; private set; }
        public PageLayout PageLayout { get { return PageLayouts.Default; } }

        /// <summary>The framework document that prints the blocks; the preview dialog shows it.</summary>
        public PrintDocument PrintDocument { get; private set; }

        public void BeginInit() { }
        public void EndInit() { }

        public void StartDoc() { _blocks.Clear(); }

        public void RenderBlockText(string text, Font font)
        {
            _blocks.Add(new KeyValuePair<string, Font>(text ?? "", font));
        }

        public void EndDoc()
        {
            C1PageSettings ps = PageLayout.PageSettings;
            if (ps == null) return;
            PageSettings d = PrintDocument.DefaultPageSettings;
            d.Landscape = ps.Landscape;
            d.Margins = new Margins((int)(100 * RenderObject.Inches(ps.LeftMargin, 1)), (int)(100 * RenderObject.Inches(ps.RightMargin, 1)),
                (int)(100 * RenderObject.Inches(ps.TopMargin, 1)), (int)(100 * RenderObject.Inches(ps.BottomMargin, 1)));
        }

        public void Print()
        {
            PrintDocument.Print();
        }

        /// <summary>Asks for a printer and prints on OK.</summary>
        public void PrintDialog()
        {
            using (System.Windows.Forms.PrintDialog dlg = new System.Windows.Forms.PrintDialog())
            {
                dlg.Document = PrintDocument;
                if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    PrintDocument.Print();
            }
        }

        private void PrintPage(object sender, PrintPageEventArgs e)
        {
            RectangleF area = e.MarginBounds;
            RenderObject header = PageLayout.PageHeader;
            if (header != null)
            {
                float h = 100 * RenderObject.Inches(header.Height, 0.5f);
                header.Draw(e.Graphics, new RectangleF(area.X, area.Y, area.Width, h));
                area = new RectangleF(area.X, area.Y + h, area.Width, area.Height - h);
            }
            float y = area.Y;
            while (_next < _blocks.Count)
            {
                KeyValuePair<string, Font> b = _blocks[_next];
                SizeF size = e.Graphics.MeasureString(b.Key.Length == 0 ? " " : b.Key, b.Value, (int)area.Width);
                // A block taller than a whole page still goes on its own page rather than never being printed.
                if (y + size.Height > area.Bottom && y > area.Y) break;
                e.Graphics.DrawString(b.Key, b.Value, Brushes.Black, new RectangleF(area.X, y, area.Width, size.Height));
                y += size.Height;
                _next++;
            }
            e.HasMorePages = _next < _blocks.Count;
        }
    }
}
