using System;
using System.IO;
using com.PrineRex.Utilities;

namespace com.PrineRex.FileLocation
{
    /// <summary>Members of Notes that its callers use and Notes.cs lacks.</summary>
    public partial class Notes
    {
        /// <summary>The text of a note of this type; on one line when singleline is set; null when the location has none.</summary>
        public string GetNoteAsString(NoteType nt, bool singleline)
        {
            if (!HasType(nt)) return null;
            string text = FileRelated.ReadTextFromFile(Path(nt));
            if (text == null) return null;
            if (singleline) text = string.Join(" ", text.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)).Trim();
            return text;
        }
    }
}
