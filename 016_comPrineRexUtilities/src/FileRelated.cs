using System;
using System.Collections;
using System.IO;
using System.Text;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Text file and folder helpers used across the programs. Failures come back as false, null or
    /// an empty result rather than as exceptions, as their callers expect.
    /// </summary>
    public class FileRelated
    {
        public static bool WriteTextFile(string path, string text, bool append)
        {
            return WriteTextFile(path, text, append, Encoding.Default);
        }

        public static bool WriteTextFile(string path, string text, bool append, Encoding enc)
        {
            try
            {
                using (StreamWriter sw = new StreamWriter(path, append, enc))
                    sw.Write(text);
                return true;
            }
            catch { return false; }
        }

        public static bool WriteTextFile(string path, string[] lines, bool append)
        {
            return WriteTextFile(path, lines == null ? "" : string.Join("\r\n", lines) + "\r\n", append);
        }

        /// <summary>The whole file with each line ended by "\r\n"; null on failure.</summary>
        public static string ReadTextFromFile(string path)
        {
            return ReadTextFromFile(path, Encoding.Default);
        }

        public static string ReadTextFromFile(string path, Encoding enc)
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                using (StreamReader sr = new StreamReader(path, enc, true))
                {
                    string line;
                    while ((line = sr.ReadLine()) != null)
                        sb.Append(line).Append("\r\n");
                }
                return sb.ToString();
            }
            catch { return null; }
        }

        /// <summary>Reads the file in one go with shared access, so a file another program holds open can still be read.</summary>
        public static string ReadTextFromFile_OneShot(string path)
        {
            string errors;
            return ReadTextFromFile_OneShot(path, out errors);
        }

        public static string ReadTextFromFile_OneShot(string path, out string errors)
        {
            errors = "";
            try
            {
                using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                using (StreamReader sr = new StreamReader(fs, Encoding.Default, true))
                    return sr.ReadToEnd();
            }
            catch (Exception e)
            {
                errors = e.Message;
                return null;
            }
        }

        /// <summary>The file's text exactly as stored; null on failure.</summary>
        public static string ReadAllTextFromFile(string path)
        {
            try { return File.ReadAllText(path); }
            catch { return null; }
        }

        /// <summary>The file's lines; null on failure.</summary>
        public static string[] ReadTextFile(string path)
        {
            return ReadTextFile(path, Encoding.Default);
        }

        public static string[] ReadTextFile(string path, Encoding enc)
        {
            try { return File.ReadAllLines(path, enc); }
            catch { return null; }
        }

        /// <summary>True when the file is missing or holds no bytes.</summary>
        public static bool IsEmptyFile(string path)
        {
            try
            {
                FileInfo fi = new FileInfo(path);
                return !fi.Exists || fi.Length == 0;
            }
            catch { return true; }
        }

        public static bool CreateEmptyFile(string path)
        {
            try
            {
                using (File.Create(path)) { }
                return true;
            }
            catch { return false; }
        }

        /// <summary>Deletes the folder and everything in it.</summary>
        public static bool DestroyAll(string dir)
        {
            return DestroyAll(dir, true);
        }

        /// <summary>
        /// Deletes every file and sub folder in dir (read-only ones too); the folder itself goes
        /// as well when andfolder is set.
        /// </summary>
        public static bool DestroyAll(string dir, bool andfolder)
        {
            try
            {
                if (!Directory.Exists(dir)) return true;
                RecurseFileAttributes(dir, FileAttributes.Normal);
                foreach (string f in Directory.GetFiles(dir)) File.Delete(f);
                foreach (string d in Directory.GetDirectories(dir)) Directory.Delete(d, true);
                if (andfolder) Directory.Delete(dir, true);
                return true;
            }
            catch { return false; }
        }

        /// <summary>Adds the full names of the files under dir (all levels) that fit pattern to list.</summary>
        public static void FindAll(string dir, string pattern, ref ArrayList list)
        {
            try
            {
                foreach (string f in Directory.GetFiles(dir, pattern, SearchOption.AllDirectories))
                    list.Add(f);
            }
            catch { }
        }

        /// <summary>Sets the attributes of every file and folder under dir.</summary>
        public static void RecurseFileAttributes(string dir, FileAttributes attr)
        {
            try
            {
                foreach (string f in Directory.GetFiles(dir, "*", SearchOption.AllDirectories))
                    File.SetAttributes(f, attr);
                foreach (string d in Directory.GetDirectories(dir, "*", SearchOption.AllDirectories))
                    new DirectoryInfo(d).Attributes = FileAttributes.Directory;
            }
            catch { }
        }

        /// <summary>A name without path separators or characters that file names cannot hold.</summary>
        public static bool IsSafeName(string name)
        {
            if (name == null || name.Trim().Length == 0) return false;
            if (name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) return false;
            return name.IndexOfAny(new char[] { '\\', '/', ':', '*', '?', '"', '<', '>', '|' }) < 0;
        }

        /// <summary>As IsSafeName, but each part of a folder path is checked (a drive and separators are allowed).</summary>
        public static bool IsSafeNameFolderOK(string path)
        {
            if (path == null || path.Trim().Length == 0) return false;
            string rest = path;
            if (rest.Length > 1 && rest[1] == ':') rest = rest.Substring(2);
            foreach (string part in rest.Split(new char[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries))
                if (!IsSafeName(part)) return false;
            return true;
        }
    }
}
