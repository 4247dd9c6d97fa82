using System;
using System.Collections;
using System.IO;
using com.PrineRex.Utilities;

namespace com.PrineRex.FileLocation
{
    /// <summary>Notes: a note kind's name, a note's text, and attaching, finding, removing and opening note files.</summary>
    public partial class Notes
    {
        /// <summary>The kind's own name (the first declared), not one of the other names callers use for it.</summary>
        public static string NoteName(NoteType nt)
        {
            return StringRelated.EnumName(nt);
        }

        public string FullLocationName
        {
            get { return _locationname; }
        }

        public string GetNoteAsString(NoteType nt)
        {
            return GetNoteAsString(nt, false);
        }

        /// <summary>The text of a note of this type; on one line when singleline is set; null when the location has none.</summary>
        public string GetNoteAsString(NoteType nt, bool singleline)
        {
            if (!HasType(nt)) return null;
            string text = FileRelated.ReadTextFromFile(Path(nt));
            if (text == null) return null;
            if (singleline) text = string.Join(" ", text.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)).Trim();
            return text;
        }

        /// <summary>Every note of the location with its file; site notes are marked as such.</summary>
        public NoteTagData[] GetAllNotesAndFileNames()
        {
            ArrayList all = GetAllNoteTagData();
            NoteTagData[] notes = new NoteTagData[all.Count];
            bool site = ShortLocationName.ToLower().StartsWith("site_note");
            for (int i = 0; i < notes.Length; i++)
            {
                notes[i] = (NoteTagData)all[i];
                notes[i].SiteNote = site;
            }
            return notes;
        }

        /// <summary>True when the file is one of this location's own files (same folder, named after the location).</summary>
        public bool IsFromLocation(string filename)
        {
            try
            {
                string folder = System.IO.Path.GetFullPath(DirectoryRelated.GetPath(_locationname));
                return string.Compare(System.IO.Path.GetFullPath(DirectoryRelated.GetPath(filename)), folder, true) == 0 &&
                    System.IO.Path.GetFileName(filename).ToLower().StartsWith(ShortLocationName.ToLower());
            }
            catch { return false; }
        }

        static bool CopyNote(string source, string dest)
        {
            try
            {
                File.Copy(source, dest, true);
                File.SetAttributes(dest, FileAttributes.Normal);
                return true;
            }
            catch { return false; }
        }

        static string ExtOf(string file)
        {
            return System.IO.Path.GetExtension(file).TrimStart('.');
        }

        /// <summary>Copies a file in as the location's note of this type (replacing one it has).</summary>
        public bool AttachNote(NoteType nt, string file)
        {
            string dest = Path(nt);
            return dest.Length > 0 && dest.IndexOf('*') < 0 && CopyNote(file, dest);
        }

        public bool AttachPhoto(string file)
        {
            return CopyNote(file, GetNextPhotoPath(ExtOf(file)));
        }

        public bool AttachVideo(string file)
        {
            return CopyNote(file, GetNextVideoPath(ExtOf(file)));
        }

        /// <summary>Attaches an RTF field form as "Location_name.rtf".</summary>
        public bool AttachFieldForm(string file)
        {
            return CopyNote(file, DirectoryRelated.GetPath(_locationname) + ShortLocationName + "_" + System.IO.Path.GetFileNameWithoutExtension(file) + ".rtf");
        }

        /// <summary>Attaches any other file as a custom note "Location_user_name.ext".</summary>
        public bool AttachUser(string file)
        {
            return CopyNote(file, DirectoryRelated.GetPath(_locationname) + ShortLocationName + "_user_" + System.IO.Path.GetFileName(file));
        }

        /// <summary>The path for a new graph note, "Location_graphN.bmp".</summary>
        public string NextGraphNote()
        {
            string[] graphs = FindGraphNotes();
            int n = 1;
            while (Array.Exists(graphs, g => System.IO.Path.GetFileName(g).ToLower() == (ShortLocationName + "_graph" + n + ".bmp").ToLower())) n++;
            return DirectoryRelated.GetPath(_locationname) + ShortLocationName + "_graph" + n + ".bmp";
        }

        public bool RemoveAllGraphNotes()
        {
            try
            {
                foreach (string g in FindGraphNotes())
                {
                    File.SetAttributes(g, FileAttributes.Normal);
                    File.Delete(g);
                }
                return true;
            }
            catch { return false; }
        }

        /// <summary>Opens a note file in the program the system has for it.</summary>
        public bool OpenEditor(string path)
        {
            try
            {
                System.Diagnostics.Process.Start(path);
                return true;
            }
            catch { return false; }
        }

        /// <summary>The site notes of a site folder with this extension (".txt", ".jpg", ...): "site_note*.ext".</summary>
        public static string[] FindSiteNotes(string sitepath, string ext)
        {
            try { return Directory.GetFiles(sitepath, "site_note*" + ext); }
            catch { return new string[0]; }
        }
    }
}
