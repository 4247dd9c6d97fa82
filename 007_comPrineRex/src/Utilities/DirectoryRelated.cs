/*
 * Static helpers for path strings and folders. Most of the string helpers split at the last
 * backslash or forward slash and catch exceptions, returning "" (or null) instead of throwing.
 * GetTempFolder and GetAppFolder build a fixed subfolder under the user's temp or application-data
 * folder, creating any missing levels and optionally emptying the result through
 * FileRelated.DestroyAll. The MakeTempFile overloads and CleanTempFolder are built on
 * GetTempFolder, and GetAllFilesRelatedToLocation merges its searches with
 * StringRelated.MergeArrays.
 */
using System;
using System.IO;
using System.Collections.Specialized;

namespace com.PrineRex.Utilities
{
    public class DirectoryRelated
    {

        public DirectoryRelated()
        {
        }

        /// <summary>
        /// A dot anywhere in newext means it is appended as given. For example, ("a.txt", "csv")
        /// and ("a.txt", ".csv") both give "a.csv".
        /// </summary>
        public static string ChangeExt(string filename, string newext)
        {
            bool odd = (newext.IndexOf('.') >= 0);   // if an ext was passed with '.'
            string answer = RemoveExt(filename);
            if (!odd) answer += ".";
            answer += newext;
            return answer;
        }

        /// <summary>
        /// Walks depth-first from startpath and adds matches to list without clearing it, so
        /// repeated calls accumulate results. An ext without "*." becomes "*.ext". Exceptions from
        /// the Directory calls are not caught.
        /// </summary>
        public static void FileList(string startpath, string ext, ref StringCollection list)
        {
            // add a pattern search to ext
            if(!(ext.Contains("*.")))
                ext = "*." + ext;

            // get all files with "ext" from current directory 
            string[] lst = Directory.GetFiles(startpath, ext);
            if (lst.Length != 0)
            {
                foreach (string n in lst)
                    list.Add(n);
            }

            // recurse through subdirectories
            string[] dirlist = Directory.GetDirectories(startpath);

            foreach (string newdir in dirlist)
            {
                FileList(newdir, ext, ref list);
            }
        }
        /// <summary>
        /// Returns true if the folder already exists or was created, and false if creation threw.
        /// </summary>
        public static bool CreateDirectory(string path)
        {
            try
            {
                if (Directory.Exists(path))
                    return true;
                Directory.CreateDirectory(path);
                return true;
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            return false;
        }

        // returns name only with location extension
        public static string GetLocationName(string filename)
        {
            string ret = "";
            try
            {
                // A separator at index 0, or no separator at all, leaves ret empty. If fewer than
                // four characters follow the separator, Remove throws and the name is returned
                // without trimming.
                int i = filename.LastIndexOfAny(new char[] { '\\', '/' });
                if (i > 0)
                {
                    ret = filename.Substring(i + 1);
                    // Drops the last four characters, which assumes a three-letter extension with
                    // its dot. For example, "C:\s\Lobby.loc" gives "Lobby".
                    ret = ret.Remove(ret.Length - 4, 4);
                }
            }
            catch { }
            return ret;
        }

        // returns path only with leading slash
        public static string GetPath(string filename)
        {
            string ret = "";
            try
            {
                int i = filename.LastIndexOfAny(new char[] { '\\', '/' });
                if (i > 0)
                {
                    // Keeps the trailing separator. For example, "C:\a\b.txt" gives "C:\a\".
                    ret = filename.Substring(0, i + 1);
                }
            }
            catch { }
            return ret;
        }

        public static string GetParentPath(string path)
        {
            try
            {
                // Trailing backslashes are removed first so the last real segment is cut off. For
                // example, "C:\a\b\" becomes "C:\a\b" and then "C:\a". A path with no separator
                // past index 0, or a null path, gives "".
                while (path.EndsWith(@"\"))
                    path = path.Substring(0, path.Length - 1);

                int i = path.LastIndexOfAny(new char[] { '\\', '/' });
                if (i > 0)
                {
                    path = path.Substring(0, i);
                }
                else
                    path = "";
            }
            catch
            {
                path = "";
            }
            return path;
        }

        /// <summary>
        /// A null path throws inside the try and is returned as null.
        /// </summary>
        public static string NormalizePath(string path)
        {
            try
            {
                if (path.EndsWith(@"\"))
                    return path;
                else
                    return path + @"\"; // path ends with a backslash
            }
            catch 
            { }
            return path;
        }

        /// <summary>
        /// Cuts by length only, so it assumes inputpath begins with rootpath. For example, root
        /// "C:\data" with input "C:\data\site\x.loc" becomes "C:\data\site\", then "site\", then
        /// "site". An input shorter than the root gives "".
        /// </summary>
        public static string SubtractPath(string inputpath, string rootpath)
        {
            string ret = "";
            try
            {
                if (!rootpath.EndsWith(@"\"))
                    rootpath += @"\";  // rootpath ends with a backslash

                if (inputpath.Contains(".loc"))
                    inputpath = GetPath(inputpath);

                ret = inputpath.Substring(rootpath.Length);
                if (ret.EndsWith(@"\"))
                    ret = ret.Substring(0, ret.Length - 1);
            }
            catch
            {
                ret = "";
            }
            return ret;
        }

        public static string RemovePath(string filename) // returns Name and ext from full path\name\ext
        {
            string ret = "";
            try
            {
                int i = filename.LastIndexOfAny(new char[] { '\\', '/' });
                if (i > 0)
                {
                    ret = filename.Substring(i + 1);
                }
            }
            catch { }
            return ret;
        }

        public static string GetLastPath(string path)
        {
            try
            {
                // Returns the last segment after trailing backslashes are removed. For example,
                // "C:\a\b\" gives "b". A path with no separator past index 0 comes back as it is
                // after stripping.
                while (path.EndsWith(@"\"))
                    path = path.Substring(0, path.Length - 1);

                int i = path.LastIndexOfAny(new char[] { '\\', '/' });
                if (i > 0)
                {
                    path = path.Substring(i + 1);
                }
            }
            catch
            {
                path = "";
            }
            return path;
        }

        public static string RemoveExt(string filename)
        {
            string ret = "";
            try
            {
                // The last dot anywhere in the string is used, even one inside a folder name. A
                // dot at index 0 gives "" and no dot returns the whole name.
                int i = filename.LastIndexOf('.');
                if (i > 0)
                {
                    ret = filename.Substring(0, i);
                }
                else if (i < 0)
                    ret = filename;
            }
            catch { }
            return ret;
        }

        public static string GetExt(string filename)
        {
            string ret = "";
            try
            {
                // Takes the text after the last dot, so "a.tar.gz" gives "gz". A leading dot alone
                // gives "".
                int i = filename.LastIndexOf('.');
                if (i > 0)
                {
                    ret = filename.Substring(i + 1);
                }
            }
            catch { }
            return ret;
        }

        public static string[] GetAllFilesRelatedToLocation(string sourcepath,  string nameonlynoext)
        {
            // Finds the name with any extension, the name followed by an underscore, and the name
            // followed by a space. Only the second merge removes duplicates. If nothing matches,
            // the result is null rather than an empty array.
            string[] aa = Directory.GetFiles(sourcepath, nameonlynoext + ".*");
            string[] a = Directory.GetFiles(sourcepath, nameonlynoext + "_*.*");
            string[] b = Directory.GetFiles(sourcepath, nameonlynoext + " *.*");

            string[] all = StringRelated.MergeArrays(StringRelated.MergeArrays(aa, a, false), b, true);
            
            return all;
        }

        /// <summary>
        /// Every missing level is created. Nothing here is caught, so failures throw to the caller.
        /// The returned path always ends with a backslash.
        /// </summary>
        public static string GetTempFolder(bool cleanfirst, string sub)
        {
            string filepath = Path.GetTempPath();
            if (!filepath.EndsWith(@"\")) filepath += @"\";
            filepath += @"GARRELIOPC\";
            if (!Directory.Exists(filepath))
                Directory.CreateDirectory(filepath);

            if (sub != null &&  sub.Length > 0)
            {
                filepath += sub;
                if (!filepath.EndsWith(@"\")) filepath += @"\";
                if (!Directory.Exists(filepath))
                    Directory.CreateDirectory(filepath);
            }

            if (cleanfirst)
                FileRelated.DestroyAll(filepath, false);

            return filepath;
        }

        /// <summary>
        /// Empties the subfolder through GetTempFolder and discards any exception.
        /// </summary>
        public static void CleanTempFolder(string sub)
        {
            try
            {
                GetTempFolder(true, sub);
            }
            catch { }
        }

        public static string GetAppFolder(bool cleanfirst, string sub)
        {
            string filepath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            if (!filepath.EndsWith(@"\")) filepath += @"\";
            filepath += @"GARRELIOPC\";
            if (!Directory.Exists(filepath))
                Directory.CreateDirectory(filepath);

            if (sub != null && sub.Length > 0)
            {
                filepath += sub;
                if (!filepath.EndsWith(@"\")) filepath += @"\";
                if (!Directory.Exists(filepath))
                    Directory.CreateDirectory(filepath);
            }

            if (cleanfirst)
                FileRelated.DestroyAll(filepath, false);

            return filepath;
        }

        public static string MakeTempFile(string name)
        {
            string path = GetTempFolder(false, null);
            // A name without a dot gets ".tmp" added.
            if (name.IndexOf('.') < 0) name += ".tmp";  // if no ext given give default ... to prevent them all overwritting globally similarity named files
            return path + "\\" + name;
        }

        public static string MakeTempFile(string name, string sub, bool cleanfirst)
        {
            string path = GetTempFolder(cleanfirst, sub);
            if (name.IndexOf('.') < 0) name += ".tmp";
            if (!path.EndsWith(@"\")) path += @"\";
            return path + name;
        }

        public static string MakeTempFile()
        {
            // A GUID string contains no dot, so this name always gets ".tmp" and each call makes a
            // new name.
            string uniqname = System.Guid.NewGuid().ToString();
            string path = GetTempFolder(false, null);
            if (uniqname.IndexOf('.') < 0) uniqname += ".tmp";  // if no ext given give default ... to prevent them all overwritting globally similarity named files
            return path + "\\" + uniqname;
        }

        /// <summary>
        /// Checks files in root before descending, then searches subfolders depth-first in the
        /// order the system returns them. It returns the first match or null. An exception in a
        /// subfolder's call ends only that call, and the search goes on with the next folder.
        /// </summary>
        public static string FindFile(string root, string pattern)
        {
            try {
                if (!root.EndsWith(@"\")) root += @"\";
                string found = null;
                string[] tryfiles = Directory.GetFiles(root, pattern);
                if (tryfiles.Length > 0) return tryfiles[0];

                string[] tryDirs = Directory.GetDirectories(root);
                foreach (string s in tryDirs)
                {
                    found = FindFile(s, pattern);
                    if (found != null) return found;
                }
            }
            catch { }
            return null;
        }
    }
}
