/*
 * Keeps site folders and location (.loc) files on disk, and caches a tree of them built from the
 * root site path. A location is the group of files in one folder that share a leading name; the
 * kill, overwrite, rename and copy methods gather them the same way, with the patterns name.*,
 * name_*.* and "name *.*", and then act on each match. Most calls that change files first clear
 * the cached tree through ForceMasterLocationTreeRebuild(Immediate), so the next
 * GetMasterLocationTree call rebuilds it from disk. Most methods catch every exception and report
 * failure as false, null or -1 instead of throwing.
 */
#region Using directives

using System;
using System.Collections;
using System.Windows.Forms;
using System.IO;
using System.Xml;


#endregion

namespace com.PrineRex.Utilities
{
    public class LocationManager
    {
        /// <summary>
        /// Countdown value restored by BuildMasterLocationTree, and by GetMasterLocationTree
        /// whenever the countdown drops below zero.
        /// </summary>
        public const int MasterLocationTreeRebuildCount_DEFAULT = 15;
        /// <summary>
        /// Lower countdown value that a Soon rebuild request sets.
        /// </summary>
        public const int MasterLocationTreeRebuildCount_SOON = 3;

        /// <summary>
        /// Cached tree of sites and locations; null means GetMasterLocationTree must build it on
        /// its next call.
        /// </summary>
        public static LocationNode MasterLocationTree = null;

        /// <summary>
        /// Countdown that each GetMasterLocationTree call decrements; it starts equal to the
        /// default of 15.
        /// </summary>
        public static int MasterLocationTreeRebuildCount = 15;



        public LocationManager()
        {
        }

        /// <summary>
        /// Finds or creates the outdoor air location beside the given location. The file is named
        /// after the site folder, unless that name is empty or contains "garrelio", which covers
        /// the default root. Returns true if the file already exists or was created.
        /// </summary>
        public static bool CreateOutdoorAirFile(string location, out string outdoorairfile)
        {
            outdoorairfile = "";
            try
            {
                string path = DirectoryRelated.GetPath(location);
                string loctionname = DirectoryRelated.GetLocationName(location);
                string siteLocationPath = DirectoryRelated.GetParentPath(location);
                string sitename = DirectoryRelated.GetLastPath(siteLocationPath);

                // With site "Office" this gives "<folder>Outdoor Air Office.loc". With site
                // "GarreLio" or no site name it gives "<folder>Outdoor Air.loc".
                if (sitename.Length == 0 || (sitename.ToLower().IndexOf("garrelio") >= 0))
                    outdoorairfile = path + "Outdoor Air.loc";
                else
                    outdoorairfile = path + "Outdoor Air " + sitename + ".loc";

                if (File.Exists(outdoorairfile))
                    return true;

                // CreateEmptyLocation also clears the cached tree and creates the folder if it is
                // missing.
                return CreateEmptyLocation(outdoorairfile);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Only the location-name part of the path is checked, not the folders above it.
        /// </summary>
        public static bool IsValidLocationPath(string path)
        {
            string name = DirectoryRelated.GetLocationName(path);
            return (FileRelated.IsSafeName(name));
        }

        /// <summary>
        /// Steps run in this order: the cached tree is cleared, the folder is created, the name is
        /// checked, and then the empty file is written. Because the folder comes first, a rejected
        /// name still leaves a newly created folder in place.
        /// </summary>
        public static bool CreateEmptyLocation(string pathandname)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);

                string path = DirectoryRelated.GetPath(pathandname);
                if (!DirectoryRelated.CreateDirectory(path))
                    return false;

                if (!LocationManager.IsValidLocationPath(pathandname))
                    return false;

                return (FileRelated.CreateEmptyFile(pathandname));
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// The path is checked with IsSafeNameFolderOK before any folder is made, so an unsafe path
        /// returns false and creates nothing. The cached tree is cleared even then.
        /// </summary>
        public static bool CreateSite(string path)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);

                if (FileRelated.IsSafeNameFolderOK(path))
                    return (DirectoryRelated.CreateDirectory(path));
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Removes the site through FileRelated.DestroyAll and returns its result, or false if it
        /// throws.
        /// </summary>
        public static bool DeleteSite(string path)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);
                return FileRelated.DestroyAll(path);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Empties a location by deleting its .loc file and writing it again with no content; the
        /// other files that share its name stay. Attributes are reset to Normal first so that a
        /// read-only file can be deleted. If the file is missing, setting its attributes throws and
        /// the method returns false.
        /// </summary>
        public static bool CleanLocation(string path)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);
                FileInfo fi = new FileInfo(path);
                fi.Attributes = FileAttributes.Normal;
                fi.Delete();
                return (CreateEmptyLocation(path));
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Deletes every file that belongs to the location. Example: for "Lab1.loc" the patterns
        /// match "Lab1.loc", "Lab1_notes.txt" and "Lab1 backup.lsx", but not "Lab10.loc", because
        /// each pattern needs a dot, underscore or space right after the name.
        /// </summary>
        public static bool KillLocation(string path)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);

                string name = DirectoryRelated.RemovePath(path);
                name = DirectoryRelated.RemoveExt(name);
                // An empty name part, as in "folder\.loc", deletes only the given file, so no
                // pattern is built from an empty prefix.
                if (name.Length == 0)
                {
                    FileInfo fi = new FileInfo(path);
                    fi.Attributes = FileAttributes.Normal;
                    fi.Delete();
                    return true;
                }
                string folder = DirectoryRelated.GetPath(path);

                string[] files1 = Directory.GetFiles(folder, name + ".*");
                string[] files2 = Directory.GetFiles(folder, name + "_*.*");
                string[] files3 = Directory.GetFiles(folder, name + " *.*");
                string[] files = StringRelated.MergeArrays(StringRelated.MergeArrays(files1, files2, false), files3, true);
                foreach (string ss in files)
                {
                    FileInfo fi = new FileInfo(ss);
                    // Read-only flags are cleared so that the file can be deleted. An exception
                    // here stops the loop, leaves the remaining files in place, and returns false.
                    fi.Attributes = FileAttributes.Normal;
                    fi.Delete();
                }
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Deletes a location's files without clearing the cached tree. With delnotes false, only
        /// paths whose lowercase form contains ".loc" after the first character are removed; with
        /// delnotes true every match is removed. Paths containing ".clx" are kept in both cases.
        /// Example: with delnotes false on Lab1, "Lab1.loc" is deleted and "Lab1_notes.txt" is
        /// kept.
        /// </summary>
        public static bool OverwriteLocation(string path, bool delnotes)
        {
            try
            {
                string name = DirectoryRelated.RemovePath(path);
                name = DirectoryRelated.RemoveExt(name);
                string folder = DirectoryRelated.GetPath(path);

                string[] files1 = Directory.GetFiles(folder, name + ".*");
                string[] files2 = Directory.GetFiles(folder, name + "_*.*");
                string[] files3 = Directory.GetFiles(folder, name + " *.*");
                string[] files = StringRelated.MergeArrays(StringRelated.MergeArrays(files1, files2, false), files3, true);
                foreach (string ss in files)
                {
                    //delete all related files if delnotes else just the data (.loc) file
                    if (delnotes || ss.ToLower().IndexOf(".loc") > 0)
                    {
                        if (ss.ToLower().IndexOf(".clx") >= 0)
                            continue;
                        FileInfo fi = new FileInfo(ss);
                        fi.Attributes = FileAttributes.Normal;
                        fi.Delete();
                    }
                }
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Renames every file of a location and keeps each file's suffix after the old name.
        /// Returns the new .loc path, formed by appending directly to the folder from GetPath, or
        /// null on any error. Files already moved before a failure stay moved.
        /// </summary>
        public static string RenameLocation(string oldname, string newpartialname)
        {
            try
            {
                LocationManager.ForceMasterLocationTreeRebuild(LocationManager.RebuildMasterLocationTreeType.Immediate);

                //full or partial path
                string name = DirectoryRelated.RemovePath(oldname);
                name = DirectoryRelated.RemoveExt(name);
                string folder = DirectoryRelated.GetPath(oldname);

                string[] files1 = Directory.GetFiles(folder, name + ".*");
                string[] files2 = Directory.GetFiles(folder, name + "_*.*");
                string[] files3 = Directory.GetFiles(folder, name + " *.*");
                string[] files = StringRelated.MergeArrays(StringRelated.MergeArrays(files1, files2, false), files3, true);
                // Example: with name "Lab1" and newpartialname "Lab2", "Lab1_notes.txt" becomes
                // "Lab2_notes.txt" and "Lab1.loc" becomes "Lab2.loc".
                foreach (string ss in files)
                {
                    // Only the leading name part of the file name changes; the folder stays as it is.
                    string newstring = Path.Combine(Path.GetDirectoryName(ss), newpartialname + Path.GetFileName(ss).Substring(name.Length));
                    File.Move(ss, newstring);
                }
                return folder + newpartialname + ".loc";

            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Copies every file of a location by replacing text in lowercased paths, so destination
        /// paths always come out in lower case. destnamenoext receives the copied location path
        /// without its extension. Example: oldname "C:\Sites\A\Lab1.loc" with oldroot "C:\Sites"
        /// and newroot "D:\Copy" gives "d:\copy\a\lab1".
        /// </summary>
        public static bool CopyLocation(string oldname, string oldroot, string newroot, out string destnamenoext)
        {
            destnamenoext = "";
            try
            {
                //full or partial path
                string name = DirectoryRelated.RemovePath(oldname);
                name = DirectoryRelated.RemoveExt(name);
                string folder = DirectoryRelated.GetPath(oldname);
                oldroot = oldroot.ToLower();
                newroot = newroot.ToLower();
                destnamenoext = oldname.ToLower().Replace(oldroot, newroot);
                destnamenoext = DirectoryRelated.RemoveExt(destnamenoext);

                string[] files1 = Directory.GetFiles(folder, name + ".*");
                string[] files2 = Directory.GetFiles(folder, name + "_*.*");
                string[] files3 = Directory.GetFiles(folder, name + " *.*");
                string[] files = StringRelated.MergeArrays(StringRelated.MergeArrays(files1, files2, false), files3, true);
                foreach (string ss in files)
                {
                    string newstring = ss.ToLower().Replace(oldroot, newroot);
                    string folderonly = DirectoryRelated.GetPath(newstring);
                    // Missing destination folders are created file by file. If one cannot be
                    // created, the method returns false and the files already copied remain.
                    if (!Directory.Exists(folderonly))  //no folder exists, try to create it
                        if (!DirectoryRelated.CreateDirectory(folderonly))
                            return false;
                    bool contains = false;
                    FileInfo fi = new FileInfo(ss);
                    // A read-only source has its flag cleared so the copy can proceed; the copy is
                    // then marked read-only and the source is left Normal.
                    if ((fi.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                    {
                        contains = true;
                        fi.Attributes = FileAttributes.Normal;
                    }
                    FileInfo fi2 = new FileInfo(newstring);
                    // An existing destination is deleted first. A read-only destination makes
                    // Delete throw, and the method then returns false.
                    if (fi2.Exists)
                        fi2.Delete();
                    fi.CopyTo(newstring,true);
                    if (contains)
                    {
                        fi2.Attributes = FileAttributes.ReadOnly;
                    }

                }
                return true;
            }
            catch (Exception)
            {
            }
            return false;
        }



        /// <summary>
        /// Walks depth-first and handles subfolders before the folder's own files, adding a path
        /// and last-write-time entry for each .loc file below di. The directory attribute test
        /// passes for every entry that GetDirectories returns.
        /// </summary>
        public static void FindLocations(DirectoryInfo di, ref ArrayList list)
        {
            DirectoryInfo[] dis = di.GetDirectories();
            foreach (DirectoryInfo subd in dis)
            {
                if ((subd.Attributes & FileAttributes.Directory) == FileAttributes.Directory)
                {
                    LocationManager.FindLocations(subd, ref list);
                }
            }
            FileInfo[] fis;
            // retrieve array of files
            fis = di.GetFiles("*.loc");

            //copy that to our struct
            foreach (FileInfo subfi in fis)
            {
                LocationFileInfo info;
                info.path = subfi.FullName;
                info.date = subfi.LastWriteTime;
                list.Add(info);
            }
        }

        /// <summary>
        /// One .loc file found by FindLocations, sorted by LocationFileSort.
        /// </summary>
        public struct LocationFileInfo
        {
            public string path;
            public DateTime date;
        }

        /// <summary>
        /// Orders newest first, because a later date compares as smaller. Equal dates compare as 0,
        /// so ArrayList.Sort may leave those entries in any order.
        /// </summary>
        public class LocationFileSort : IComparer
        {
            public LocationFileSort()
            {

            }
            // IComparable Members
            int IComparer.Compare(Object x, Object y)
            {
                LocationFileInfo _x = (LocationFileInfo)x;
                LocationFileInfo _y = (LocationFileInfo)y;

                if (_x.date < _y.date) return 1;
                if (_x.date > _y.date) return -1;
                return 0;
            }
        }


        /// <summary>
        /// Collects each .loc file under the root folder named in the registry, newest first.
        /// </summary>
        public static ArrayList GetAllLocationFiles()
        {
            ArrayList files = new ArrayList();
            WolfPaths p = new WolfPaths();
            LocationManager.FindLocations(new DirectoryInfo(MemoryManager.TheRootSiteFolder), ref files);
            files.Sort(new LocationManager.LocationFileSort());

            return files;
        }

        /// <summary>
        /// Mirrors the folder tree under path as nested Node elements. Each Text attribute holds a
        /// folder name or a .loc file name with its extension, and at each level subfolders come
        /// before files.
        /// </summary>
        public static void AddSitesAndLocsRecursive(ref XmlDocument doc, ref XmlNode node, string path)
        {
            foreach (string d in Directory.GetDirectories(path))
            {
                XmlNode newnode = doc.CreateElement("Node");
                XmlAttribute t = doc.CreateAttribute("Text");
                t.Value = DirectoryRelated.GetLastPath(d);
                newnode.Attributes.Append(t);
                node.AppendChild(newnode);
                LocationManager.AddSitesAndLocsRecursive(ref doc, ref newnode, d);
            }
            foreach (string f in Directory.GetFiles(path, "*.loc"))
            {
                XmlNode newnode = doc.CreateElement("Node");
                XmlAttribute t = doc.CreateAttribute("Text");
                t.Value = Path.GetFileName(f);
                newnode.Attributes.Append(t);
                node.AppendChild(newnode);
            }
        }

        /// <summary>
        /// The root comes from the settings' RootSitePath. Example: a root holding folder "Site"
        /// with "Lab1.loc" gives &lt;Tree&gt;&lt;Node Text="Site"&gt;&lt;Node Text="Lab1.loc"
        /// /&gt;&lt;/Node&gt;&lt;/Tree&gt;.
        /// </summary>
        public static string GetAllSitesAndLocationsAsXML()
        {
            XmlDocument doc = new XmlDocument();
            XmlNode root = doc.CreateElement("Tree");
            doc.AppendChild(root);

            WolfSettings ws = new WolfSettings();
            string path = ws.LoggerSettings.RootSitePath;
            LocationManager.AddSitesAndLocsRecursive(ref doc, ref root, path);

            return doc.OuterXml;
        }

        /// <summary>
        /// Adds a Site node for each subfolder and recurses into it, then adds a Location node for
        /// each .loc file. A file that FileRelated.IsEmptyFile reports as empty becomes
        /// EmptyLocation.
        /// </summary>
        private static void RecurseLocations(string root, ref LocationNode parentnode)
        {
            // Child paths below are built as root + shortname + "\\", so root must end in a
            // backslash.
            if (!root.EndsWith("\\"))
                root += "\\";

            string shortname = "";

            string[] directoryEntries = Directory.GetDirectories(root, "*.*");
            foreach (string directory in directoryEntries)
            {
                shortname = DirectoryRelated.GetLastPath(directory);
                // Backslashes become spaces and are trimmed, so "Office\" gives "Office".
                shortname = shortname.Replace('\\', ' ').Trim();
                LocationNode n = new LocationNode();
                n.Parent = parentnode;
                n.Path = directory;
                n.Shortname = shortname;
                n.Type = LocationNode.NodeType.Site;
                parentnode.ChildNodes.Add(n);
                RecurseLocations(root + shortname + "\\", ref n);
            }

            foreach (string file in Directory.GetFiles(root, "*.loc"))
            {
                LocationNode n = new LocationNode();
                n.Shortname = DirectoryRelated.GetLocationName(file);
                n.Parent = parentnode;
                n.Path = file;
                n.Type = LocationNode.NodeType.Location;
                if (FileRelated.IsEmptyFile(file))
                    n.Type = LocationNode.NodeType.EmptyLocation;
                parentnode.ChildNodes.Add(n);
            }
        }

        /// <summary>
        /// The new root node is stored in the static field before it is filled. If recursion
        /// throws, the partly filled tree stays visible and false is returned. On success the
        /// countdown goes back to the default.
        /// </summary>
        public static bool BuildMasterLocationTree(string root)
        {
            try
            {
                LocationManager.MasterLocationTree = new LocationNode();
                LocationManager.MasterLocationTree.Path = root;
                LocationManager.MasterLocationTree.Type = LocationNode.NodeType.Root;
                LocationManager.MasterLocationTree.Shortname = "Root";
                LocationManager.MasterLocationTree.Parent = null;
                LocationManager.RecurseLocations(root, ref LocationManager.MasterLocationTree);
                LocationManager.MasterLocationTreeRebuildCount = MasterLocationTreeRebuildCount_DEFAULT;
                return true;
            }
            catch
            {
            }
            return false;

        }

        public enum RebuildMasterLocationTreeType { Immediate, Soon }

        /// <summary>
        /// Immediate drops the cached tree. Soon only lowers the countdown, and only while it is
        /// above the default; it does not clear the tree.
        /// </summary>
        public static void ForceMasterLocationTreeRebuild(RebuildMasterLocationTreeType type)
        {
            if (type == RebuildMasterLocationTreeType.Immediate)
            {
                LocationManager.MasterLocationTree = null;
            }
            if (type == RebuildMasterLocationTreeType.Soon)
            {
                if (LocationManager.MasterLocationTreeRebuildCount > LocationManager.MasterLocationTreeRebuildCount_DEFAULT)
                {
                    LocationManager.MasterLocationTreeRebuildCount = LocationManager.MasterLocationTreeRebuildCount_SOON;
                }
            }
        }

        /// <summary>
        /// Each call decrements the countdown and wraps it back to the default below zero. The tree
        /// is rebuilt only when it is null, and a partly built tree is returned as is.
        /// </summary>
        public static LocationNode GetMasterLocationTree()
        {
            WolfSettings ws = new WolfSettings();
            if (--LocationManager.MasterLocationTreeRebuildCount < 0)
                LocationManager.MasterLocationTreeRebuildCount = LocationManager.MasterLocationTreeRebuildCount_DEFAULT;

            if (LocationManager.MasterLocationTree == null)
            {
                LocationManager.BuildMasterLocationTree(ws.LoggerSettings.RootSitePath);
            }
            return LocationManager.MasterLocationTree;
        }

        /// <summary>
        /// Adds the number of descendants of node, not node itself; null ChildNodes adds nothing.
        /// Example: a root with two sites of three locations each gives 2 + 3 + 3 = 8.
        /// </summary>
        public static void RecursiveCount(LocationNode node, ref int count)
        {
            if (node.ChildNodes == null)
                return;
            count = count + node.ChildNodes.Count;
            foreach (LocationNode n in node.ChildNodes)
            {
                RecursiveCount(n, ref count);
            }
        }

        /// <summary>
        /// Returns -1 if getting or counting the tree throws.
        /// </summary>
        public static int NumLocationNodesRecursive()
        {
            try
            {
                LocationNode node = LocationManager.GetMasterLocationTree();
                int count = 0;
                LocationManager.RecursiveCount(node, ref count);
                return count;

            }
            catch
            {
            }
            return -1;
        }
    }
}
