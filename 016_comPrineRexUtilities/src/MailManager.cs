/*
 * Keeps an outgoing mail queue on disk, one GUID-named folder per job under
 * WolfPaths.MailFolderRoot. Each folder holds three header files (__TO__, __SUB__ and __BODY__,
 * all with the .eml extension) plus copies of the job's attachments. A caller creates a mailbox,
 * writes the header with SaveMailJob and adds attachments. A sender later lists the folders with
 * PendingMailJobs and reads each one back with GetMailHeader and GetAttachments. Paths are built
 * by plain concatenation, so every folder path passed in must end with a backslash.
 */
using System;
using System.Text;
using System.IO;
using System.Collections;

namespace com.PrineRex.Utilities
{
    public class MailManager
    {

        public string MailPath
        {
            get {
                return _mailpath;
            }
        }

        string _mailpath = "";
        /// <summary>
        /// Creates a fresh mailbox folder on construction; MailPath then holds its path with a
        /// trailing backslash.
        /// </summary>
        public MailManager()
        {
            _mailpath = MailManager.CreateNewMailbox();
        }

        public static string CreateNewMailbox()
        {
            WolfPaths p = new WolfPaths();
            String np = p.MailFolderRoot + Guid.NewGuid().ToString() + @"\";
            Directory.CreateDirectory(np);
            return np;
        }

        /// <summary>
        /// Directory.GetDirectories returns paths without a trailing backslash, so append one
        /// before passing a result to the other methods; null means the root could not be listed.
        /// </summary>
        public static string[] PendingMailJobs()
        {
            try
            {
                WolfPaths p = new WolfPaths();
                return Directory.GetDirectories(p.MailFolderRoot);
            }
            catch
            {
            }
            return null;
        }

        public static int PendingJobCount()
        {
            string[] j= PendingMailJobs();
            if (j == null)
            {
                return 0;
            }
            return j.Length;
        }

        public static bool SaveMailJob(string path, string[] tolist, string sub, string body)
        {
            try
            {
                FileRelated.WriteTextFile(path + @"__TO__.eml", tolist,false);
                // Subject and body are written as Unicode and must be read back with the same
                // encoding, as GetMailHeader does; a failure part-way leaves the earlier files in
                // place and returns false.
                FileRelated.WriteTextFile(path + @"__SUB__.eml", sub, false, System.Text.Encoding.Unicode);
                FileRelated.WriteTextFile(path + @"__BODY__.eml", body, false, System.Text.Encoding.Unicode);
                return true;
            }
            catch { }
            return false;
        }

        public static bool AddAttachments(string path, string attachment)
        {
            try
            {
                string filename = Path.GetFileName(attachment);
                // Overwrites any file of the same name already in the mailbox.
                File.Copy(attachment, path + filename, true);
                return true;
            }
            catch{}
            return false;
        }

        public static string[] GetAttachments(string path)
        {
            try
            {
                string[] all = Directory.GetFiles(path, "*.*");
                ArrayList al = new ArrayList();
                foreach (string s in all)
                {
                    // Any file whose lower-cased full path contains .eml is treated as a header
                    // file, so an attachment such as notes.eml is not returned.
                    if (s.ToLower().IndexOf(@".eml") < 0)
                    {
                        al.Add(s);
                    }
                }
                return StringRelated.ArrayListToStringArray(al);

            }
            catch { }
            return null;
        }


        public static bool GetMailHeader(string path, out string[] to, out string sub, out string body)
        {
            // Out values are set before the reads, so callers get null and empty strings when a
            // file is missing or unreadable.
            to = null;
            sub ="";
            body = "";
            try
            {
                to =   FileRelated.ReadTextFile(path + @"__TO__.eml");
                sub = FileRelated.ReadTextFromFile(path + @"__SUB__.eml", System.Text.Encoding.Unicode);
                body = FileRelated.ReadTextFromFile(path + @"__BODY__.eml", System.Text.Encoding.Unicode);
                return true;
            }
            catch { }
            return false;
        }

        public static bool KillAllPendingMailJobs()
        {
            WolfPaths p = new WolfPaths();
            return FileRelated.DestroyAll(p.MailFolderRoot, false);
        }

        public static bool DeleteMail(string path)
        {
            try
            {
                return FileRelated.DestroyAll(path, true);
            }
            catch
            { return false; }
        }


    }
}
