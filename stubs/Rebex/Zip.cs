// Stand-in for Rebex.IO.Compression (Rebex ZIP, a paid component): the members LormeMex (003) and BackupARG (014)
// call, on the framework's System.IO.Compression.
using System;
using System.ComponentModel;
using System.IO;
using System.Threading;
using Rebex.IO;
using SysZip = System.IO.Compression;

namespace Rebex.IO.Compression
{
    public enum ArchiveOpenMode
    {
        Open,
        OpenOrCreate,
        Create,
        OpenForExtraction
    }

    public enum ArchiveSaveAction
    {
        Auto,
        None,
        PendingChangesOnly,
        Always
    }

    public class ZipException : Exception
    {
        public ZipException(string message) : base(message) { }
        public ZipException(string message, Exception inner) : base(message, inner) { }
    }

    public class ZipExtractCompletedEventArgs : AsyncCompletedEventArgs
    {
        public ZipExtractCompletedEventArgs(Exception error, bool cancelled, object userState)
            : base(error, cancelled, userState) { }
    }

    public class ZipArchive : IDisposable
    {
        private SysZip.ZipArchive _zip;
        private FileStream _stream;
        private readonly string _path;

        public event EventHandler<ZipExtractCompletedEventArgs> ExtractCompleted;

        public ZipArchive(string archivePath, ArchiveOpenMode mode)
        {
            _path = LocalPath.Normalize(archivePath);
            bool exists = File.Exists(_path);
            try
            {
                if (mode == ArchiveOpenMode.OpenForExtraction)
                {
                    _stream = new FileStream(_path, FileMode.Open, FileAccess.Read);
                    _zip = new SysZip.ZipArchive(_stream, SysZip.ZipArchiveMode.Read);
                }
                else if (mode == ArchiveOpenMode.Create || (mode == ArchiveOpenMode.OpenOrCreate && !exists))
                {
                    _stream = new FileStream(_path, FileMode.Create, FileAccess.ReadWrite);
                    _zip = new SysZip.ZipArchive(_stream, SysZip.ZipArchiveMode.Create);
                }
                else
                {
                    _stream = new FileStream(_path, FileMode.Open, FileAccess.ReadWrite);
                    _zip = new SysZip.ZipArchive(_stream, SysZip.ZipArchiveMode.Update);
                }
            }
            catch (Exception ex)
            {
                Close(ArchiveSaveAction.None);
                throw new ZipException("Cannot open archive " + archivePath + ": " + ex.Message, ex);
            }
        }

        public string FilePath
        {
            get { return _path; }
        }

        /// <summary>
        /// Adds a file, or a folder with its name and all it holds, below archivePath (null: the root).
        /// </summary>
        public void Add(string sourcePath, string archivePath)
        {
            string src = LocalPath.Normalize(sourcePath).TrimEnd(Path.DirectorySeparatorChar);
            string target = (archivePath ?? "").Replace('\\', '/').Trim('/');
            if (target.Length > 0)
                target += "/";

            if (Directory.Exists(src))
            {
                string top = target + Path.GetFileName(src) + "/";
                _zip.CreateEntry(top);
                foreach (string dir in Directory.GetDirectories(src, "*", SearchOption.AllDirectories))
                    _zip.CreateEntry(top + Relative(src, dir) + "/");
                foreach (string file in Directory.GetFiles(src, "*", SearchOption.AllDirectories))
                    SysZip.ZipFileExtensions.CreateEntryFromFile(_zip, file, top + Relative(src, file));
            }
            else if (File.Exists(src))
            {
                SysZip.ZipFileExtensions.CreateEntryFromFile(_zip, src, target + Path.GetFileName(src));
            }
            else
            {
                throw new ZipException("Path not found: " + sourcePath);
            }
        }

        /// <summary>
        /// transferMethod is ignored here, as it is in ExtractAsync: Move extracts just like Copy
        /// and leaves the entries in the archive, whereas Rebex removes moved items from their
        /// source.
        /// </summary>
        public void ExtractAll(string targetPath, TransferMethod transferMethod, ActionOnExistingFiles actionOnExistingFiles)
        {
            Extract(new FileSet("/", "*"), true, targetPath, actionOnExistingFiles);
        }

        /// <summary>
        /// Extracts on a worker thread; ExtractCompleted comes on the caller's synchronization context (the UI thread).
        /// </summary>
        public void ExtractAsync(FileSet set, string targetPath, TransferMethod transferMethod, ActionOnExistingFiles actionOnExistingFiles)
        {
            AsyncOperation op = AsyncOperationManager.CreateOperation(null);
            ThreadPool.QueueUserWorkItem(delegate
            {
                Exception error = null;
                try
                {
                    Extract(set, false, targetPath, actionOnExistingFiles);
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                op.PostOperationCompleted(delegate(object a)
                {
                    EventHandler<ZipExtractCompletedEventArgs> h = ExtractCompleted;
                    if (h != null)
                        h(this, (ZipExtractCompletedEventArgs)a);
                }, new ZipExtractCompletedEventArgs(error, false, null));
            });
        }

        private void Extract(FileSet set, bool recursive, string targetPath, ActionOnExistingFiles action)
        {
            string dest = LocalPath.Normalize(targetPath);
            if (_zip == null)
                throw new ZipException("The archive is closed.");
            foreach (SysZip.ZipArchiveEntry entry in _zip.Entries)
            {
                string rel = recursive ? entry.FullName.Replace('\\', '/') : set.Match(entry.FullName);
                if (rel == null || rel.Length == 0)
                    continue;
                string outPath = Path.Combine(dest, rel.Replace('/', Path.DirectorySeparatorChar));
                if (rel.EndsWith("/"))
                {
                    Directory.CreateDirectory(outPath);
                    continue;
                }
                Directory.CreateDirectory(Path.GetDirectoryName(outPath));
                // Only SkipAll and ThrowException change anything here; OverwriteAll,
                // OverwriteOlder, OverwriteDifferentSize and Rename all overwrite the existing
                // file, whereas Rebex overwrites only older or differently sized files for the
                // middle two and writes the new file under another name for Rename.
                if (File.Exists(outPath))
                {
                    if (action == ActionOnExistingFiles.SkipAll)
                        continue;
                    if (action == ActionOnExistingFiles.ThrowException)
                        throw new ZipException("File already exists: " + outPath);
                }
                SysZip.ZipFileExtensions.ExtractToFile(entry, outPath, true);
            }
        }

        private static string Relative(string root, string path)
        {
            return path.Substring(root.Length + 1).Replace(Path.DirectorySeparatorChar, '/');
        }

        public void Close()
        {
            Close(ArchiveSaveAction.Auto);
        }

        public void Close(ArchiveSaveAction action)
        {
            if (_zip != null)
            {
                _zip.Dispose();
                _zip = null;
            }
            if (_stream != null)
            {
                _stream.Dispose();
                _stream = null;
            }
        }

        public void Dispose()
        {
            Close();
        }
    }
}
