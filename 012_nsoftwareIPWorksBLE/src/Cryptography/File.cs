using System;
using System.Collections.Generic;
using System.IO;

namespace nsoftware.IPWorksBLE.Cryptography
{
    // Platform Abstraction Layer (.NET version)
    // implementation for File.cs

    /// <summary>
    /// File class that hands paths exceeding the System.IO length limit
    /// to a long path file info object.
    /// </summary>
    internal sealed class FileTarget
    {
        private string fPath;
        private System.IO.FileNotFoundException fEx = null;

        private FileInfo fInfo = null;
        private LongPathFileInfo fLongPathInfo = null;

        /// <summary>
        /// The constructor never throws for a bad path. An empty path, or any failure while
        /// building the info object, is stored in fEx as a FileNotFoundException and thrown later
        /// by CreateNewFile.
        /// </summary>
        internal FileTarget(string sPath)
        {
            fPath = sPath;
            if (sPath.Equals(""))
            {
                fInfo = null;
                fEx = new System.IO.FileNotFoundException("File path is empty.");
            }
            else
            {
                try
                {
                    if (FileTarget.IsPathTooLong(sPath))
                    {
                        fLongPathInfo = new LongPathFileInfo(sPath);
                    }
                    else
                    {
                        fInfo = new FileInfo(sPath);
                    }
                }
                catch (System.Exception e)
                {
                    fInfo = null;
                    fEx = new System.IO.FileNotFoundException("File " + sPath + " not found. Error: " + e.Message);
                }
            }
        }

        public static bool IsPathTooLong(string sPath)
        {
            // deal with the fact that .NET File() throws exceptions with really long paths
            try
            {
                // A full path longer than 247 characters is treated as too long, and so is any
                // path for which GetFullPath itself throws PathTooLongException. Either way the
                // path goes to LongPathFileInfo.
                if (Path.GetFullPath(sPath).Length > 247)
                {
                    return true;
                }
                return false;
            }
            catch (System.IO.PathTooLongException)
            {
                return true;
            }
        }

        /// <summary>
        /// Returns the formal parent directory path for the file object
        /// </summary>
        /// <returns></returns>
        internal String GetDirectoryPath()
        {
            // Long path instances have no FileInfo and return an empty string. GetParent then
            // builds an empty-path target whose CheckExists is false.
            if (fInfo == null)
            {
                return "";
            }
            return fInfo.DirectoryName;
        }

        /// <summary>
        /// Instantiates a FileTarget object referencing the parent directory
        /// </summary>
        /// <returns></returns>
        internal FileTarget GetParent()
        {
            return new FileTarget(GetDirectoryPath());
        }

        /// <summary>
        /// Probes for whether a file or directory for the object exists
        /// </summary>
        /// <returns></returns>
        internal bool CheckExists()
        {
            // FileInfo.Exists is false for a directory, so the directory check is needed to report
            // folders as existing.
            if (fInfo != null)
                return fInfo.Exists || IsDirectory();
            else if (fLongPathInfo != null)
                return fLongPathInfo.Exists;
            return false;
        }

        /// <summary>
        /// Creates a File but only if it does not exist
        /// </summary>
        /// <returns></returns>
        internal bool CreateNewFile()
        {
            if (fInfo == null && fEx != null) throw fEx; // no valid file path for this instance
            if (fInfo == null && fLongPathInfo != null)
            {
                if (fLongPathInfo.Exists) return false;
                using (System.IO.Stream s = fLongPathInfo.Open("rw")) { }
                return true; // File created.
            }
            if (fInfo.Exists) return false;

            try
            {
                // FileMode.CreateNew throws if the file already appeared after the Exists check.
                // The catch below re-reads the state to tell that case apart from a real failure.
                using (FileStream fs = new FileStream(fInfo.FullName, FileMode.CreateNew))
                {
                    fs.Close();
                    return true; // File created.
                }
            }
            catch (System.IO.IOException ioex)
            {
                // Refresh is required because FileInfo caches Exists from its first read.
                fInfo.Refresh();
                if (fInfo.Exists)
                    return false; // File did exist all along (probably lock-exception)
                throw ioex; // maybe folder does not exist or otherwise unavailable
            }
        }

        /// <summary>
        /// Determines whether the object references a directory path
        /// </summary>
        /// <returns></returns>
        internal bool IsDirectory()
        {
            if (fLongPathInfo != null)
                return fLongPathInfo.isDirectory();
            else if (fInfo != null)
                return Directory.Exists(fInfo.FullName);
            return false;
        }

        /// <summary>
        /// Creates a folder path if it is not there
        /// </summary>
        /// <returns></returns>
        internal bool EnsureDirectory()
        {
            return TryCreateDirectories(true);
        }

        internal bool TryCreateDirectories(bool defaultToExtendedPath)
        {
            try
            {
                if (fLongPathInfo != null)
                {
                    fLongPathInfo.mkdirs();
                    return true;
                }

                String p = fInfo.FullName;

                // Only when defaultToExtendedPath is false is a path with an extension treated as
                // a file, so only its parent folder is created. EnsureDirectory passes true, so
                // the whole path becomes a folder.
                if (!defaultToExtendedPath && Path.HasExtension(fInfo.FullName))
                {
                    // strips off the filename from the info (all file System.IO calls should be made with directory paths
                    System.IO.Directory.CreateDirectory(Path.GetDirectoryName(fInfo.FullName));
                }
                else
                {
                    // forces the extended path method invocation of .CreateDirectory
                    System.IO.Directory.CreateDirectory(Path.GetFullPath(fInfo.FullName));
                }
            }
            catch (System.Exception)
            {
                // no Directory created
                return false;
            }
            return true;
        }


        /// <summary>
        /// Opens a standard System.IO.Stream over a file path
        /// </summary>
        /// <param name="sPath"></param>
        /// <param name="fMode"></param>
        /// <param name="fAccess"></param>
        /// <param name="fShare"></param>
        /// <returns></returns>
        internal static System.IO.Stream OpenStream(string sPath, FileMode fMode, FileAccess fAccess, FileShare fShare)
        {
            if (IsPathTooLong(sPath) == true)
            {
                FileTarget fn = new FileTarget(sPath);
                if (fn.fLongPathInfo != null)
                {
                    // On the long path route, only FileMode.Open opens read-only. Every other mode
                    // opens "rw", and fAccess and fShare are not passed on.
                    if (fMode == FileMode.Open)
                        return fn.fLongPathInfo.Open("r");
                    return fn.fLongPathInfo.Open("rw");
                }
            }
            // This is also reached when the path is too long but no LongPathFileInfo could be
            // built.
            return new FileStream(sPath, fMode, fAccess, fShare);
        }
    }

    /// <summary>
    /// Provides generic extensions for the IList C# class
    /// </summary>
    internal static class ListExtensions
    {
        public static void RemoveItemRange<V>(this IList<V> iList, int iStart, int iCount)
        {
            // List<V> removes the block in one call and throws when the range falls outside the
            // list.
            if (iList is System.Collections.Generic.List<V>)
            {
                ((iList as System.Collections.Generic.List<V>)).RemoveRange(iStart, iCount);
            }
            else
            {
                for (int i = (iStart + iCount) - 1; (i >= iStart) && (i >= 0) && (i < iList.Count); --i)
                    iList.RemoveAt(i);
            }
        }
    }

    internal static class TaskExtensions
    {
        internal static byte[] SharedBuffer;

        public static void RemoveItemRangeSafe<V>(this IList<V> iList, int iStart, int iNumberToRemove)
        {
            for (int i = 0; i < iNumberToRemove; i++)
            {
                // The index stays fixed because each RemoveAt shifts the later items down. For
                // example, with 5 items, iStart 3 and iNumberToRemove 4, only 2 items are removed
                // before the count check returns.
                int p = iStart; // always remove at the start index
                // Running out of items ends the call early instead of throwing.
                if (p >= iList.Count) return;
                iList.RemoveAt(p);
            }
        }

        public static void Wait(this System.Threading.Tasks.Task t)
        {
            // GetResult blocks the calling thread and rethrows the task's own exception rather
            // than an AggregateException.
            t.ConfigureAwait(false).GetAwaiter().GetResult();
        }

        public static T WaitForResult<T>(this System.Threading.Tasks.Task<T> t)
        {
            return t.ConfigureAwait(false).GetAwaiter().GetResult();
        }
    }
}
