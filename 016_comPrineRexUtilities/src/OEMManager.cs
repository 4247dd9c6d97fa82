/*
 * Loads OEM branding and settings from the first encrypted ".sxm" file in the OEM folder and
 * exposes them through properties. Some values are also pushed out as side effects: the theme path
 * and any listed registry values go to the registry, and the menu permissions go through
 * OEMPopUpMenuControl's static setters. The constructor does the whole load. IsOEM ends up true
 * only if a "versioninfo" entry was read and neither a missing theme file nor an exception cut the
 * load short. The static vendor ID lives in the registry under "OEM", with "0000" meaning none. It
 * gates OEMPopUpMenuControl's permissions, and PermanentRemoveOEM resets it while deleting the OEM
 * files.
 */
using System;
using com.PrineRex.Shared;

using System.Xml;
using System.IO;
using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
    public class OEMManager
    {
        #region getters and setters

        public bool IsOEM
        {
            get { return _isoem; }
        }

        public string AlternateSplashPath
        {
            get 
            {
                WolfPaths wp = new WolfPaths();
                // Rebuilds the full path on each read by appending the stored relative path to the
                // OEM folder; with no "splashlogopath" entry it returns the folder itself.
                return wp.OEMFolder + _alternatesplashpath; 
            }
        }

        public string ContactInfo
        {
            get { return _contactinfo; }
        }

        public string VersionInfo
        {
            get { return _versioninfo; }
        }


        public string OEMApplicationName
        {
            get { return _oemname; }
        }

        public string OEMModesFolder
        {
            get 
            {
                WolfPaths wp = new WolfPaths();
                return wp.OEMFolder + "Modes\\"; 
            }
        }

        public static string OEMVendorID
        {
            get
            {
                WolfRegistry wr_oem = new WolfRegistry("OEM");
                // Returns "0000" when no vendor ID has been written, which HasOEMVendorID treats
                // as having no vendor.
                return (string)wr_oem.GetRegistryItem("OEMVendorID", "0000");
            }
            set
            {
                WolfRegistry wr_oem = new WolfRegistry("OEM");
                wr_oem.WriteRegistryItem("OEMVendorID", value);
            }
        }

        /// <summary>
        /// returns true if vendor code is not 0000
        /// </summary>
        public static bool HasOEMVendorID
        {
            get
            {
                return (OEMManager.OEMVendorID.CompareTo("0000") != 0);
            }
        }

        #endregion
        bool _isoem = false;
        string _alternatesplashpath = "";
        string _contactinfo = "";
        string _versioninfo = "";
        /// <summary>
        /// Default application name, kept when the file has no "oemname" entry.
        /// </summary>
        string _oemname = "GarreLio";

        public OEMManager()
        {
            // scan the OEM folder and see if there is a file with the extension ".sxm"
            // if there is, load it and obtain the path to the theme file.

            try
            {
                WolfPaths wp = new WolfPaths();
                string oempath = wp.OEMFolder;
                if (Directory.Exists(oempath))
                {
                    // Only the first match is loaded when several ".sxm" files exist, in whatever
                    // order Directory.GetFiles returns them.
                    string[] files = Directory.GetFiles(oempath, "*.sxm");
                    if ((files != null) && (files.Length > 0))
                    {
                        XmlDocument x = SecureXML.Decrypt(files[0]);
                        // Each child is dispatched on its lowercased "name" attribute; a child
                        // without one throws, and the outer catch then leaves IsOEM false.
                        foreach (XmlNode node in x.DocumentElement.ChildNodes)
                        {
                            string name = node.Attributes["name"].Value.ToLower();

                            if (name.CompareTo("splashlogopath") == 0)
                            {
                                _alternatesplashpath = node.InnerText;
                            }

                            if (name.CompareTo("versioninfo") == 0)
                            {
                                _versioninfo = node.InnerText;
                                // Only this entry marks the configuration as OEM; a file without
                                // "versioninfo" still applies its other settings but reports IsOEM
                                // false.
                                _isoem = true;
                            }

                            if (name.CompareTo("oemname") == 0)
                            {
                                _oemname = node.InnerText;
                            }

                            if (name.CompareTo("contactinfo") == 0)
                            {
                                _contactinfo = node.InnerText;
                            }

                            if (name.CompareTo("oemtheme") == 0)
                            {
                                string themepath = wp.ThemeFolder +  node.InnerText;

                                WolfRegistry wr = new WolfRegistry("Themes");
                                // The theme path is written to the registry before its file is
                                // checked, so the setting stays in place even when the load is
                                // abandoned below.
                                wr.WriteRegistryItem("livebackground", themepath);

                                // look to see if the theme exists. If it doesn't blow away this configuration
                                
                                if (!File.Exists(themepath))
                                {
                                    // Returning here skips every entry after the theme entry, so
                                    // their settings and registry writes are not applied.
                                    _isoem = false;
                                    return;
                                }
                            }

                            if (name.CompareTo("allowpopupmenu") == 0)
                            {
                                // bool.Parse accepts only "true" or "false", ignoring case; any
                                // other text throws to the outer catch and ends the load with
                                // IsOEM false.
                                OEMPopUpMenuControl.PopUpMenuAllowed = bool.Parse(node.InnerText);
                            }

                            if (name.CompareTo("allowchangeunit") == 0)
                            {
                                OEMPopUpMenuControl.ChangeUnitAllowed = bool.Parse(node.InnerText);
                            }

                            if (name.CompareTo("allowdisableparam") == 0)
                            {
                                OEMPopUpMenuControl.DisableParamsAllowed = bool.Parse(node.InnerText);
                            }

                            if (name.CompareTo("allowsensortips") == 0)
                            {
                                OEMPopUpMenuControl.SensorTipsAllowed = bool.Parse(node.InnerText);
                            }

                            if (name.CompareTo("allowsetalarms") == 0)
                            {
                                OEMPopUpMenuControl.SetAlarmsAllowed = bool.Parse(node.InnerText);
                            }

                            if (name.CompareTo("registryset") == 0)
                            {
                                try
                                {
                                    string path = node.Attributes["key"].Value;
                                    string vartype = node.Attributes["type"].Value.ToLower();
                                    string freq = node.Attributes["freq"].Value.ToLower();
                                    string valuename = node.Attributes["entry"].Value;

                                    string value = node.InnerText;

                                    // A "freq" beginning with "one" writes the value only if the
                                    // entry does not yet exist; any other frequency rewrites it on
                                    // every load.
                                    bool once = false;

                                    // set one means only once, otherwise, set every time.

                                    if (freq.IndexOf("one") == 0)
                                    {
                                        once = true;
                                    }

                                    if ((!once) || (!RegistryRelated.TestForEntry(path, valuename)))
                                    {
                                        if (!RegistryRelated.TestForKey(path))
                                        {
                                            // if the key doesn't exist, create it.
                                            RegistryRelated.CreateKey(path);
                                        }

                                        // Only "string", "double" and "int" are written; any other
                                        // type still creates a missing key but stores no value.
                                        if (vartype.CompareTo("string") == 0)
                                        {
                                            RegistryRelated.WriteRegistryItem(path, valuename, value);
                                        }

                                        if (vartype.CompareTo("double") == 0)
                                        {
                                            double dvalue = Parser.WolfCoreDouble(value);
                                            RegistryRelated.WriteRegistryDouble(path, valuename, dvalue);
                                        }

                                        if (vartype.CompareTo("int") == 0)
                                        {
                                            // Text such as "12.5" fails int.Parse here, and the
                                            // inner catch skips just this entry while the loop
                                            // goes on.
                                            int ivalue = int.Parse(value);
                                            RegistryRelated.WriteRegistryItem(path, valuename, ivalue);
                                        }
                                    }
                                }
                                catch
                                {
                                    // just ignore any errors - we won't write this registry change if there were any problems
                                    // but continue on...
                                }
                            }

                        }

                        // Reached after all entries are handled, so IsOEM keeps the value the
                        // entries gave it.
                        return;
                    }
                }
            }
            catch
            {
            }

            // Reached when the folder or file is missing or an exception escaped the loop, so a
            // partly applied file reports not OEM even if "versioninfo" was already read.
            _isoem = false;

        }





        /// <summary>
        /// Removes all OEM information from the registry and file system.
        /// </summary>
        public static void PermanentRemoveOEM()
        {
            // All steps share one try, so a failure in any of them silently skips every later
            // step. The skipped steps include resetting the vendor ID to "0000", which makes every
            // OEMPopUpMenuControl permission read as allowed again, and the registry flush.
            try
            {
                // destroy the oem folder

                WolfPaths wp = new WolfPaths();

                FileRelated.DestroyAll(wp.OEMFolder, true);

                // destroy the OEM theme folder

                FileRelated.DestroyAll(wp.ThemeFolder + "OEM\\", true);

                // remove the theme setting

                WolfRegistry wr = new WolfRegistry("UI");
                wr.WriteEncryptedRegistryItem("Configuration", "Standard");

                ThemeManager tm = new ThemeManager();
                tm.RemoveTheme();

                // set vendor id to none

                OEMManager.OEMVendorID = "0000";
               
                // flush the registry to disk
                FlushRegistry.FlushUserRegistryKeys();
            }
            catch
            {
            }
        }
    }
}
