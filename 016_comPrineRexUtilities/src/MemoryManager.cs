/*
 * Chooses and remembers the root folder for site data, held as the "memory" item under the Logger
 * registry key. The constructor loads that item and, when it is empty, stores a default folder
 * under MyDocsFolder. MemoryTest confirms or creates the folder; failing that, it switches to the
 * first candidate from WhatsAvailable and updates the settings through ChangeMemoryLocation.
 * TheRootSiteFolder reads the registry directly, so it reflects a change made through any
 * instance.
 */
#region Using directives

using System;
using System.IO;
using System.Collections;

#endregion

namespace com.PrineRex.Utilities
{
    public class MemoryManager
    {
        /// <summary>
        /// Settings that ChangeMemoryLocation updates and saves.
        /// </summary>
        private WolfSettings _settings = null;
        /// <summary>
        /// In-memory copy of the registry item, kept in step by the RootSiteFolder setter.
        /// </summary>
        private string _rootsitefolder = "";

        public MemoryManager(WolfSettings settings)
        {
            _settings = settings;
            WolfPaths p = new WolfPaths();
            string def = p.MyDocsFolder + "GarreLio\\";
            WolfRegistry reg = new WolfRegistry("Logger");
            _rootsitefolder = (string)reg.GetRegistryItem("memory", "");
            // Assigning through the property also writes the default back to the registry.
            if (_rootsitefolder.Length <= 0)
                RootSiteFolder = def;

        }

        public enum MemoryTestResults : int { MemoryOK = 0, MemoryFailoverOK = 1, MemoryFailOverFail = 2 }

        /// <summary>
        /// Returns MemoryOK when the folder exists or can be created, MemoryFailOverFail when no
        /// candidate exists, and otherwise MemoryFailoverOK after switching. The new folder is not
        /// checked before MemoryFailoverOK is returned.
        /// </summary>
        public MemoryManager.MemoryTestResults MemoryTest()
        {
            if (ConfirmExists(RootSiteFolder))
                return MemoryManager.MemoryTestResults.MemoryOK;

            try
            {
                string trypath = RootSiteFolder;
                if (trypath.Length > 0)
                {
                    Directory.CreateDirectory(trypath);
                    if (ConfirmExists(RootSiteFolder))
                        return MemoryManager.MemoryTestResults.MemoryOK;
                }
            }
            catch
            {
            }
            string[] s = this.WhatsAvailable();
            if (s == null || s.Length == 0)
                return MemoryManager.MemoryTestResults.MemoryFailOverFail;
            // Example: a first candidate of "D:\" gives a new root of "D:\" plus the fixed
            // subfolder.
            string result = s[0] + "GarreLio\\";
            this.ChangeMemoryLocation(result);
            return MemoryManager.MemoryTestResults.MemoryFailoverOK;
        }

        /// <summary>
        /// Lists MyDocsFolder first, creating it if missing. Then each ready drive root follows,
        /// except Unknown and CD-ROM drives and any root found within the MyDocsFolder path.
        /// Returns null on an exception, which MemoryTest treats as no candidates.
        /// </summary>
        public string[] WhatsAvailable()
        {
            try
            {
                ArrayList a = new ArrayList();
                //add doc or mydocs
                WolfPaths p = new WolfPaths();
                string paths = "";
                paths = p.MyDocsFolder;
                if (ConfirmExists(paths))
                {
                    a.Add(paths);
                }
                else
                {
                    try
                    {
                        Directory.CreateDirectory(paths);
                        if (ConfirmExists(paths))
                            a.Add(paths);
                    }
                    catch
                    {
                    }

                }

                //add anything found on the drives
                DriveInfo[] drives = DriveInfo.GetDrives();
                foreach (DriveInfo d in drives)
                {
                    if (d.IsReady)
                    {
                        if (d.DriveType != DriveType.Unknown && d.DriveType != DriveType.CDRom)
                        {
                            // Substring test: with MyDocsFolder on C:, "C:\" is skipped and "D:\"
                            // is added.
                            if (paths.ToLower().IndexOf(d.RootDirectory.ToString().ToLower()) < 0)
                                a.Add(d.RootDirectory.ToString());
                        }
                    }
                }

                return StringRelated.ArrayListToStringArray(a);
            }
            catch
            {
            }
            return null;
        }

        public string RootSiteFolder
        {
            get
            {
                return _rootsitefolder;
            }

            // Every assignment writes the registry and flushes the user keys, so the value is
            // stored at once.
            set
            {
                _rootsitefolder = value;
                WolfRegistry reg = new WolfRegistry("Logger");
                reg.WriteRegistryItem("memory", _rootsitefolder);
                FlushRegistry.FlushUserRegistryKeys();
            }
        }

        /// <summary>
        /// A failed folder creation is ignored. The selected location path and name are cleared
        /// because they belonged to the old root, and the settings are then saved to the default
        /// backup file.
        /// </summary>
        public void ChangeMemoryLocation(string newrsp)
        {
            RootSiteFolder = newrsp;
            try
            {
                Directory.CreateDirectory(newrsp);
            }
            catch
            {
            }
            _settings.LoggerSettings.RootSitePath = newrsp;
            _settings.LocationSelectionInfo.Path = "";
            _settings.LoggerSettings.LocationName = "";
            _settings.Save(_settings.DefaultRegistryBackupFile);
        }

        /// <summary>
        /// Any exception counts as not existing.
        /// </summary>
        public bool ConfirmExists(string path)
        {
            try
            {
                if (Directory.Exists(path))
                    return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Reads the registry each time, with no caching. When the item is empty it falls back to
        /// Personal\GarreLio\ without writing that value back.
        /// </summary>
        public static string TheRootSiteFolder
        {
            get
            {
                WolfRegistry reg = new WolfRegistry("Logger");
                string mem = (string)reg.GetRegistryItem("memory", "");
                if (mem.Length == 0)
                    mem = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\GarreLio\\";
                return mem;
            }
        }

    }
}
