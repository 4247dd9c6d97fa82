/*
 * Finds and manages sensor tip documents kept as RTF files in one folder and named "<category>
 * <sensor>.rtf". The category list comes from sensortips.xml plus an optional usertips.xml of
 * user-added categories; AddCategory and DeleteCategory only ever write usertips.xml.
 * GetCategories feeds GetCategoriesForSensor and GetTipFilesForCategory, and GetSensorsForCategory
 * builds on the latter. A sensor name is first normalized by TranslateSensorName and may get a
 * two-letter suffix from AlternativeName, and FixTipPath also accepts a file whose spaces are
 * hyphens. Most methods catch every exception and report failure as null, false or a fallback
 * value instead of throwing.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using com.PrineRex.Utilities;
using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Shared.SensorTips
{
    public class SensorTipsV2
    {
        /// <summary>
        /// Folder holding the index XML files and the tip files. File names are appended to it with
        /// no separator in between, so it must end with one, for example "...\Sensor Tips\".
        /// </summary>
        private string _tipspath = "";
        /// <summary>
        /// Every tip file lookup and the directory search use this extension. GetSensorsForCategory
        /// drops the last four characters of each name, which only works while the extension stays
        /// four characters long.
        /// </summary>
        private string _tipextension = ".rtf";

        /// <summary>
        /// Sensor Tips 2.7 upgrade forced cleanup of 2.6 files???
        /// </summary>
        private const bool _CleanUpV1 = true;

        /// <summary>
        /// Stores the folder, then passes every subdirectory of it to FileRelated.DestroyAll. Any
        /// failure, such as a missing folder, is swallowed, so the object is still created with the
        /// path stored.
        /// </summary>
        public SensorTipsV2(string tipspath)
        {
            _tipspath = tipspath;

            // not sure if this is really necessary now -> in 2.7, should be cleaning up 2.6 stuff
            try
            {
                string[] subdirs = Directory.GetDirectories(_tipspath);
                if ((subdirs != null) && (subdirs.Length > 0))
                    foreach (string subdir in subdirs)
                        com.PrineRex.Utilities.FileRelated.DestroyAll(subdir);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Reloads sensortips.xml and reads the version attribute of its root element on every
        /// read. A missing file, bad XML or a missing attribute (Attributes["version"] is then
        /// null) all lead to the fallback text.
        /// </summary>
        public string Version
        {
            get
            {
                try
                {
                    XmlDocument sensortipsindex = new XmlDocument();
                    sensortipsindex.Load(_tipspath + "sensortips.xml");

                    return sensortipsindex.DocumentElement.Attributes["version"].Value;
                }
                catch
                {
                }
                return "2.X";
            }
        }

        /// <summary>
        /// Collects the text of every child of the root of sensortips.xml, then adds the children
        /// of usertips.xml when that file exists, so built-in categories always come first.
        /// Duplicates are kept and order follows the files. If sensortips.xml cannot be loaded, or
        /// anything else throws, the result is null rather than an empty array.
        /// </summary>
        public string[] GetCategories()
        {
            try
            {
                ArrayList cats = new ArrayList();
                XmlDocument sensortipsindex = new XmlDocument();
                sensortipsindex.Load(_tipspath + "sensortips.xml");

                foreach (XmlNode category in sensortipsindex.DocumentElement.ChildNodes)
                {
                    if (category.InnerText != null)
                        cats.Add(category.InnerText.Trim());
                }
                // check for user tips
                string usertipsindexpath = _tipspath + "usertips.xml";
                if (File.Exists(usertipsindexpath))
                {
                    XmlDocument usertipsindex = new XmlDocument();
                    usertipsindex.Load(usertipsindexpath);

                    foreach (XmlNode category in usertipsindex.DocumentElement.ChildNodes)
                    {
                        if (category.InnerText != null)
                            cats.Add(category.InnerText.Trim());
                    }

                }
                return StringRelated.ArrayListToStringArray(cats);
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Appends one Category element holding s to usertips.xml, and creates the file with a
        /// Categories root when it does not exist yet. No check for an existing entry is made, so
        /// adding the same name twice gives two entries in GetCategories. Returns false on any
        /// failure.
        /// </summary>
        public bool AddCategory(string s)
        {
            try
            {
                // load user tips index, if already present, otherwise create index
                string usertipsindexpath = _tipspath + "usertips.xml";
                XmlDocument usertipsindex = new XmlDocument();
                XmlElement rootnode;

                if (File.Exists(usertipsindexpath))
                {
                    usertipsindex.Load(usertipsindexpath);
                    rootnode = usertipsindex.DocumentElement;
                }
                else
                {
                    rootnode = usertipsindex.CreateElement("Categories");
                    usertipsindex.AppendChild(rootnode);
                }

                // add a category
                XmlElement newnode = usertipsindex.CreateElement("Category");

                newnode.InnerText = s;

                rootnode.AppendChild(newnode);

                // save the file
                FileInfo fi = new FileInfo(usertipsindexpath);
                // Clears attributes such as read-only on an existing file so that Save can
                // overwrite it.
                if (fi.Exists)
                    fi.Attributes = FileAttributes.Normal;

                usertipsindex.Save(usertipsindexpath);

                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Removes every category in usertips.xml whose trimmed text equals s, ignoring case; s is
        /// lowercased but not trimmed. Categories in sensortips.xml are never touched. A missing
        /// user index counts as success, and any exception returns false.
        /// </summary>
        public bool DeleteCategory(string s)
        {
            try
            {
                // load user tips index, if already present
                string usertipsindexpath = _tipspath + "usertips.xml";

                if (!File.Exists(usertipsindexpath))
                    return true;  // no problem, nothing to delete

                XmlDocument usertipsindex = new XmlDocument();
                usertipsindex.Load(_tipspath + "usertips.xml");

                // remove matching categories
                ArrayList toremove = new ArrayList();
                // Matches are collected first and removed in a second loop, because removing
                // children while enumerating ChildNodes would change the collection being walked.
                foreach (XmlNode category in usertipsindex.DocumentElement.ChildNodes)
                {
                    if ((category.InnerText != null) && (category.InnerText.ToLower().Trim().CompareTo(s.ToLower()) == 0))
                    {
                        toremove.Add(category);
                    }
                }
                foreach (XmlNode category in toremove)
                    usertipsindex.DocumentElement.RemoveChild(category);

                // save the file
                usertipsindex.Save(usertipsindexpath);
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Maps many sensor labels onto one shared tip name using prefix or substring tests. Each
        /// matching test overwrites the result, so later tests win. Tests on translatedName see
        /// earlier replacements, while tests on ll always see the original lowercased text.
        /// Example: "PM 2.5µm" matches "PM " and ".5µm" and becomes "Particulate Matter"; "Baro-DS"
        /// becomes "Barometric Pressure" and loses its suffix. Unmatched names come back trimmed,
        /// and a null input comes back as null.
        /// </summary>
        public string TranslateSensorName(string paramlong)
        {
            try
            {
                string translatedName = paramlong.Trim();
                string ll = translatedName.ToLower();
                
                if (translatedName.IndexOf("ΔT") == 0)
                    translatedName = "Temperature";
                
                if (ll.IndexOf("temp") == 0)
                    translatedName = "Temperature";
                
                if (translatedName.IndexOf("ΔP") == 0)
                    translatedName = "Differential Pressure";
                
                if (ll.IndexOf("deltap") == 0)
                    translatedName = "Differential Pressure";
                
                if (ll.IndexOf("baro") == 0)
                    translatedName = "Barometric Pressure";
                
                if (ll.IndexOf("particulate") >= 0)
                    translatedName = "Particulate Matter";
                
                if (translatedName.IndexOf("PM ") == 0)
                    translatedName = "Particulate Matter";
                
                if (translatedName.IndexOf("TPM") == 0)
                    translatedName = "Particulate Matter";
                
                // The µm tests find a size anywhere in the name, such as "1.0µm" or "0.3µm", while
                // "particles" must be at the start.
                if ((ll.IndexOf(".0µm") >= 0) ||
                    (ll.IndexOf(".5µm") >= 0) ||
                    (ll.IndexOf(".7µm") >= 0) ||
                    (ll.IndexOf(".3µm") >= 0) ||
                     (ll.IndexOf("particles") == 0))
                    translatedName = "Particulate Matter";
                
                return translatedName;
            }
            catch { }
            return paramlong;
        }

        /// <summary>
        /// Replaces a suffix code of the kind AlternativeName appends with its long form, ignoring
        /// case, so "CO2-DS" gives "CO2-DirectSense". A code at position 0 is left alone because
        /// index must be above zero. Each test starts again from param rather than from the
        /// previous result, so when several codes occur only the last one matched in this order
        /// shows. A null param comes back as null from the catch.
        /// </summary>
        public static string ExpandAlternateName(string param)
        {
            string expandedname = param;
            try
            {
                int index = param.ToLower().IndexOf("-ds");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-DirectSense");

                index = param.ToLower().IndexOf("-as");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-AS201/2");

                index = param.ToLower().IndexOf("-cl");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-Classical Line");

                index = param.ToLower().IndexOf("-av");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-Internal");

                index = param.ToLower().IndexOf("-rh");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-RH-AS2");

                index = param.ToLower().IndexOf("-lh");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-GW3016");

                index = param.ToLower().IndexOf("-th");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-Thermo");

                index = param.ToLower().IndexOf("-sh");
                if (index > 0)
                    expandedname = param.Remove(index, 3).Insert(index, "-FM801");
            }
            catch
            {
                expandedname = param;
            }
            return expandedname;
        }
        /// <summary>
        /// Chooses a suffix code from the probe name's prefix and appends it to paramlong. Every
        /// matching test overwrites the code, so the last match wins, and with no match paramlong
        /// comes back unchanged. Only the first three tests ignore case, and nothing is caught, so
        /// probename must not be null. Example: ("CO2", "IQ-610") gives "CO2-DS"; ("RH", "AS-RH2")
        /// gives "RH-RH", since "AS-RH2" does not start with "AS2".
        /// </summary>
        public string AlternativeName(string paramlong, string probename)
        {
            string paramlongappend = "";
            if (probename.ToUpper().StartsWith("DIRECTSENSE")) paramlongappend = "-DS";
            if (probename.ToUpper().StartsWith("CLASSICAL")) paramlongappend = "-CL";

            if (probename.ToUpper().StartsWith("THERMO")) paramlongappend = "-TH";

            // direct sense tips
            if (probename.StartsWith("IQ")) paramlongappend = "-DS";
            if (probename.StartsWith("TG")) paramlongappend = "-DS";
            if (probename.StartsWith("EC")) paramlongappend = "-DS";
            if (probename.StartsWith("CD")) paramlongappend = "-DS";
            if (probename.StartsWith("RH")) paramlongappend = "-DS";

            if (probename.StartsWith("CO")) paramlongappend = "-DS";
            
            // looking for these sensor names only [alt names have an -xx appended to them 
            if (probename.StartsWith("AS2")) paramlongappend = "-AS";
            if (probename.StartsWith("AS-RH2")) paramlongappend = "-RH";
            if (probename.StartsWith("FM-")) paramlongappend = "-SH";

            if (probename.StartsWith("GW3")) paramlongappend = "-LH";
            if (probename.StartsWith("pDR")) paramlongappend = "-TH";

            if (probename.StartsWith("Internal")) paramlongappend = "-AV";
            if (probename.StartsWith("INTERNAL")) paramlongappend = "-AV";
            if (probename.StartsWith("LDP")) paramlongappend = "-AV";

            return paramlong + paramlongappend;
        }

        /// <summary>
        /// Lists the categories that have a tip file for this sensor. For each category it tries
        /// the translated name first and the suffixed name second, each also in FixTipPath's
        /// hyphenated form. The disclaimer entry is added only when something was found, so an
        /// empty array means no tips. Returns null when GetCategories fails, because indexing its
        /// null result throws into the catch.
        /// </summary>
        public string[] GetCategoriesForSensor(string paramlong, int sensorcode, string probename)
        {
            try
            {
                if (paramlong == null)
                    paramlong = "*";
   
                paramlong = TranslateSensorName(paramlong);

                ArrayList list = new ArrayList();
                string[] categories = GetCategories();
                for (int index = 0; index < categories.Length; index++)
                {
                    string category = categories[index];


                    // Example: with folder "C:\Tips\", category "Care" and name "CO2", this checks
                    // "C:\Tips\Care CO2.rtf", and FixTipPath then also tries
                    // "C:\Tips\Care-CO2.rtf".
                    string fullname = _tipspath + category + " " + paramlong + _tipextension;
                    if (FixTipPath(fullname) != null)
                    {
                        list.Add(category);
                    }
                    else
                    {
                        fullname = _tipspath + category + " " + AlternativeName(paramlong, probename) + _tipextension;
                        if (FixTipPath(fullname) != null)
                            list.Add(category);
                    }
                }
                if (paramlong.ToLower().StartsWith("tvoc"))
                    list.Add("TVOC Compounds");
                if (list.Count > 0)
                    list.Add("Disclaimer and Copyright Info");
                return com.PrineRex.Utilities.StringRelated.ArrayListToStringArray(list);

            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// The tip files named by the category, a space and a sensor, leaving out those of a longer
        /// category that starts with this name and a space.
        /// </summary>
        public string[] GetTipFilesForCategory(string category)
        {
            string[] cats = GetCategories();
            ArrayList files = new ArrayList();
            // The pattern needs a space after the category, so hyphenated files that FixTipPath
            // accepts are not listed here. Results are full paths. A missing folder throws out of
            // this method, since it catches nothing.
            foreach (string name in Directory.GetFiles(_tipspath, category + " *" + _tipextension))
            {
                bool longer = false;
                if (cats != null)
                    foreach (string c in cats)
                        if (c.Length > category.Length && Path.GetFileName(name).StartsWith(c + " ", StringComparison.OrdinalIgnoreCase))
                            longer = true;
                if (!longer)
                    files.Add(name);
            }
            return (string[])files.ToArray(typeof(string));
        }

        /// <summary>
        /// Strips the category prefix and the four-character extension, so "Care CO2.rtf" gives
        /// "CO2". The tips of a longer category that starts with this name and a space are left out.
        /// </summary>
        public string[] GetSensorsForCategory(string category)
        {
            // Any exception, including a missing folder reported by GetTipFilesForCategory,
            // returns null.
            try
            {
                category = category.Trim();

                string[] s = GetTipFilesForCategory(category);

                if (s == null)
                    return null;

                // s is an array of filenames, each of the form "<category> <sensorname>.rtf", NO "SENSOR_TIPS" BEGINNING
                ArrayList al = new ArrayList();

                int categorylength = category.Length;
                foreach (string name in s)
                {
                    // name is a full path, so the cut starts at the first case-insensitive
                    // occurrence of the category in it. For example, "C:\Tips\Care CO2.rtf" with
                    // category "Care" leaves " CO2.rtf", which is trimmed to "CO2.rtf" and then
                    // cut to "CO2".
                    int start = name.ToLower().IndexOf(category.ToLower());
                    string tiplong = name.Substring(start + categorylength).Trim();
                    tiplong = tiplong.Substring(0, tiplong.Length - 4);    // .rtf
                    al.Add(tiplong);
                }

                return StringRelated.ArrayListToStringArray(al);
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Checks only the exact name, with no hyphen form, unlike FixTipPath. Any error counts as
        /// absent.
        /// </summary>
        public bool TipExists(string name)
        {
            bool bret = false;
            try
            {
                bret = System.IO.File.Exists(name);
            }
            catch
            {
            }
            return bret;
        }

        /// <summary>
        /// Returns the path itself when the file exists. Otherwise it tries the same path with
        /// every space in the file name, but not in the folder, turned into a hyphen, and returns
        /// null if that is missing too. The hyphenated form is joined with a backslash.
        /// </summary>
        public string FixTipPath(string path)
        {
            try
            {
                if (System.IO.File.Exists(path))
                    return path;

                string dirname = System.IO.Path.GetDirectoryName(path);                
                string filename = System.IO.Path.GetFileName(path);
                string newpath = dirname + "\\" + filename.Replace(' ', '-');
                if (System.IO.File.Exists(newpath))
                    return newpath;
                // else fall through and return null;

            }
            catch
            {
            }
            return null;
        }
        /// <summary>
        /// Tries candidate names in a fixed order and returns the first file found, or null. The
        /// order is: the translated name with its probe suffix, then without it; the name looked up
        /// for sensorcode, with and then without the suffix; that name cut at its last hyphen; and
        /// finally the name of that shortened name's alias. Only the first two steps accept
        /// hyphenated files. The suffixed name is tried first here, which is the reverse of
        /// GetCategoriesForSensor.
        /// </summary>
        public string GetSensorTipPath(string category, string paramlong, int sensorcode, string probename)
        {
            paramlong = TranslateSensorName(paramlong);
            string retpath = _tipspath + category + " " + AlternativeName(paramlong, probename) + _tipextension;
            retpath = FixTipPath(retpath);
            if (retpath != null)
                return retpath;
            retpath = _tipspath + category + " " + paramlong + _tipextension;
            retpath = FixTipPath(retpath);
            if (retpath != null)
                return retpath;

            Sensors.Sensors s = new Sensors.Sensors();

            // From here on the name comes from the sensorcode lookup and is not passed through
            // TranslateSensorName.
            paramlong = s.LookupSensorName(sensorcode);
            retpath = _tipspath + category + " " + AlternativeName(paramlong,probename) + _tipextension;
            if (TipExists(retpath))
                return retpath;
            retpath = _tipspath + category + " " + paramlong + _tipextension;
            if (TipExists(retpath))
                return retpath;
            // extreme last ditch, try with some alternatives.
            int lastindex = paramlong.LastIndexOf('-');
            // Example: "CO2-AS" is cut to "CO2". A hyphen at position 0 is not cut.
            if (lastindex > 0)
            {
                paramlong = paramlong.Substring(0, lastindex);         // cut off -xx part
                retpath = _tipspath + category + " " + paramlong + _tipextension;
                if (TipExists(retpath))
                    return retpath;

                int alias = s.LookupSensorAlias(paramlong);
                // Only a non-negative alias is looked up again.
                if (alias >= 0)
                {
                    paramlong = s.LookupSensorName(alias);
                    retpath = _tipspath + category + " " + paramlong + _tipextension;
                    if (TipExists(retpath))
                        return retpath;
                }
            }
            return null;
        }

        //////////////////////////////////////////////////////////////////////////////////////////////

        public static string Disclaimer
        {
            // The property is static, so it needs no instance or tips folder. The text is fixed in
            // code rather than read from a file.
            get
            {
                return "'Sensor Tip' information, as well as information included in the 'TVOC Compounds' listing "
                    + "(common sources, alternate names, etc.), is included with GarreLio software for information purposes only. It is the sole "
                    + "responsibility of the end-user to assure that these tips are relevant for their application and that they "
                    + "include accurate, up-to-date information. Government and Industry Guidelines, Sensor Specifications, Calibration and "
                    + "Care recommendations, etc.  are always evolving, and are subject to change without notice. It is the sole "
                    + "responsibility of the end-user to stay abreast of such changes. PrineRex allows distributors and end-users to edit/append "
                    + "Sensor Tips and PrineRex takes no responsibility for any errors introduced by this editing process, nor any responsibility "
                    + "for errors in the original text supplied by PrineRex.\r\n\r\nThe Sensor Tips are copyrighted by PrineRex Sensing Solutions LLC. PrineRex grants "
                    + "limited rights to customers, who own legal copies of GarreLio® AS/PPC/LAP application software to utilize these tips in the reporting "
                    + "that they produce with data collected with PrineRex meters, as long as this information is not intended for use to promote or sell "
                    + "competitive or other brand equipment. Any other use of the Sensor Tips must be approved in writing by PrineRex."
                    + "\r\n\r\nCopyright 2009-2022 PrineRex Sensing Solutions, LLC, Anytown USA";

            }
        }
    }
}
