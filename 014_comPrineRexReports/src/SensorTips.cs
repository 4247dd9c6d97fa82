/*
 * Reads, writes and deletes sensor tip files kept under a root folder, in one of two layouts
 * chosen when an instance is built. If the root holds sensortips.xml, the instance works in V2
 * mode and hands path lookups and category lists to SensorTipsV2. Otherwise each category is a
 * subfolder holding one .rtf file per parameter name. A Sensors object built from the sensor list
 * turns a numeric parameter code into the long name used in tip paths.
 */
using com.PrineRex.Shared.SensorTips;
namespace com.PrineRex.Reports
{
    using System;
    using System.IO;    
    using System.Collections;
    using Microsoft.Win32;

    using com.PrineRex.Utilities;
    using com.PrineRex.Shared.Sensors;

    public class SensorTips
    {
        enum SensorTipVersion
        {
            V1, V2
        }
        /// <summary>
        /// Starts as V1, the enum's first value, and only the constructor changes it; _v2tips stays
        /// null unless this is V2.
        /// </summary>
        private SensorTipVersion _sensortipversion;
        private SensorTipsV2 _v2tips;
        
        private Sensors _sensors;

        const string _tipextension = ".rtf";

        public static bool IsV2()
        {
            return File.Exists(RootPath + "sensortips.xml");
        }
        /// <summary>
        /// Starts from the user's Personal (Documents) folder and always ends in a backslash, so a
        /// category or file name can be appended directly: "C:\Tips" becomes "C:\Tips\", and the
        /// category "Pumps" then gives "C:\Tips\Pumps". Each call reads the registry again.
        /// </summary>
        public static string RootPath
        {
            get
            {
                string tipsrootpath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                tipsrootpath += @"\PrineRex\Advanced Report Generator\Sensor Tips\";

                tipsrootpath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:SensorTips", tipsrootpath); //retrieves the path from the registry

                if (!tipsrootpath.EndsWith("\\"))
                {
                    tipsrootpath += "\\";
                }
                return tipsrootpath;
            }
        }
        /// <summary>
        /// _startpath is fixed at construction, whereas IsV2, RootPath and GetCategoryPaths look
        /// the root up again on every call.
        /// </summary>
        private string _startpath = "";
        public SensorTips()
        {
            _startpath = RootPath;
            
            if(IsV2())
            {
                _sensortipversion = SensorTipVersion.V2;
                _v2tips = new SensorTipsV2(_startpath);
            }
            
            // The sensor list is loaded in both modes because GetSensorTip with a numeric code
            // needs it to turn the code into a name.
            SensorsList m = new SensorsList(SensorListPath.GetPath());
            _sensors = new Sensors(m);
        }
        
 
        public string[] GetCategories()
        {
            // returns an array containing the available categories
            try
            {
                if (_sensortipversion == SensorTipVersion.V2)
                {
                    return _v2tips.GetCategories();
                }
                //still here = old (v1)
                string[] dirs = Directory.GetDirectories(_startpath, "*.*"); //directory names are the categories
            
                string[] ret = new string[dirs.Length];

                // Each folder path goes through RemovePath before it is returned; any exception,
                // such as a missing root folder, gives null rather than an empty array.
                for (int i = 0; i < dirs.Length; i++)
                {
                    ret[i] = DirectoryRelated.RemovePath(dirs[i]);
                }

                return ret;
            }
            catch
            {
                return null;
            }
        }

        public static string[] GetCategoryPaths()
        {
            // returns the full path to the categories

            try
            {
                // the contents of the tips folder correspond to categories -- folders relative to the tip path

                string tipsrootpath = RootPath;

                
                // In V2 categories are not folders, so there are no paths to return and the result
                // is null, the same as on failure.
                if(IsV2())
                {
                    return null;
                }
                string[] dirs = Directory.GetDirectories(tipsrootpath, "*.*"); //directory names are the categories
                return dirs;
            }
            catch
            {
                return null;
            }
        }

        public bool AddCategory(string category)
        {
            // adds a new category
            if(_sensortipversion == SensorTipVersion.V2)
            {
                return _v2tips.AddCategory(category);
            }
            // In V1 a category is a folder under the root; adding one whose folder already exists
            // still returns true.
            string newdir = _startpath + category;
            try
            {
                Directory.CreateDirectory(newdir);
                return true;
            }
            catch
            {
                return false;
            }
        }

        public string[] GetParametersForCategory(string category)
        {
            try
            {
                if(_sensortipversion == SensorTipVersion.V2)
                {
                    return _v2tips.GetSensorsForCategory(category);
                }
                // No matching files gives null rather than an empty array, as does a missing
                // category folder. Each file name goes through RemovePath and then RemoveExt.
                string[] allfiles = Directory.GetFiles(_startpath + category, "*" + _tipextension);
                
                if(allfiles == null)
                {
                    return null;
                }

                if(allfiles.Length == 0)
                {
                    return null;
                }

                string[] parameters = new string[allfiles.Length];
                for (int fileloop = 0; fileloop < allfiles.Length; fileloop++)
                {
                    string s = DirectoryRelated.RemovePath(allfiles[fileloop]);
                    s = DirectoryRelated.RemoveExt(s);
                    parameters[fileloop] = s;
                }
                return parameters;
            }
            catch(Exception)
            {
                return null;
            }
        }

        public bool WriteTip(string category, string parameter, string data)
        {
            string newfile = "";
            // For the category "Pumps" and the parameter "pH", V2 writes "<root>Pumps pH.rtf" in
            // the root folder, while V1 writes "<root>Pumps\pH.rtf".
            if(_sensortipversion == SensorTipVersion.V2)
            {
                newfile = _startpath + category + " " + parameter + _tipextension;
            }
            else
            {
                newfile = _startpath + category + "\\" + parameter + _tipextension;
            }
            return WriteTip(newfile, data);
           
        }

        public bool WriteTip(string path, string data)
        {

            
            try
            {
                // The attributes of an existing file are reset to Normal first, so a read-only tip
                // can still be overwritten; any exception gives false.
                if(File.Exists(path))
                {
                    File.SetAttributes(path, System.IO.FileAttributes.Normal);
                }
                return FileRelated.WriteTextFile(path, data, false);
            }
            catch(Exception)
            {
                return false;
            }

        }

        public bool DeleteTip(string category, string parameter)
        {
            try
            {
                string delfile = "";
                if(_sensortipversion == SensorTipVersion.V2)
                {
                    delfile = _v2tips.GetSensorTipPath(category, parameter, -1, "");
                }
                else
                {
                    delfile = _startpath + category + "\\" + parameter + _tipextension;
                }
                // Resetting the attributes first lets a read-only tip be deleted; for a missing
                // file that step throws, so the result is false.
                FileInfo fi = new FileInfo(delfile);
                fi.Attributes = FileAttributes.Normal;
                fi.Delete();
                return true;
            }
            catch
            {
                return false;
            }
        }

        public bool DeleteCategory(string category)
        {
            try
            {
                // V2 deletes root files named by the category, a space and a parameter.
                if(_sensortipversion == SensorTipVersion.V1)
                {
                    Directory.Delete(_startpath + category, true); //recursive, because the category directory could contain subdirectories
                    //we get here only if the preceeding did not throw an exception.
                }
                else
                {
                    // A tip of a longer category that starts with this name and a space stays.
                    string[] ff = _v2tips.GetTipFilesForCategory(category);
                    for (int i = 0; i < ff.Length; i++)
                    {
                        FileInfo uncat = new FileInfo(ff[i]);
                        uncat.Delete();                        
                    }
                }
                // Only a V2 instance has _v2tips, so in V1 the folder delete alone removes the
                // category. In V2 a failing file delete skips this step, and the method returns
                // false.
                if (_v2tips != null)
                {
                    _v2tips.DeleteCategory(category);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the decrypted file text, or null when the file is missing or when reading or
        /// decrypting throws.
        /// </summary>
        public static string ReadOldTip(string filename)
        {
            string ret;

            if (File.Exists(filename))
            {
                try
                {
                    ret = SecureData.DecryptData(FileRelated.ReadTextFromFile(filename), "<TIP_DECRYPTION_KEY>");
                }
                catch
                {
                    ret = null;
                }
                
            }
            else
            {
                return null;
            }

            
            return ret;
        }

        protected static string ReadTip(string filename)
        {
            string ret;
            if (File.Exists(filename))
            {
                try
                {
                    // The test is case-insensitive and matches ".rtf" anywhere in the path, not
                    // only at its end.
                    if(filename.ToLower().Contains(_tipextension))
                    {
                        ret = FileRelated.ReadTextFromFile_OneShot(filename); //to prevent problems with a locked file, makes no statement about ecrypting
                    }
                    else
                    {
                        ret = FileRelated.ReadTextFromFile(filename);
                    }
                }
                catch
                {
                    ret = null;
                }
            }
            else
            {
                return null;
            }
            return ret;
        }

        public string GetSensorTip(string category, int paramcode)
        {
            // The code is first turned into the sensor's long name, which names the tip file.
            string paramlong = _sensors.LookupSensorName(paramcode);
            string t;
            string tt;
            if (_sensortipversion == SensorTipVersion.V2)
            {
                tt = _v2tips.GetSensorTipPath(category, paramlong, paramcode, "");
            }
            else
            {
                tt = _startpath + category + "\\"  + paramlong + _tipextension;
            }
            t = ReadTip(tt);
            
            if (t != null)
            {
                return t;
            }
            //HOTFIX: Do specific lookup because we weren't succesful with the general lookup
            int ind = paramlong.LastIndexOf('-');
            // With the long name "Temperature-Water" and the category "Pumps", the retry reads
            // "<root>Pumps\Temperature.rtf". The retry uses the V1 folder layout in either mode,
            // and a name whose only dash is its first character is not retried.
            if (ind > 0)
            {
                paramlong = paramlong.Substring(0, ind);
                tt = _startpath + category + "\\" + paramlong + _tipextension;
                if(File.Exists(tt))
                {
                    t = ReadTip(tt);
                    return t;
                }
            }
            //if we get here, we're out of luck
            return null;
        }

        public string GetSensorTip(string category, string paramlong)
        {
            string path;
            if(_sensortipversion == SensorTipVersion.V2)
            {
                path = _v2tips.GetSensorTipPath(category, paramlong, -1, "");
            }
            else
            {
                path = _startpath + category + "\\" + paramlong + _tipextension;
            }
            string t = ReadTip(path);
            if (t != null)
            {
                return t;
            }
            //HOTFIX: Do specific lookup because we weren't succesful with the general lookup
            int ind = paramlong.LastIndexOf('-');
            // Same retry as the code-based overload; ReadTip already returns null for a missing
            // file, so no File.Exists check is needed here.
            if (ind > 0)
            {
                paramlong = paramlong.Substring(0, ind);
                path = _startpath + category + "\\" + paramlong + _tipextension;
                t = ReadTip(path);
                return t;
            }
            //if we get here, we're out of luck
            return null;
        }

        public string[] GetAllKnownParameters()
        {

            try
            {
                ArrayList pars = new ArrayList();

                // A null category list makes categories.Length throw, and the catch turns that
                // into a null result.
                string[] categories = GetCategories();


                for (int i = 0; i < categories.Length; i++)
                {

                    string categ = categories[i];

                    string[] ss = GetParametersForCategory(categ);
                    if (ss != null)
                    {
                        for (int z = 0; z < ss.Length; z++)
                        {

                            bool exists = false;

                            // Names that differ only in case are kept once: "pH" in the first
                            // category and "PH" in a later one leave only "pH", the first spelling
                            // seen. Each new name is compared against every name kept so far.
                            for (int q = 0; !exists && (q < pars.Count); q++)
                            {

                                if (ss[z].ToLower().CompareTo(pars[q].ToString().ToLower()) == 0)
                                {

                                    exists = true;

                                }

                            }

                        

                            if (!exists)
                            {

                                pars.Add(ss[z]);

                            }
                        }
                    }

              
                }


                string[] parsarray = new String[pars.Count];
                for (int ins = 0; ins < pars.Count; ins++)
                {
                    parsarray[ins] = pars[ins].ToString();
                }
                return parsarray;
            }
            catch
            {
                return null;
            }
        }

        public static void ShowEditor()
        {
            EditSensorTips editor = new EditSensorTips();
            // ShowDialog blocks until the editor window is closed.
            editor.ShowDialog();
        }
    }
}
