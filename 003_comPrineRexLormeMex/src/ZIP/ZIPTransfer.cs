/*
 * Unpacks a downloaded project zip in the temp folder and moves the extracted files into a
 * destination folder under a new name. ExtractZip opens the archive and starts an asynchronous
 * extraction into the temp folder, then returns. When extraction ends, ExtractCompleted logs any
 * error, closes the archive, runs MoveFiles, sets Succeeded and raises Completed. A true result
 * from ExtractZip therefore only means extraction started, so callers wait for Completed.
 * MoveFiles clears every top-level file from the temp folder, including the zip.
 */
using System;
using System.IO;

using Rebex.IO.Compression;
using Rebex.IO;

using com.PrineRex.Utilities;

namespace com.PrineRex.LormeMex.ZIP
{
    class ZIPTransfer
    {
        /// <summary>
        /// Open only from OpenArchive until ExtractCompleted closes it; null at other times.
        /// </summary>
        private ZipArchive _archive;
        protected ErrorLogger _errorlog;
        private string _desPath;
        private string _tempPath;
        /// <summary>
        /// Replaces the project GUID at the start of each moved file's name.
        /// </summary>
        private string _locName;
        /// <summary>
        /// MoveFiles uses its length to strip the GUID prefix. ExtractZip builds the zip name from
        /// its own parameter instead.
        /// </summary>
        private string _projectGUID;

        public event EventHandler Completed;   // after the extracted files are moved; Succeeded tells how it went
        /// <summary>
        /// Stays false until the first extraction finishes.
        /// </summary>
        public bool Succeeded { get; private set; }
        

        public ZIPTransfer(ErrorLogger errlog, string projectGUID, string desPath, string tempPath, string locName)
        {
            _errorlog = errlog;
            _desPath = desPath;
            _tempPath = tempPath;
            _locName = locName;
            _projectGUID = projectGUID;
        }

        private void InitializeArchive()
        {
            _archive.ExtractCompleted += new EventHandler<ZipExtractCompletedEventArgs>(ExtractCompleted);
        }

        public bool ExtractZip(string projectGUID)
        {
            string projzip = _tempPath + projectGUID + ".zip";
            if (File.Exists(projzip))
            {
                OpenArchive(projzip);
                // Stays null when OpenArchive caught and logged a ZipException.
                if (_archive == null)
                    return false;
                // Extracts entries matching "*" from the archive root into the temp folder, next
                // to the zip itself.
                ExtractFiles(new FileSet("\\", "*"), _tempPath);
                return true;
            }
            else
            {
                _errorlog.Add("Zip file not found "+projzip, ErrorLogger.ErrorType.Warning, "GWLTRANS");
                return false;
            }
        }
        
        private bool MoveFiles()
        {
            try
            {
                if (!Directory.Exists(_desPath))
                {
                    Directory.CreateDirectory(_desPath);
                }

                // Only top-level files are listed; subfolders are not moved.
                string[] files = Directory.GetFiles(_tempPath);
                foreach (string file in files)
                {
                    string targ = "";

                    FileInfo fileinfo = new FileInfo(file);
                        
                    string fileExt = "."+GetExt(file);
                    // The comparison is case-sensitive, so only a lowercase ".zip" is skipped.
                    // Every other file is copied.
                    if (fileExt.CompareTo(".zip") != 0)
                    {
                        // Assumes every file name starts with the GUID. With GUID "abc", file
                        // "abc.lxx", locName "Site1" and desPath "D:\out\", the target is
                        // "D:\out\Site1.lxx". A shorter name throws and is handled by the last
                        // catch.
                        targ = fileinfo.Name.Substring(_projectGUID.Length);
                        string destFile = _desPath + _locName + targ;
                        File.Copy(file, destFile, true);
                    }

                    // Each file is deleted after its copy, zip included. An exception stops the
                    // loop, so files handled earlier are already gone from the temp folder.
                    File.Delete(file);
                }

                return true;
            }
            catch (UnauthorizedAccessException uae)
            {
                _errorlog.Add("Access " + _tempPath + " failed. " + uae.Message, ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
            }
            catch (DirectoryNotFoundException dne)
            {
                _errorlog.Add("Directory not found " + _tempPath + ". " + dne.Message, ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
            }
            catch 
            {
                _errorlog.Add("Move files  " + _tempPath + ". Unknown exception caught.", ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
            }

            return false;
        }

        private void OpenArchive(string zipFilePath)
        {
            // Closes any archive left from an earlier call before opening a new one.
            CloseArchive();
     
            try
            {
                _archive = new ZipArchive(zipFilePath, ArchiveOpenMode.Open);
                InitializeArchive(); // the event handlers may require already existing instance of archive
            }
            catch (ZipException ex)
            {
                _errorlog.Add(ex.Message, ex, ErrorLogger.ErrorType.Warning, "GWLTRANS:ZIP");
            }
        }


        private void ExtractFiles(FileSet filesToExtract, string destFolder)
        {
            // Returns at once; the outcome arrives in ExtractCompleted.
            _archive.ExtractAsync(filesToExtract, destFolder, TransferMethod.Copy, ActionOnExistingFiles.OverwriteAll);
           
        }

        private void CloseArchive()
        {
            if (_archive != null)
            {
                _archive.Close(ArchiveSaveAction.PendingChangesOnly);
                // Setting the field to null makes a repeated close do nothing and lets ExtractZip
                // detect a failed open.
                _archive = null;
            }
        }


        private void ExtractCompleted(object sender, ZipExtractCompletedEventArgs e)
        {
            // Cancellation and errors are only logged; files are still moved, but Succeeded will
            // be false.
            if (e.Cancelled)
            {
                _errorlog.Add("Operation was cancelled.", ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
            }
            else if (e.Error != null)
            {
                if (e.Error is ZipException)
                {
                    _errorlog.Add(e.Error.Message, ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
                }
                else
                {
                    _errorlog.Add(e.Error.ToString(), ErrorLogger.ErrorType.Error, "GWLTRANS:ZIP");
                }
            }
          
            // Closes the archive before MoveFiles deletes the zip from the temp folder.
            CloseArchive();
            bool moved = MoveFiles();
            Succeeded = moved && !e.Cancelled && e.Error == null;
            if (Completed != null)
                Completed(this, EventArgs.Empty);
        }

        /// <summary>
        /// Returns the text after the last dot. "a.b.zip" gives "zip", while a name without a dot,
        /// or with a dot only at position 0, gives "". A null name throws inside the try and also
        /// gives "".
        /// </summary>
        public static string GetExt(string filename)
        {
            string ext = "";

            try
            {
                int dot = filename.LastIndexOf('.');
                if (dot > 0)
                {
                    ext = filename.Substring(dot+1);
                }
            }
            catch { }
            return ext;
        }
    }
}
