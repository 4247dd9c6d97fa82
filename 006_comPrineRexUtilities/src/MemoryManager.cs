/*
 * Tracks the root folder where logger data is stored, keeping it under "memory" in the Logger
 * registry section and in the shared settings. The constructor loads the stored folder, or writes
 * a default under the documents folder when none is stored. MemoryTest checks that the folder
 * exists. If it does not, MemoryTest moves to the first location WhatsAvailable offers by calling
 * ChangeMemoryLocation, which updates the registry, creates the folder and saves the settings.
 */
using System.IO;
using com.PrineRex.Utilities;
using System.Collections;

namespace com.PrineRex.Utilities
{
    /// <summary>
    /// Handles naked CF versus memory cards.
    /// </summary>
    public class MemoryManager
    {
        public enum MemoryTestResults
        {
            MemoryOK,
            MemoryFailoverOK,
            MemoryFailOverFail
        }
        WolfSettings _settings;
        string _rootsitefolder = "";
        public MemoryManager(WolfSettings settings)
        {
            _settings = settings;
            WolfPaths p = new WolfPaths();
            // MyDocsFolder is used as if it ends in a separator, since "GarreLio\" is appended
            // directly.
            string myroot = p.MyDocsFolder + @"GarreLio\";
            WolfRegistry r = new WolfRegistry("Logger");
            _rootsitefolder = (string)r.GetRegistryItem("memory", "");
            // An empty registry value goes through the RootSiteFolder setter, which stores the
            // default in the registry and flushes it.
            if (_rootsitefolder.Length==0)
            {
                RootSiteFolder = myroot;
            }
        }

        /// <summary>
        /// Test
        /// </summary>
        /// <returns></returns>
        public MemoryTestResults MemoryTest()
        {
            if (ConfirmExists(RootSiteFolder))
            {
                return MemoryTestResults.MemoryOK;
            }
            string[] s = WhatsAvailable();
            // A null array and an empty array both mean there is no alternative location, and both
            // are reported as MemoryFailOverFail.
            if (s==null)
            {
                return MemoryTestResults.MemoryFailOverFail;
            }
            if (s.Length == 0)
            {
                return MemoryTestResults.MemoryFailOverFail;
            }

            // The first entry is used as it stands with GarreLio\ appended, so each entry is
            // expected to end in a separator.
            string newsite = s[0] + "GarreLio\\"; //Naked CF keeps root name, memcards get GarreLio folder
            ChangeMemoryLocation(newsite);
            return MemoryTestResults.MemoryFailoverOK;
        }

        /// <summary>
        /// Check for memory card
        /// </summary>
        /// <returns></returns>
        public string[] WhatsAvailable()
        {
            try
            {
                ArrayList a = new ArrayList();
                WolfPaths p = new WolfPaths();
                return StringRelated.ArrayListToStringArray(a);
 
            }
            catch
            {

            }
            return null;
        }

        /// <summary>
        /// Accessor (writes new site folder into registry)
        /// </summary>
        public string RootSiteFolder
        {
            get
            {
                return _rootsitefolder;
            }
            set
            {
                // Every assignment writes through to the registry and flushes the user keys, so
                // the stored value matches the field at once.
                _rootsitefolder = value;
                WolfRegistry r = new WolfRegistry("Logger");
                r.WriteRegistryItem("memory", _rootsitefolder);
                FlushRegistry.FlushUserRegistryKeys();
            }
        }

        /// <summary>
        /// Handle folder and memory change.
        /// </summary>
        /// <param name="newrsp"></param>
        public void ChangeMemoryLocation(string newrsp)
        {
            RootSiteFolder = newrsp;
            try
            {
                // Folder creation errors are ignored, and the new root is kept even if the folder
                // could not be created.
                Directory.CreateDirectory(newrsp);
            }
            catch
            {
            }
            _settings.LoggerSettings.RootSitePath = newrsp;
            // The location path and name belong to the old root, so they are cleared before the
            // settings are saved to the default backup file.
            _settings.LocationSelectionInfo.Path = "";
            _settings.LoggerSettings.LocationName = "";
            _settings.Save(_settings.DefaultRegistryBackupFile);
        }

        /// <summary>
        /// Shorthand to test for existence
        /// </summary>
        /// <returns></returns>
        public bool ConfirmExists(string path)
        {
            try
            {
                if (Directory.Exists(path))
                {
                    return true;
                }
            }
            catch
            {

            }
            return false;
        }

        ///static accessor so don't need an instance
        public static string TheRootSiteFolder
        {
            get
            {
                WolfRegistry r = new WolfRegistry("Logger");
                // Reads the registry on every call, independent of any instance. Returns an empty
                // string when nothing is stored.
                string theroot = (string)r.GetRegistryItem("memory", "");
                if (theroot.Length>0)
                {
                    return theroot;
                }
                return theroot;
            }
        }
    }
}
