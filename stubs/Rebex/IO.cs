// Stand-in for Rebex.IO (Rebex common file-transfer types): FileSet, TransferMethod, ActionOnExistingFiles.
using System;
using System.IO;
using System.Text.RegularExpressions;

namespace Rebex.IO
{
    public enum TransferMethod
    {
        Copy,
        Move
    }

    public enum ActionOnExistingFiles
    {
        ThrowException,
        SkipAll,
        OverwriteAll,
        OverwriteOlder,
        OverwriteDifferentSize,
        Rename
    }

    /// <summary>
    /// Files below a base path matching a pattern; '*' and '?' match within one path level.
    /// </summary>
    public class FileSet
    {
        private readonly string _basePath;
        private readonly Regex _pattern;

        public FileSet(string basePath, string pattern)
        {
            _basePath = basePath.Replace('\\', '/').Trim('/');
            _pattern = new Regex("^" + Regex.Escape(pattern.Replace('\\', '/')).Replace(@"\*", "[^/]*").Replace(@"\?", "[^/]") + "$", RegexOptions.IgnoreCase);
        }

        public string BasePath
        {
            get { return _basePath; }
        }

        /// <summary>
        /// The path of an archive entry relative to the base path, or null when the set does not hold it.
        /// </summary>
        public string Match(string entryPath)
        {
            string p = entryPath.Replace('\\', '/').TrimStart('/');
            if (_basePath.Length > 0)
            {
                if (!p.StartsWith(_basePath + "/", StringComparison.OrdinalIgnoreCase))
                    return null;
                p = p.Substring(_basePath.Length + 1);
            }
            return _pattern.IsMatch(p) ? p : null;
        }
    }

    /// <summary>
    /// Paths come from Windows code with backslashes; here they use this system's separator.
    /// </summary>
    public static class LocalPath
    {
        public static string Normalize(string path)
        {
            if (path == null || Path.DirectorySeparatorChar == '\\')
                return path;
            return path.Replace('\\', Path.DirectorySeparatorChar);
        }
    }
}
