/*
 * Locates, lists, reads and writes the text files of a library kept as category folders under
 * RootPath. Most methods accept a category either as a path containing a backslash, used as is, or
 * as a bare name placed under RootPath with a trailing backslash. GetTextData also accepts the
 * category|name form that EncodeCategoryAndName produces, decrypts .txe files, and wraps text that
 * is not RTF as RTF. The readers return message text instead of throwing, while the listing and
 * writing methods let file-system exceptions reach the caller.
 */
#region

using System;
using System.IO;

using com.PrineRex.Utilities;

#endregion

namespace com.PrineRex.Reports
{
    public class TextManager
    {
        /// <summary>
        /// Default extension, used both as the file filter for listings and as the suffix added to
        /// names that have none.
        /// </summary>
        protected const string EXT = ".rtf";

        public TextManager()
        {
        }

        /// <summary>
        /// Turns a full path into the category|name form read by GetTextData. With an extension,
        /// the category from GetParentPath and RemovePath and the name from RemovePath and
        /// RemoveExt are joined by '|'. Without one, the path is treated as a folder and only its
        /// last part is returned, so C:\Text\Intro\ gives "Intro". A path with no backslash gives
        /// an empty string, as does any exception or a folder path whose last backslash is at index
        /// 0.
        /// </summary>
        public static string EncodeCategoryAndName(string fullpath)
        {
            string filename = "";
            string name = "";

            try
            {
                if (fullpath.Contains("\\") == false)
                {
                    return filename;
                }

                string ext = Path.GetExtension(fullpath);

                if (ext != null && ext.Length > 0)
                {
                    string cat = DirectoryRelated.RemovePath(DirectoryRelated.GetParentPath(fullpath));
                    name = DirectoryRelated.RemovePath(fullpath);
                    name = DirectoryRelated.RemoveExt(name);

                    filename = cat + "|" + name;
                }
                else
                {
                    if (fullpath.EndsWith("\\"))
                    {
                        fullpath = fullpath.Substring(0, fullpath.Length - 1);
                    }

                    int pos = fullpath.LastIndexOf('\\');
                    if (pos > 0)
                    {
                        name = fullpath.Substring(pos + 1);
                    }

                    filename = name;
                }
            }
            catch
            {
            }

            return filename;
        }

        /// <summary>
        /// Clears the attributes first so a read-only file can be deleted; a missing file or any
        /// other failure is ignored.
        /// </summary>
        public static void RemoveFile(String bodyfile)
        {
            try
            {
                File.SetAttributes(bodyfile, FileAttributes.Normal);
                File.Delete(bodyfile);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Lists the folders directly under RootPath, sorts them, and passes "Conclusions" with -1
        /// to RepositionListItem. With fullpath false, each entry is passed through RemovePath in
        /// place.
        /// </summary>
        public static String[] GetCategories(bool fullpath)
        {
            String[] folders = Directory.GetDirectories(RootPath, "*.*");

            StringRelated.SortList(ref folders);
            StringRelated.RepositionListItem(ref folders, "Conclusions", -1);

            if (fullpath)
            {
                return folders;
            }

            for (int i = 0; i < folders.Length; i++)
            {
                folders[i] = DirectoryRelated.RemovePath(folders[i]);
            }


            return folders;
        }

        /// <summary>
        /// Returns the .rtf files of one category, either as full paths or with each passed through
        /// RemovePath and RemoveExt.
        /// </summary>
        public static String[] GetTextInCategory(String autocatname, bool fullpath)
        {
            String foldername = "";

            if (autocatname.Contains("\\"))
            {
                foldername = autocatname;
            }
            else
            {
                foldername = RootPath;
                foldername += autocatname;
                foldername += "\\";
            }

            if (foldername == null || foldername.Length == 0)
            {
                return null;
            }

            string[] filenames = Directory.GetFiles(foldername, "*" + EXT);

            if (fullpath)
            {
                return filenames;
            }

            for (int i = 0; i < filenames.Length; i++)
            {
                filenames[i] = DirectoryRelated.RemovePath(filenames[i]);
                filenames[i] = DirectoryRelated.RemoveExt(filenames[i]);
            }

            return filenames;
        }

        /// <summary>
        /// Always appends .rtf to the text name. Because the built path contains a backslash, the
        /// overload with errors uses it as is: "Intro" and "Welcome" give RootPath +
        /// "Intro\Welcome.rtf".
        /// </summary>
        public static String GetTextData(String autocatname, String textname)
        {
            try
            {
                string filename = "";

                if (autocatname.Contains("\\"))
                {
                    filename = autocatname;
                }
                else
                {
                    filename = RootPath;
                    filename += autocatname;
                    filename += "\\";
                }

                filename += textname;
                filename += EXT;
                string errors;
                return GetTextData(filename, out errors);
            }
            catch
            {
                return "An error occurred retrieving " + autocatname + " " + textname;
            }
        }

        /// <summary>
        /// Recomputed on every read from GetRENTALIXRegistryItem for "Directory:Text", with the
        /// Documents-folder path as the second argument; the returned value always ends in a
        /// backslash.
        /// </summary>
        public static String RootPath
        {
            get
            {
                String basepath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                                  "\\PrineRex\\Advanced Report Generator\\Text\\";
                basepath = RegistryRelated.GetRENTALIXRegistryItem("Directory:Text", basepath) as String;

                if (!basepath.EndsWith("\\"))
                {
                    basepath += "\\";
                }


                return basepath;
            }
        }

        /// <summary>
        /// Builds the path CreateTextFile would write, without touching the disk. .rtf is added
        /// only when the text name has no extension, and an empty or null text name returns the
        /// category folder alone.
        /// </summary>
        public static String GetPath(String autocatname, String autotextname)
        {
            string filename = "";
            if (autocatname.Contains("\\"))
            {
                filename = autocatname;
            }
            else
            {
                filename = RootPath + autocatname + "\\";
            }

            if (autotextname != null && autotextname.Length > 0)
            {
                filename += autotextname;

                string ext = Path.GetExtension(filename);
                if (ext == null || ext.Length == 0)
                {
                    filename += EXT;
                }
            }

            return filename;
        }

        /// <summary>
        /// Resolves the name three ways. Containing a backslash, it is a path used as is.
        /// Containing '|', it is category|name under RootPath, so "Intro|Welcome" becomes RootPath
        /// + "Intro\Welcome.rtf". Otherwise it is a path relative to RootPath, taken without adding
        /// an extension.
        /// </summary>
        public static String GetTextData(String autopathname, out string errors)
        {
            errors = "";

            try
            {
                string data = "";
                string filename = "";

                if (autopathname.Contains("\\"))
                {
                    filename = autopathname;
                }
                else if (autopathname.Contains("|"))
                {
                    filename = RootPath + autopathname;
                    filename = filename.Replace("|", "\\");
                    string ext = Path.GetExtension(filename);
                    if (ext == null || ext.Length == 0)
                    {
                        filename += EXT;
                    }
                }
                else
                {
                    filename = RootPath + autopathname;
                }

                // An extension containing txe, in any case, is read and decrypted; everything else
                // is read as plain text, and errors receives what that reader reports.
                if (DirectoryRelated.GetExt(filename).ToLower().Contains("txe"))
                {
                    data = SecureData.DecryptData(FileRelated.ReadTextFromFile(filename), "<TEXT_DECRYPTION_KEY>");
                }
                else
                {
                    data = FileRelated.ReadTextFromFile_OneShot(filename, out errors);

                    // A null read yields a message in place of the file contents, so callers get
                    // text back either way.
                    if (data == null)
                    {
                        data = "ERROR! The requested file '" + filename + "'is no longer installed on your system.";
                    }
                }

                // Wrapping here makes every result of the success path RTF, including the
                // not-installed message; the catch below returns plain text.
                if (!RTFConverter.IsRTF(data))
                {
                    data = RTFConverter.StringToRTF(data);
                }

                return data;
            }
            catch
            {
                return "An error occurred retrieving " + autopathname;
            }
        }

        /// <summary>
        /// Same resolution, decryption and RTF wrapping as the overload with errors, but it uses
        /// the one-argument reader, so no error text is reported.
        /// </summary>
        public static String GetTextData(String autopathname)
        {
            try
            {
                string data = "";
                string filename = "";

                if (autopathname.Contains("\\"))
                {
                    filename = autopathname;
                }
                else if (autopathname.Contains("|"))
                {
                    filename = RootPath + autopathname;
                    filename = filename.Replace("|", "\\");
                    string ext = Path.GetExtension(filename);
                    if (ext == null || ext.Length == 0)
                    {
                        filename += EXT;
                    }
                }
                else
                {
                    filename = RootPath + autopathname;
                }

                if (DirectoryRelated.GetExt(filename).ToLower().Contains("txe"))
                {
                    data = SecureData.DecryptData(FileRelated.ReadTextFromFile(filename), "<TEXT_DECRYPTION_KEY>");
                }
                else
                {
                    data = FileRelated.ReadTextFromFile_OneShot(filename);

                    if (data == null)
                    {
                        data = "ERROR! The requested file '" + filename + "'is no longer installed on your system.";
                    }
                }

                if (!RTFConverter.IsRTF(data))
                {
                    data = RTFConverter.StringToRTF(data);
                }

                return data;
            }
            catch
            {
                return "An error occurred retrieving " + autopathname;
            }
        }

        /// <summary>
        /// Takes a folder path as is, with no RootPath resolution, and returns the full paths of
        /// its .rtf files.
        /// </summary>
        public static String[] GetTextFiles(String categorypath)
        {
            return Directory.GetFiles(categorypath, "*" + TextManager.EXT);
        }

        /// <summary>
        /// Clears attributes on an existing file so a read-only one can be overwritten.
        /// </summary>
        public static void WriteTextFile(string path, string data)
        {
            if (File.Exists(path))
            {
                File.SetAttributes(path, FileAttributes.Normal);
            }

            FileRelated.WriteTextFile(path, data, false);
        }

        /// <summary>
        /// Composes the path the same way GetPath does, writes data there, and returns that path.
        /// </summary>
        public static String CreateTextFile(String autocatname, String autotextname, String data)
        {
            string filename = "";

            if (autocatname.Contains("\\"))
            {
                filename = autocatname;
            }
            else
            {
                filename = RootPath;
                filename += autocatname;
                filename += "\\";
            }

            if (autotextname != null && autotextname.Length > 0)
            {
                filename += autotextname;

                string ext = Path.GetExtension(filename);
                if (ext == null || ext.Length == 0)
                {
                    filename += EXT;
                }
            }
            WriteTextFile(filename, data);

            return filename;
        }

        /// <summary>
        /// Returns true when the folder already exists or was created, and false when creation
        /// throws; CreateDirectory also creates any missing parent folders.
        /// </summary>
        public static bool CreateCategory(String autocatname)
        {
            string foldername = "";

            if (autocatname.Contains("\\"))
            {
                foldername = autocatname;
            }
            else
            {
                foldername = RootPath;
                foldername += autocatname;
                foldername += "\\";
            }

            try
            {
                if (!Directory.Exists(foldername))
                {
                    Directory.CreateDirectory(foldername);
                }

                return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Opens the editor as a modal dialog in prompted or recurring mode; the call returns only
        /// after the dialog closes.
        /// </summary>
        public static void ShowEditor(Boolean prompted)
        {
            string filename = RootPath;
            ReportWiz_StndText.EditMode emode = ReportWiz_StndText.EditMode.EditRecurring;

            if (prompted)
            {
                emode = ReportWiz_StndText.EditMode.EditPrompted;
            }

            ReportWiz_StndText editor = new ReportWiz_StndText(emode);

            editor.ShowDialog();
        }
    }
}
