// Stand-in for C1Preview (C1.Win.C1Preview.C1PrintPreviewDialog): the framework's print preview dialog showing a C1PrintDocument.
using System.Windows.Forms;

namespace C1.Win.C1Preview
{
    public class C1PrintPreviewDialog : PrintPreviewDialog
    {
        private C1.C1Preview.C1PrintDocument _document;

        public new C1.C1Preview.C1PrintDocument Document
        {
            get { return _document; }
            set
            {
                _document = value;
                base.Document = value == null ? null : value.PrintDocument;
            }
        }
    }
}
