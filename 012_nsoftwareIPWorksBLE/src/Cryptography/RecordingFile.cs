/*
 * Opens a path for write-only output, creating or overwriting it or appending to it, and reports
 * any failure while opening as an IOException.
 */
namespace nsoftware.IPWorksBLE.Cryptography {
  using System;
  using System.IO;

#pragma warning disable 1591

  /// <summary>An IO Stream class that wraps around a <see cref="AddressParser"/> file handle.</summary>
  internal sealed class RecordingFile : IDataStream {
    internal RecordingFile(string path) : this(path, false) { }

    /// <summary>
    /// Defaults to FileShare.None, so no other handle may open the file while this one holds it.
    /// </summary>
    internal RecordingFile(string path, bool append) : this(path, append, FileShare.None) {  }

		internal RecordingFile(string path, bool append, FileShare sm) {
      try {
        F = AddressParser.nm(path, append ? FileMode.Append : FileMode.Create, FileAccess.Write, sm);
      } catch (Exception ex) {
        // Keeps the original exception as InnerException, so callers need catch only IOException.
        throw new IOException(ex.Message, ex);
      }
		}

  }
}
