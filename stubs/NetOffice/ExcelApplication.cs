// Stand-in for NetOffice.ExcelApi (Excel over COM): the members VELLENO's "Export to Excel" calls.
// A plain host stand-in: Excel cannot be started here, so creating the application throws, and
// the caller's own error path ("Error creating Excel Workbook") runs.
using System;

namespace NetOffice.ExcelApi.Enums
{
    public enum XlPasteType { xlPasteAll = -4104 }
}

namespace NetOffice.ExcelApi
{
    public class Workbooks { public object Add() => throw new NotSupportedException(); }

    public class Range
    {
        public object PasteSpecial(Enums.XlPasteType paste) => throw new NotSupportedException();
        public object Select() => throw new NotSupportedException();
        public object AutoFit() => throw new NotSupportedException();
    }

    /// <summary>Carries the Application property (a member may not bear its own class's name).</summary>
    public abstract class ApplicationObject
    {
        public Application Application => (Application)this;
    }

    public class Application : ApplicationObject, IDisposable
    {
        public Application() => throw new NotSupportedException("Excel is not available on this machine");
        public Workbooks Workbooks { get; } = new Workbooks();
        public Range Range(string cell) => new Range();
        public Range Columns { get; } = new Range();
        public bool Visible { get; set; }
        public void Dispose() { }
    }
}
