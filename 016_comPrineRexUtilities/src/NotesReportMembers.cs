using System.IO;

namespace com.PrineRex.FileLocation
{
    /// <summary>Members of Notes that the report elements (014) call.</summary>
    public partial class Notes
    {
        public string GetNoteAsString(NoteType nt)
        {
            return GetNoteAsString(nt, false);
        }

        /// <summary>The site note files (site_note*) of a site folder with the extension ext; none when the folder is missing.</summary>
        public static string[] FindSiteNotes(string sitepath, string ext)
        {
            if (!Directory.Exists(sitepath)) return new string[0];
            return Directory.GetFiles(sitepath, "site_note*" + ext);
        }
    }
}
