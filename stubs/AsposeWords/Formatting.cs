// Stand-in for Aspose.Words (styles, fonts, paragraph, cell, row and page formatting, enums, unit conversion).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace Aspose.Words
{
    public enum StyleType { Paragraph, Character, Table, List }
    public enum ParagraphAlignment { Left, Center, Right, Justify }
    public enum BreakType { ParagraphBreak, PageBreak, LineBreak }
    public enum PaperSize { Letter, A4, Legal }
    public enum Orientation { Portrait, Landscape }
    public enum SaveFormat { Doc, Rtf, Text }
    public enum HeaderFooterType { HeaderPrimary, FooterPrimary }
    public enum NodeType { Document, Section, Body, HeaderFooter, Paragraph, Run, Shape, FieldStart, BookmarkStart, BookmarkEnd, Table, Row, Cell }
    public enum ImportFormatMode { UseDestinationStyles, KeepSourceFormatting }

    public static class ConvertUtil
    {
        public static double InchToPoint(double inches) { return inches * 72.0; }
        public static double PixelToPoint(double pixels) { return pixels * 72.0 / 96.0; }
    }

    public class Font
    {
        public string Name;
        public double Size;
        public bool Bold;
        public bool Italic;
        public int LocaleId;

        public void ClearFormatting()
        {
            Name = null; Size = 0; Bold = false; Italic = false;
        }

        internal Font Clone() { return (Font)MemberwiseClone(); }
    }

    public class ParagraphFormat
    {
        public Style Style;
        public ParagraphAlignment? Alignment;
        public double SpaceAfter;
        public double SpaceBefore;
        public bool KeepWithNext;

        public void ClearFormatting()
        {
            Style = null; Alignment = null; SpaceAfter = 0; SpaceBefore = 0; KeepWithNext = false;
        }

        internal ParagraphFormat Clone() { return (ParagraphFormat)MemberwiseClone(); }
    }

    public class Style
    {
        public readonly string Name;
        public readonly StyleType Type;
        public readonly Font Font = new Font();
        public readonly ParagraphFormat ParagraphFormat = new ParagraphFormat();

        internal Style(StyleType type, string name) { Type = type; Name = name; }
    }

    public class StyleCollection : IEnumerable
    {
        private readonly List<Style> _styles = new List<Style>();

        internal StyleCollection()
        {
            Style normal = Add(StyleType.Paragraph, "Normal");
            normal.Font.Name = "Times New Roman";
            normal.Font.Size = 12;
        }

        public Style this[string name]
        {
            get { return _styles.Find(s => s.Name == name); }
        }

        /// <summary>
        /// Aspose.Words throws when a style with that name already exists. This stub returns the
        /// existing style instead, even when its StyleType differs from the one asked for.
        /// </summary>
        public Style Add(StyleType type, string name)
        {
            // Adding a name again gives back the existing style, as a loaded document keeps its own.
            Style s = this[name];
            if (s == null)
            {
                s = new Style(type, name);
                _styles.Add(s);
            }
            return s;
        }

        internal int IndexOf(Style s) { return _styles.IndexOf(s); }
        internal int Count { get { return _styles.Count; } }
        internal Style At(int i) { return _styles[i]; }

        public IEnumerator GetEnumerator() { return _styles.GetEnumerator(); }
    }

    public class Shading
    {
        public Color BackgroundPatternColor = Color.Empty;
    }

    public class Borders
    {
        public bool Visible = true;
        public void ClearFormatting() { Visible = false; }
    }

    public class PageSetup
    {
        public PaperSize PaperSize = PaperSize.Letter;
        public Orientation Orientation = Orientation.Portrait;
        public double TopMargin = 72, BottomMargin = 72, LeftMargin = 90, RightMargin = 90;
        public double HeaderDistance = 36, FooterDistance = 36;

        private double[] Size()
        {
            double w = 612, h = 792;
            if (PaperSize == PaperSize.A4) { w = 595.3; h = 841.9; }
            if (PaperSize == PaperSize.Legal) { h = 1008; }
            return Orientation == Orientation.Landscape ? new double[] { h, w } : new double[] { w, h };
        }

        public double PageWidth { get { return Size()[0]; } }
        public double PageHeight { get { return Size()[1]; } }
    }
}

namespace Aspose.Words.Tables
{
    public enum CellVerticalAlignment { Top, Center, Bottom }

    public class CellFormat
    {
        public double Width;
        public double TopPadding, BottomPadding;
        public bool FitText;
        public CellVerticalAlignment VerticalAlignment;
        public Shading Shading = new Shading();
        public Borders Borders = new Borders();

        public void ClearFormatting()
        {
            Width = 0; TopPadding = 0; BottomPadding = 0; FitText = false;
            VerticalAlignment = CellVerticalAlignment.Top;
            Shading = new Shading();
            Borders = new Borders();
        }

        internal CellFormat Clone()
        {
            CellFormat c = (CellFormat)MemberwiseClone();
            c.Shading = new Shading { BackgroundPatternColor = Shading.BackgroundPatternColor };
            c.Borders = new Borders { Visible = Borders.Visible };
            return c;
        }
    }

    public class RowFormat
    {
        public bool HeadingFormat;
    }
}
