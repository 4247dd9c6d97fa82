/*
 * Resolves the application's folders. Most paths are stored in the "Application" section of
 * WolfRegistry. Derived ones (settings, documents, help, themes and so on) are built by appending
 * fixed subfolder names to MyDocsFolder or ApplicationFolder, whose getters always add a trailing
 * backslash so the concatenation stays valid. Mail and log roots are fixed paths under \sd card\
 * and are created when read if absent. FindApplication locates the install folder on disk and
 * records it through the ApplicationFolder setter, which also updates a second key under
 * HKEY_CURRENT_USER.
 */
using System;
using System.IO;

namespace com.PrineRex.Utilities
{
    public class WolfPaths
    {
        /// <summary>
        /// Shared by every registry-backed property of one instance.
        /// </summary>
        private WolfRegistry _registry = new WolfRegistry("Application");

        public WolfPaths()
        {
        }

        /// <summary>
        /// Candidates are probed in order and each hit overwrites thepath, so the last existing
        /// folder wins; with shortname present in both LAP folders, the Program Files (x86) one is
        /// chosen. Only when none match does it search Program Files recursively for wolfcorepc.dll
        /// and take that file's folder.
        /// </summary>
        public bool FindApplication(string shortname)
        {
            string thepath = null;
            string tryfirst = "";

                tryfirst = @"\Program Files\PrineRex\GarreLioCE\";
                if (System.IO.File.Exists(tryfirst + shortname))
                {
                    thepath = tryfirst;
                }
                tryfirst = @"\Program Files\PrineRex\GarreLio\";
                if (System.IO.File.Exists(tryfirst + shortname))
                {
                    thepath = tryfirst;
                }
                tryfirst = @"C:\Program Files\PrineRex Sensing Solutions\GarreLio20XX LAP\" ;
                if (System.IO.File.Exists(tryfirst + shortname))
                {
                    thepath = tryfirst;
                }
                tryfirst = @"C:\Program Files (x86)\PrineRex Sensing Solutions\GarreLio20XX LAP\";
                if (System.IO.File.Exists(tryfirst + shortname))
                {
                    thepath = tryfirst;
                }

                if (thepath == null)
                {
                    thepath = DirSearch(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "wolfcorepc.dll");
                    if (thepath != null)
                    {
                        thepath = DirectoryRelated.GetPath(thepath);
                    }
                }
                if (thepath != null)
                {
                    ApplicationFolder = thepath;
                    return true;
                }
            return false;
        }
        /// <summary>
        /// Depth-first search: each subdirectory's own files are checked before descending into it,
        /// and files directly in sDir are never examined. An exception at one level, such as access
        /// denied, makes that call return null, so its remaining sibling folders are skipped while
        /// the caller carries on with its own.
        /// </summary>
        public string DirSearch(string sDir, string pattern)
        {
            try
            {
                foreach (string d in Directory.GetDirectories(sDir))
                {
                    string[] files = Directory.GetFiles(d,pattern);
                    foreach (string f in files)
                    {
                        return f;
                    }

                    string rVal = DirSearch(d, pattern);
                    if (rVal != null)
                    {
                        return rVal;
                    }
                }
                return null;
            }
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// An empty registry value reads back as a single backslash.
        /// </summary>
        public string ApplicationFolder
        {
            get {
                string val = (string)_registry.GetRegistryItem("ApplicationPath", @"");
                if (!val.EndsWith("\\"))
                {
                    val += "\\";
                }
                return val;
            }
            // Stores value as given, leaving the getter to add the trailing backslash. It also
            // mirrors the value to Software\PrineRex\WolfCorePC\Directories under
            // HKEY_CURRENT_USER. If that key path is missing, GetCUKey returns null, the write
            // throws and the catch drops it, leaving only the first write.
            set {
                _registry.WriteRegistryItem("ApplicationPath", value);
                   try
                   {
                       SystemRegistry reg = new SystemRegistry();
                       Microsoft.Win32.RegistryKey garrelioappconfig1 = reg.GetCUKey("Software", "PrineRex", "WolfCorePC", "Directories");
                       reg.WriteRegistryItem(garrelioappconfig1, "Program", value);
                   }
                   catch
                   {

                   }
 
            }
        }
        public string MyDocsFolder
        {
            get {
                string val = (string)_registry.GetRegistryItem("MyDocsFolder", @"");
                if (!val.EndsWith("\\"))
                {
                    val += "\\";
                }
                return val; }
            set { 
                _registry.WriteRegistryItem("MyDocsFolder", value); 
            }
        }

        public string MailFolderRoot
        {

            // Creates the folder on every read if it is missing; the literal already ends in a
            // backslash, so the EndsWith test never adds one.
            get
            {
                string y = @"\sd card\" + @"\WolfMail\";
                if (!Directory.Exists(y))
                {
                    Directory.CreateDirectory(y);
                }
              
                if (!y.EndsWith("\\"))
                {
                    y += "\\";
                }
                return y;
            }
        }

        public string LogFolderRoot
        {

            get
            {
                string y = @"\sd card\" + @"\GarreLioLogs\";
                if (!Directory.Exists(y))
                {
                    Directory.CreateDirectory(y);
                }
                if (!y.EndsWith("\\"))
                {
                    y += "\\";
                }
                return y;

            }
        }  
        public string GWLSyncFolder
        {
            get
            {
                string val = (string)_registry.GetRegistryItem("GWLSync", @"");
                if (!val.EndsWith("\\"))
                {
                    val += "\\";
                }
                return val;
            }
            set
            {
                _registry.WriteRegistryItem("GWLSync", value);
            }
        }
        public string GWLCommandFolder
        {
            get
            {
                string val = (string)_registry.GetRegistryItem("GWLCommand", @"");
                if (!val.EndsWith("\\"))
                {
                    val += "\\";
                }
                return val;
            }
            set
            {
                _registry.WriteRegistryItem("GWLCommand", value);
            }
        }


        /// <summary>
        /// Relies on MyDocsFolder ending in a backslash; appconfig.sxm and the default registry
        /// backup file are placed here.
        /// </summary>
        public string SettingsFolder
        {
            get { return MyDocsFolder + "GarreLio Settings\\"; }
        }

        public string ApplicationFilesFolder
        {
            get { return ApplicationFolder; }
        }

        public string DefaultRegistryBackupFile
        {
            get { return SettingsFolder + "registry.xml"; }
        }

        #region helpfiles
        public string DocumentsFolder
        {
            get { return MyDocsFolder + "GarreLio Documents\\"; }
        }

        public string ExampleDataFolder
        {
            get { return MyDocsFolder + @"GarreLio\Example Data\"; }
        }

        public string FieldFormsFolder
        {
            get { return MyDocsFolder + @"GarreLio Field Forms\"; }
        }
        public string VideoHelpFolder
        {
            get { return MyDocsFolder + @"GarreLio Video Help\"; }
        }


        public string HelpFolder
        {
            get { return ApplicationFilesFolder + "Help\\"; }
        }
        #endregion

        public string ThemeFolder
        {
            get { return ApplicationFilesFolder + "Themes\\"; }
        }

        public string OEMFolder
        {
            get{ return ApplicationFilesFolder + "OEM\\";}
        }

        public string SensorTipsFolder
        {
            get { return ApplicationFilesFolder + "Sensor Tips\\"; }
        }
        public string WolfFlowFolder
        {
            get { return ApplicationFilesFolder + "WolfFlow Programs\\"; }
        }
        public string ExperimentDefinitionFolder
        {
            get { return ApplicationFilesFolder + "Experiment Programs\\"; }
        }

        /// <summary>
        /// Built under the user's Personal folder by MakeErrorLoggerFile, not under ErrorLogFolder,
        /// which points at LogFolderRoot.
        /// </summary>
        public string ErrorLoggerFile
        {
            get { return this.MakeErrorLoggerFile("GarreLio20XX_Log.txt"); }
        }

        public string ErrorLogFolder
        {
            get { return this.LogFolderRoot; }
        }


        #region supportmethods
        /// <summary>
        /// Creates the GarreLioLogs folder under the Personal special folder if needed and returns
        /// the path of name inside it; the file itself is not created.
        /// </summary>
        public string MakeErrorLoggerFile(string name)
        {
            String errorfile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\GarreLioLogs\";
            if (!Directory.Exists(errorfile))
            {
                Directory.CreateDirectory(errorfile);
            }
            errorfile += name;
            return errorfile;
        }
        #endregion
        public string WolfSafeFolder()
        {
            return DirectoryRelated.GetAppFolder(false, "WOLFSAFE");
        }

    }
}
