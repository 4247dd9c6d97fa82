/*
 * Supplies sensor tip HTML, tip category names, a disclaimer and a version string. It fetches them
 * from SensorTipsCloud when a connectivity check passes, and otherwise falls back to fixed text or
 * to local HTML files named through DirectoryRelated.MakeTempFile with the SENSORTIPS folder name.
 * Online state lives in public static fields shared by every caller: IsOnline caches its probe
 * result for one minute, and SetOffline marks the state offline unless IgnoreOnLineOffLine has
 * suppressed it. ShouldPreLoadAllTips decides, from registry values and a user prompt, whether
 * DoPreLoadAllTips should run. That routine fetches every category for every distinct sensor name
 * and stores each tip under a file name GetSensorTipHTML reads when offline.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.NetworkInformation;
using com.PrineRex.Shared.Sensors;
using System.Windows.Forms;
using com.PrineRex.SensorTipsWeb;
using System.Collections;

namespace com.PrineRex.Utilities
{
    public class SensorTipsManager
    {
        /// <summary>
        /// Starts one hour in the past so the first IsOnline call falls outside the one-minute
        /// cache window and performs a real check.
        /// </summary>
        public static DateTime _lastPINGcheck = DateTime.Now - new TimeSpan(1, 0, 0);
        /// <summary>
        /// Last connectivity result, returned by IsOnline while the cache window is open; the
        /// initial timestamp means this starting value of true is not returned before a real check
        /// has been made.
        /// </summary>
        public static bool _lastPINGresult = true;
        /// <summary>
        /// When true, SetOffline does nothing; DoPreLoadAllTips sets it for the whole download so
        /// an empty tip cannot flip the shared state to offline midway.
        /// </summary>
        private static bool _ignoreonlineoffline = false;

        /// <summary>
        /// Folder name passed to DirectoryRelated.MakeTempFile both when reading offline tips and
        /// when storing downloaded ones, so the two sides must agree on it.
        /// </summary>
        public const string TempFolderName = "SENSORTIPS";

        public SensorTipsManager()
        {

        }

        //
        //DO NOT INSERT PREPAREBEFORESENDTOPROBE PCREPORPAGE CODE IN THIS ROUTINE OR IN THIS FILE!   
        //
        public static string CloudDisclaimer
        {
            // Returns the cloud text only when online and the cloud answers with a non-null tip;
            // offline, a null answer or any exception all give null, so callers must handle null.
            get
            {
                try
                {
                    if (SensorTipsManager.IsOnline())
                    {
                        //category 11 is the disclaimer
                        string tipdisclaimer = SensorTipsCloud.GetTip(11, 0, 0);
                        if (tipdisclaimer != null)
                            return tipdisclaimer;
                    }
                }
                catch
                {
                }
                return null;
            }
        }
        public static string TextDisclaimer
        {
            get
            {
                string year = System.DateTime.Now.Year.ToString();
                return 
                    "'Sensor Tip' information, as well as information included in the " +
                    "'TVOC Compounds' listing (common sources, alternate names, etc.), is included with GarreLio software " +
                    "for information purposes only. It is the sole responsibility of the end-user to assure that these tips are relevant for their application " +
                    "and that they include accurate, up-to-date information. Government and Industry Guidelines, Sensor Specifications, Calibration and Care " +
                    "recommendations, etc.  are always evolving, and are subject to change without notice. It is the sole responsibility of the end-user " +
                    "to stay abreast of such changes. PrineRex allows distributors and end-users to edit/append Sensor Tips and PrineRex takes no responsibility " +
                    "for any errors introduced by this editing process, nor any responsibility for errors in the original text supplied by " +
                    "PrineRex.\r\n\r\n" + 
                    "The Sensor Tips are copyrighted by PrineRex Sensing Solutions LLC. PrineRex grants limited rights to customers, who own legal copies " +
                    "of GarreLio® AS/PPC/LAP application software to utilize these tips in the reporting that they produce with data collected with PrineRex meters, as long " +
                    "as this information is not intended for use to promote or sell competitive or other brand equipment. Any other use of the Sensor " +
                    "Tips must be approved in writing by PrineRex.\r\n\r\n" +       
                    "Copyright 2009-" + year + " PrineRex Sensing Solutions, LLC, Anytown USA";
            }
        }

        public static string GetVersion()
        {
            try
            {
                // A cached offline state returns the literal "Offline" without calling the cloud;
                // a null answer or an exception yields "unknown" instead.
                if (SensorTipsManager.IsOnline() == false)
                    return "Offline";

                //tipid of -1 is version checking!
                string result = SensorTipsCloud.GetTip(-1, -1, -1);
                if (result != null)
                    return result;
            }
            catch
            {
            }

            return "unknown";
        }

        #region Checking for an Internet connection

        public static bool HasInternetAccess()
        {
            try
            {
                // With no network adapter available, the name lookup is skipped entirely.
                if (NetworkInterface.GetIsNetworkAvailable() == false)
                    return false;//no network adapters

                // Connectivity is judged only by whether a fixed public host name resolves through
                // DNS; any exception, socket-related or not, is reported as no access.
                Dns.GetHostEntry("www.google.com");//sometimes SocketException is thrown
                return true;
            }
            catch (System.Net.Sockets.SocketException)//no internet connectivity
            {
                return false;
            }
            catch (Exception )
            {
                return false;
            }
        }

        public static Boolean IsOnline()
        {
            // A result is reused for one minute: a check made at time t answers every call until t
            // plus one minute from _lastPINGresult without touching the network.
            TimeSpan since = DateTime.Now - _lastPINGcheck;
            if (since.TotalMinutes < 1.0)
            {
                return _lastPINGresult;//cache the results for some time
            }

            Boolean retval = false;
            try
            {
                // Both outcomes refresh the timestamp, so a failed probe is also cached for a
                // minute instead of being retried on every call.
                if (SensorTipsManager.HasInternetAccess())
                {
                    _lastPINGresult = true;
                    _lastPINGcheck = DateTime.Now;
                    return true;
                }
            }
            catch (Exception )
            { }

            _lastPINGresult = retval;
            _lastPINGcheck = DateTime.Now;
            return retval;
        }

        public static void IgnoreOnLineOffLine(bool ig)
        {
            _ignoreonlineoffline = ig;
        }

        public static void SetOffline()
        {
            if (_ignoreonlineoffline)
                return;

            // Records offline but stamps the check time as DateTime.MinValue, which puts the next
            // IsOnline call far outside the cache window, so that call probes again at once
            // instead of returning this flag.
            _lastPINGresult = false;
            _lastPINGcheck = DateTime.MinValue;
        }

        #endregion

        /// <summary>
        /// Online, returns the cloud's category names in the cloud's order, and a null list calls
        /// SetOffline and returns null. Offline, returns the ten built-in names for IDs 1 to 9 and
        /// 11. Any exception returns null.
        /// </summary>
        public string[] GetCategories()
        {
            try
            {
                if (IsOnline())
                {
                    List<jCategory> cats = SensorTipsCloud.GetCategories();
                    if (cats != null)
                    {
                        int count = cats.Count;
                        string[] retval = new string[count];
                        int c = 0;
                        foreach (jCategory cat in cats)
                        {
                            // The index guard keeps writes inside the array sized from Count; for
                            // an unchanged list every element is copied exactly once.
                            if (c < count)
                                retval[c] = cat.CategoryName;
                            c++;
                        }
                        return retval;
                    }
                    else
                    {
                        SetOffline();
                    }
                }
                else
                {
                    //offline mode
                    List<jCategory> cats = new List<jCategory>();
                    jCategory cat = new jCategory();
                    cat.CategoryID = 1;
                    cat.CategoryName = "Sensor Basics for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 2;
                    cat.CategoryName = "Calibration and Care Information for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 3;
                    cat.CategoryName = "Government and Industry Guidelines for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 4;
                    cat.CategoryName = "International Exposure Limits for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 5;
                    cat.CategoryName = "Health Effects Associated with";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 6;
                    cat.CategoryName = "Sensor Specifications for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 7;
                    cat.CategoryName = "Typical Background Levels for";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 8;
                    cat.CategoryName = "Typical Sources of";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 9;
                    cat.CategoryName = "Why Measure";
                    cats.Add(cat);
                    cat = new jCategory();
                    cat.CategoryID = 11;
                    cat.CategoryName = "Disclaimer";
                    cats.Add(cat);

                    int count = cats.Count;
                    string[] retval = new string[count];
                    int c = 0;
                    foreach (jCategory caa in cats)
                    {
                        if (c < count)
                            retval[c] = caa.CategoryName;
                        c++;
                    }
                    return retval;
                }
                return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Returns a list of category names that are defined in the Sensor Tips web cloud for a specific sensor and probe.  When
        /// offline the fixed list of categories is returned.  
        /// </summary>
        /// <param name="paramlong"></param>
        /// <param name="sensorcode"></param>
        /// <param name="probename"></param>
        /// <returns></returns>
        public string[] GetCategoriesForSensor(string paramlong,int sensorcode, string probename)
        {
            try
            {
                if (IsOnline())
                {
                    // The sensor code comes from looking up paramlong and the probe name is mapped
                    // to a probe family; the cloud then returns the categories for that sensor and
                    // probe family pair.
                    int sensor = new Sensors().LookupSensorCode(paramlong);
                    int probeinfo = SensorTipsCloud.GetProbeFamily(probename);
                    List<jCategory> cats = SensorTipsCloud.GetCategoriesForTip(sensor, probeinfo);
                    if (cats != null)
                    {
                        int count = cats.Count;
                        string[] retval = new string[count];
                        int c = 0;
                        foreach (jCategory cat in cats)
                        {
                            if (c < count)
                                retval[c] = cat.CategoryName;
                            c++;
                        }
                        return retval;
                    }
                    else
                    {
                        // A null category list is treated as lost connectivity; the method then
                        // falls through and returns null rather than the offline list.
                        SetOffline();
                    }
                }
                else
                {
                    // Offline, the result is the same list GetCategories gives, with no filtering
                    // by sensor or probe.
                    return GetCategories();
                }
            }
            catch
            {
            }
            return null;
        }

        ///<summary>
        ///Gets a tip by category of certain sensor for a certain probe.  Naming convention of offline content is
        ///[category] [sensor] for normal type tips(sensors that are applicable for all probes)
        ///And for probe type applicable tips [category] [sensor] -[probe family name].html is the naming convention
        ///If the probe type postfix is applicable ALWAYS search for that file name first, then try the one without it.
        /// </summary>
        /// <param name="category"></param>
        /// <param name="paramlong"></param>
        /// <param name="senscode"></param>
        /// <param name="probename"></param>
        /// <returns></returns>
        public string GetSensorTipHTML(string category, string paramlong, int senscode, string probename)
        {
            try
            {
                string tip = "";
                // Both codes are resolved before the online check because the offline branch also
                // needs the probe family to build its file name.
                int categorycode = SensorTipsCloud.GetCategoryCode(category);
                int probefamily = SensorTipsCloud.GetProbeFamily(probename);

                if (IsOnline())
                {
                    int sensorcode = new Sensors().LookupSensorCode(paramlong);
                    tip = SensorTipsCloud.GetTip(categorycode, sensorcode, probefamily);
                    // For a probe-specific family, an empty answer is retried with the generic
                    // family, so probe content wins but generic content still fills the gap.
                    if ((int)SensorTipsCloud.ProbeType.Generic != probefamily)
                    {
                        //if has specific content for a probe and didn't get anything look for 
                        //content for general probe or any general content if no specific content for a probe
                        if ((tip == null) || (tip.Length == 0))
                        {
                            tip = SensorTipsCloud.GetTip(categorycode, sensorcode, (int)SensorTipsCloud.ProbeType.Generic);
                        }
                    }
                    // Turning null into an empty string lets the single length test below send
                    // both cases to the offline files.
                    if (tip == null)
                        tip = "";
                }

                // An empty result reached while online also calls SetOffline, so a category with
                // no cloud content is handled like lost connectivity and read from disk.
                if ((tip == null) || (tip.Length == 0))
                {
                    SetOffline();
                    string probetip = "";
                    if ((int)SensorTipsCloud.ProbeType.Generic != probefamily)
                    {
                        // Example: category "Why Measure", parameter "CO2" and a non-generic
                        // family whose postfix is P give "Why Measure CO2-P.html" first, and "Why
                        // Measure CO2.html" only if that yields nothing.
                        probetip = "-" + SensorTipsCloud.GetProbeFamilyPostFix(probefamily);
                    }

                    //try to load an offline version of these Sensor Tips
                    string fn = DirectoryRelated.MakeTempFile(category + " " + paramlong + probetip + ".html", TempFolderName, false);
                    if (new FileInfo(fn).Exists)
                    {
                        tip = FileRelated.ReadTextFromFile(fn);
                    }
                    if ((tip == null) || (tip.Length == 0))
                    {
                        //could not find a specific content tip!
                        string fn2 = DirectoryRelated.MakeTempFile(category + " " + paramlong + ".html", TempFolderName, false);
                        if (new FileInfo(fn2).Exists)
                        {
                            tip = FileRelated.ReadTextFromFile(fn2);
                        }
                    }
                }

                // Returns an empty string when neither the cloud nor the files had content, and
                // null only when an exception was thrown.
                return tip;
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Changes pt sizes of HTMLs to be bigger!
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string MakeHTMLFontBigger(string input)
        {
            // input is either HTML text or the path of an HTML file: text containing "<HTML" in
            // any case is used as is, an existing file is read, and anything else is treated as
            // text.
            if (input == null)
                return null;

            string retval = input;
            try
            {
                if ( input.ToUpper().Contains("<HTML"))
                {
                    retval = input;
                }
                else
                    if (new FileInfo(input).Exists)
                    {
                        retval = FileRelated.ReadTextFromFile(input);
                    }
                    else
                    {
                        retval = input;
                    }

                // Sizes are raised from largest to smallest so none is raised twice: 14pt becomes
                // 16pt only after 16pt has already become 18pt, so it stays 16pt. Matches are
                // exact and case-sensitive, so "font-size: 12pt" with a space is left alone.
                retval = retval.Replace("font-size:16pt", "font-size:18pt");
                retval = retval.Replace("font-size:15pt", "font-size:17pt");
                retval = retval.Replace("font-size:14pt", "font-size:16pt");
                retval = retval.Replace("font-size:13pt", "font-size:15pt");
                retval = retval.Replace("font-size:12pt", "font-size:14pt");
                retval = retval.Replace("font-size:11pt", "font-size:13pt");
                retval = retval.Replace("font-size:10pt", "font-size:12pt");
                retval = retval.Replace("font-size:8pt", "font-size:11pt");
                retval = retval.Replace("font-size:6.67pt", "font-size:8pt");
                retval = retval.Replace("font-size:6pt", "font-size:8pt");
            }
            catch
            {
            }
            // After any exception, this is whatever retval held at that point, which may be the
            // unchanged input.
            return retval;
        }

        //*************************//
        //Tools for downloading all 
        //of the Sensor Tips offline
        //*************************//
        /// <summary>
        /// Asks the user whether the Sensor Tips should be downloaded for offline viewing.
        /// </summary>
        /// <returns></returns>
        public static bool ShouldPreLoadAllTips()
        {
            WolfRegistry r = new WolfRegistry("UI");
            // This registry flag turns off cloud tips entirely, so no prompt is shown.
            if (r.GetRegistryBool("SkipCloudSensorTips", false) == true)
            {
                //PC client, and skipping cloud Sensor Tips has been requested!
                return false;
            }

            if (IsOnline() == false)
                return false;//not online, no loading is even possible

            Boolean shouldpreload = false;
            DateTime lastload = r.ReadRegistryDate("LastTipsLoad",DateTime.MinValue);
            // A missing date (the DateTime.MinValue default) or a load more than 300 days old
            // triggers the prompt; a load 301 days ago prompts, one 299 days ago does not.
            if (lastload == DateTime.MinValue)
                shouldpreload = true;
            else
            {
                //more than 300 days ask if he wants to reload!
                if ((DateTime.Now - lastload).TotalDays > 300.0)
                    shouldpreload = true;
            }
           
            if (shouldpreload)
            {
                // The second button is the default, so pressing Enter answers No.
                DialogResult dr = MessageBox.Show("Would you like to download updated Sensor Tips to allow for offline viewing?", "Sensor Tips", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                // Only Yes returns true. No stamps the current time as the last load, which puts
                // off the next prompt by 300 days; Cancel leaves the date alone, so the prompt
                // comes back on the next call.
                if (dr != DialogResult.Yes)
                {
                    shouldpreload = false;
                }
                if (dr == DialogResult.No)
                {
                    //have the user try this again sometime in the future.
                    r.WriteRegistryDate("LastTipsLoad", System.DateTime.Now);
                }
            }
            return shouldpreload;
        }

        /// <summary>
        /// Downloads all Sensor Tips and stores them for offline viewing.  This routine pumps UI messages,
        /// so it should be called in the main GUI thread.
        /// </summary>
        public static void DoPreLoadAllTips()
        {
            // Suppressing SetOffline keeps one empty tip from switching the shared state to
            // offline midway; the finally block lifts it again after an early return or an
            // exception.
            IgnoreOnLineOffLine(true);
            try
            {
                if (!IsOnline())
                    return;

                ArrayList cached = new ArrayList();
                Sensors sns = new Sensors();
                SensorTipsManager stm = new SensorTipsManager();

                // Online, these are the cloud's category names, and each one becomes the category
                // argument of a fetch for every sensor.
                string[] cats = stm.GetCategories();
                if ((cats == null) || (cats.Length == 0))
                    return;//none defined!

                //populate cached with unique sensor names
                foreach (string sens in sns.SensorNames)
                {
                    // Duplicate names in SensorNames are collapsed so each sensor is fetched only
                    // once.
                    if (!cached.Contains(sens))
                    {
                        cached.Add(sens);
                    }
                }

                foreach (string param in cached)
                {
                    int sensorcode = sns.LookupSensorCode(param);
                    foreach (string presetname in cats)
                    {
                        // Pumping messages keeps the UI responsive through one cloud call per
                        // sensor and category, which is why this must run on the GUI thread.
                        System.Windows.Forms.Application.DoEvents();//show progress
                        // No probe name is passed, and the result is stored under the postfix-free
                        // name, the second name GetSensorTipHTML tries when offline.
                        string file = stm.GetSensorTipHTML(presetname, param, sensorcode, "");
                        if ((file != null) && (file.Length > 0))
                        {
                            string settingsDirectory = DirectoryRelated.MakeTempFile(presetname + " " + param + ".html", TempFolderName, false);
                            FileInfo fi = new FileInfo(settingsDirectory);
                            if (fi.Exists)
                            {
                                // Deleting first means the stored file holds only the newly
                                // fetched text.
                                fi.Delete();
                            }
                            FileRelated.WriteTextFile(settingsDirectory, file, false);
                        }
                    }
                }
                WolfRegistry r = new WolfRegistry("UI");
                // The load date is written only after every sensor and category was tried; an
                // early return or an exception leaves the previous date, so that date still
                // governs the next prompt.
                r.WriteRegistryDate("LastTipsLoad", System.DateTime.Now);
            }
            catch
            {
            }
            finally
            {
                IgnoreOnLineOffLine(false);
            }

        }

       
    }
}
