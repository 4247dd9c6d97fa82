/*
 * Uses the System.Devices remote API to work with the first connected mobile device: checking the
 * connection, listing .loc files with sizes and start dates, copying files off it and optionally
 * deleting the originals, deleting by filter, creating empty files, and building an XML-style
 * directory listing. Each public method opens its own RemoteDeviceManager and disposes it and the
 * device before returning, so no connection is held between calls. Results come back as a bool,
 * with text passed out through ref strings. The protected helpers do the recursive or per-file
 * work, appending to a shared StringBuilder or collecting errors in a list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Devices;

namespace com.PrineRex.RENTALIX
{
    class RAPI2Wrapper
    {
        /// <summary>
        /// Ends with two line breaks, so any text placed after it starts after a blank line.
        /// </summary>
        public const String RAPIMESSAGE =
        "AdvancedSense PRO/BE require Microsoft Mobile Device Center (Built in to Win 7/8/10/11) to transfer data from your PrineRex Datalogger. If you are having issues please contact Tech Support or visit support.CaltaVik.com.\n\n";

        /// <summary>
        /// Returns true only when a connected device is found. Any exception, such as failing to
        /// create the manager, is swallowed and reported as false, so a missing device and a
        /// connection error look the same.
        /// </summary>
        public static bool rentalix_rapi_IsConnected()
        {
            try
            {
                using (RemoteDeviceManager mgr = new RemoteDeviceManager())
                {
                    // Find the first connected device.
                    using (RemoteDevice device = mgr.Devices.FirstConnectedDevice)
                    {
                        if (device != null)
                            return true;
                    }
                }

            }
            catch { }
            return false;
        }

        /// <summary>
        /// Walks the tree depth first and appends one record per .loc file as
        /// length"month"day"year"fullpath followed by '?', with month and day unpadded. Subfolders
        /// are visited before the folder's own files, so deeper entries come first.
        /// </summary>
        protected static void RecurseAndFindFile(RemoteDevice dev, String path, ref StringBuilder filelistbuilder)
        {
            if (!path.EndsWith("\\"))
                path += "\\";

            String[] dirs = RemoteDirectory.GetDirectories(dev, path);
            if (dirs != null)
            {
                foreach (String s in dirs)
                    RecurseAndFindFile(dev, path + s, ref filelistbuilder);
            }

            String[] fil = RemoteDirectory.GetFiles(dev, path, "*.loc");
            if (fil != null)
            {
                foreach (String n in fil)
                {
                    try
                    {
                        RemoteFileInfo fi = new RemoteFileInfo(dev, path + n);
                        // Zero-length files, such as those made by rentalix_rapi_CreateEmpty, keep
                        // the device write time because there is no content to read.
                        DateTime st = fi.LastWriteTime;
                        if (fi.Length > 0)
                        {
                            using (RemoteFileStream rs = fi.OpenRead())
                            {
                                Shared.Location.Location lo = new Shared.Location.Location();
                                lo.ReadFromStream(rs);
                                // A non-empty file reports the start time stored in its own
                                // content instead of its write time, e.g.
                                // "512\"3\"7\"2021\"\\a\\garrelio\\x.loc?".
                                st = lo.StartTime;
                                lo.Close();
                                rs.Close();
                            }
                        }

                        filelistbuilder.Append(String.Format("{0}\"{1}\"{2}\"{3}\"{4}?", fi.Length.ToString(),
                            st.Month.ToString(), st.Day.ToString(), st.Year.ToString(), path + n));
                    }
                    catch (RapiException)
                    {
                        // A RapiException on one file still yields a record, with length -1 and
                        // today's date, and the scan goes on. Other exception types leave this
                        // method and end the whole scan in rentalix_rapi_GetAvailableFiles.
                        filelistbuilder.Append(String.Format("-1\"{0}\"{1}\"{2}\"{3}?", DateTime.Now.Month.ToString(),
                            DateTime.Now.Day.ToString(), DateTime.Now.Year.ToString(), path + n));
                    }
                }


            }
        }

        /// <summary>
        /// Starts at the device root and passes each matching folder to RecurseAndFindFile, which
        /// appends to one shared builder. s is cleared first and set empty again on any exception,
        /// so false never comes with a partial listing.
        /// </summary>
        public static bool rentalix_rapi_GetAvailableFiles(ref String s)
        {
            s = "";
            try
            {
                using (RemoteDeviceManager mgr = new RemoteDeviceManager())
                {
                    using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                    {
                        if (dev == null)
                            return false;

                        StringBuilder sb = new StringBuilder();
                        String[] dir = RemoteDirectory.GetDirectories(dev, "\\");
                        foreach (String s1 in dir)
                        {
                            // Only second-level folders named "garrelio" (case-insensitive), e.g.
                            // \Storage\GarreLio, are searched; deeper or top-level matches are
                            // skipped.
                            String[] dirs = RemoteDirectory.GetDirectories(dev, s1);
                            if (dirs == null)
                                continue;
                            foreach (String s2 in dirs)
                            { 
                                if (s2.ToLower().CompareTo("garrelio") == 0)
                                {
                                    RecurseAndFindFile(dev, "\\" + s1 + "\\" + s2 + "\\", ref sb);
                                }
                            }
                        }

                        s = sb.ToString();
                    }
                }

                return true;
            }
            catch { }
            s = "";
            return false;
        }


        /// <summary>
        /// Treats the last path segment of frompath as a name prefix: \Storage\data\run1 copies
        /// every file matching run1*.* in \Storage\data\ into the local folder to, overwriting
        /// existing copies. If frompath has no backslash after its first character, the directory
        /// comes from Path.GetFullPath(frompath) and the filter stays empty.
        /// </summary>
        protected static bool CopyFilterFromRemote(RemoteDevice dev, string frompath, string to,
            bool wipe, ref List<String> errors)
        {
            if (!to.EndsWith("\\"))
                to += "\\";
            string filter = "";
            string dirpath = Path.GetFullPath(frompath);
            int lastslash = frompath.LastIndexOf('\\');
            if (lastslash > 0)
            {
                dirpath = frompath.Substring(0, lastslash + 1);
                filter = frompath.Substring(lastslash + 1) + "*.*";
            }

            // Only files whose copy succeeded are queued, so a failed copy never leads to deleting
            // that file on the device.
            List<String> filestowipe = new List<string>();
            String[] files = RemoteDirectory.GetFiles(dev, dirpath, filter);
            if (files != null)
            {
                foreach (String file in files)
                {
                    String dst = to + file;
                    String src = dirpath + file;
                    try
                    {
                        RemoteFile.CopyFileFromDevice(dev, src, dst, true);
                        filestowipe.Add(src);
                    }
                    catch (System.Exception)
                    {
                        errors.Add("Error copying " + src);
                    }
                }
            }

            if (wipe)
            {
                for (int i = 0; i < filestowipe.Count; i++)
                {
                    RemoteFileInfo fi = new RemoteFileInfo(dev, filestowipe[i]);
                    // Attributes are reset to Normal first so read-only files can be deleted.
                    // Exceptions in this loop are not caught here.
                    fi.Attributes = FileAttributes.Normal;
                    fi.Delete();
                }
            }

            // Entries already in errors before the call also count, so success requires an empty
            // list on entry.
            return (errors.Count == 0);
        }

        /// <summary>
        /// A wipe value above zero deletes the copied originals; zero or below keeps them. The
        /// error list is discarded, and with no try/catch here, exceptions from the manager or from
        /// deletion reach the caller.
        /// </summary>
        public static bool rentalix_rapi_Get(String remotesrc,
                                         String localdest,
                                         int wipe)
        {
            using (RemoteDeviceManager mgr = new RemoteDeviceManager())
            {
                using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                {
                    if (dev == null)
                        return false;

                    List<String> errors = new List<String>();
                    if(CopyFilterFromRemote(dev,remotesrc, localdest, (wipe>0), ref errors)==true)
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Deletes every file in path matching filter, for example "*.loc". Failures on single
        /// files are ignored, so true only means the listing succeeded. False means there was no
        /// device or the listing was null.
        /// </summary>
        public static bool rentalix_rapi_WipeRemote(String path, String filter)
        {
            if (!path.EndsWith("\\"))
                path += "\\";

            using (RemoteDeviceManager mgr = new RemoteDeviceManager())
            {
                using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                {
                    if (dev == null)
                        return false;

                    String[] files = RemoteDirectory.GetFiles(dev, path, filter);
                    if (files != null)
                    {
                        foreach (String file in files)
                        {
                            try
                            {
                                RemoteFileInfo fi = new RemoteFileInfo(dev, path + file);
                                fi.Attributes = FileAttributes.Normal;
                                fi.Delete();
                            }
                            catch { }
                        }
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Creates the parent folder if needed, so \a\b\new.loc creates \a\b first. The file is
        /// then created and closed at once, releasing the handle and leaving a zero-length file.
        /// </summary>
        public static bool rentalix_rapi_CreateEmpty(String loc)
        {
            using (RemoteDeviceManager mgr = new RemoteDeviceManager())
            {
                using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                {
                    if (dev == null)
                        return false;

                    try
                    {
                        string dir = Path.GetDirectoryName(loc);
                        if (!RemoteDirectory.Exists(dev, dir))
                            RemoteDirectory.CreateDirectory(dev, dir);

                        RemoteFile.Create(dev, loc).Close();
                        return true;
                    }
                    catch { }
                }
            }
            return false;
        }

        /// <summary>
        /// xml is assigned only once a device is found. If the manager fails or no device is
        /// connected, xml keeps the caller's value.
        /// </summary>
        public static bool rentalix_rapi_GetRemoteFileInfo(String dir, String type, ref String xml)
        {
            try
            {
                using (RemoteDeviceManager mgr = new RemoteDeviceManager())
                {
                    using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                    {
                        if (dev == null)
                            return false;

                        StringBuilder sb = new StringBuilder();
                        bool r = GetRemoteFileInfo(dev, dir, type, ref sb);
                        xml = sb.ToString();
                        return r;
                    }
                }

            }
            catch { }

            return false;
        }


        /// <summary>
        /// Writes a &lt;directory&gt; element for each subfolder, then one self-closing element per
        /// matching file. For example, type ".wmv" and \Music\clip.wmv give &lt;video name="clip"
        /// path="\Music\clip.wmv"/&gt;.
        /// </summary>
        protected static bool GetRemoteFileInfo(RemoteDevice dev, String dir, String type, ref StringBuilder xml)
        {
            try
            {
                if (!dir.EndsWith("\\"))
                    dir += "\\";

                // The element name is chosen once from the whole type string, so if any listed
                // type is a video format, every matched file is written as video.
                String ftype = "file";
                if (type.Contains("wmv") || type.Contains("m1v") || type.Contains("mpeg") || type.Contains("mpg"))
                    ftype = "video";

                String[] dirs = RemoteDirectory.GetDirectories(dev, dir);
                if (dirs != null)
                {
                    foreach (String s in dirs)
                    {
                        xml.AppendLine(String.Format("<directory name=\"{0}\">", s));
                        // The nested call catches its own errors and its result is ignored, so a
                        // failing subfolder leaves partial content but still gets its closing tag.
                        GetRemoteFileInfo(dev, dir + s + "\\", type, ref xml);
                        xml.AppendLine("</directory>");
                    }
                }

                String[] fil = RemoteDirectory.GetFiles(dev, dir);
                if (fil != null)
                {
                    foreach (String n in fil)
                    {
                        String ext = Path.GetExtension(n).ToLower();
                        // Matching is a substring search for the lowercased extension in the
                        // lowercased type list, so ".wmv" is found in ".wmv;.mpg". Files without
                        // an extension are skipped.
                        if (ext.Length > 0 && type.ToLower().IndexOf(ext) >= 0)
                        {
                            xml.AppendLine(String.Format("<{0} name=\"{1}\" path=\"{2}\"/>",
                                ftype, Path.GetFileNameWithoutExtension(n), dir + n));
                        }
                    }
                }

                return true;
            }
            catch { }


            return false;
        }

        /// <summary>
        /// Copies one file and overwrites any local file of that name. Any exception returns false.
        /// </summary>
        public static bool rentalix_rapi_GetSingle(String remotepath, String local)
        {
            try
            {
                using (RemoteDeviceManager mgr = new RemoteDeviceManager())
                {
                    using (RemoteDevice dev = mgr.Devices.FirstConnectedDevice)
                    {
                        if (dev == null)
                            return false;

                        RemoteFile.CopyFileFromDevice(dev, remotepath, local, true);
                        return true;
                    }
                }
            }
            catch { }
            return false;
        }

    }
}
