/*
 * Holds application identity (name, serial number, device name, description and language) loaded
 * from an encrypted settings file, and validates product serial numbers. The constructor reads
 * appconfig.sxm from WolfPaths.SettingsFolder through SecureXML. ProduceAppInfoFile writes that
 * same file with matching attribute names, so the two must change together. Serial checking runs
 * in layers: ParseSerialNumber and CheckSerialNumber strip a letter prefix and test the rest
 * against bit masks with ValidateOldSerialNumber. ValidateRegistrationCode then maps the resulting
 * device name onto a Platform, saving it through GarreLioPlatform when the target is open.
 */
using System;
using System.Windows.Forms;
using System.Xml;


namespace com.PrineRex.Utilities
{
	public enum WolfAccelerators
	{
		Unspecified=0,
		SimulateProbe=1,
		BypassStabilization=2,
		SnapShotLog=3,
		Service=4,
		UserReadings=5,
		Development=6,
        ResetLicensing = 7,
        ToggleBackup = 8,
        PitotConstant = 9,
        EnviroVars = 10,
        HideSimulation = 11,
        AdvancedProbeMenu = 12,
        OEMmenu = 13
	}
	public class WolfApplicationInfo
	{
        /// <summary>
        /// Defaults that stay in force when the settings file is missing or cannot be read.
        /// </summary>
        public string AppName = "GarreLio";
        public string SerialNum = "";
        public string DeviceName = "PrineRex Data Logger";
        public string Notification = "GarreLio software Copyright 2010-2023 PrineRex Sensing Solutions, LLC";
        public string Description = "PrineRex Data Logger";
        public string PreferredLanguage = "English";

		/// <summary>
		/// Attributes are read in order, and a missing one throws on .Value, which the outer catch
		/// absorbs. For example, if description is absent, Description and PreferredLanguage keep
		/// their defaults and the OEM name override below is skipped. Notification is read only for
		/// OEM builds and has its own catch, so its absence does not abort loading.
		/// </summary>
		public WolfApplicationInfo()
		{  
            try
            {
                OEMManager om = new OEMManager();
                WolfPaths p = new WolfPaths();

                XmlDocument doc = SecureXML.Decrypt(p.SettingsFolder + @"appconfig.sxm");
                if (doc != null)
                {
                    AppName = doc.DocumentElement.Attributes["appname"].Value;
                    SerialNum = doc.DocumentElement.Attributes["serial"].Value;
                    DeviceName = doc.DocumentElement.Attributes["devicename"].Value;
                    Description = doc.DocumentElement.Attributes["description"].Value;
                    PreferredLanguage = doc.DocumentElement.Attributes["language"].Value;
                    if (om.IsOEM)
                    {
                        try
                        {
                            Notification = doc.DocumentElement.Attributes["notification"].Value;
                        }
                        catch
                        {

                        }
                    }
                }
                // For OEM builds the OEM application name replaces whatever appname the file held,
                // even when no file was found.
                if (om.IsOEM)
                {
                    AppName = om.OEMApplicationName; 

                }
            }
            catch
            { }
        }

        /// <summary>
        /// Leading letters move into prefix and the rest goes to ValidateOldSerialNumber against
        /// four product masks; an empty string throws on the first index and the method returns
        /// false.
        /// </summary>
        public bool ParseSerialNumber(string serialnum, out string  devicename, out string prefix)
        {
            devicename = "";
            prefix = "";
            try
            {


                string serial = serialnum;
                int i = 0;
                // The do-while reads at least one character and stops at the first non-letter, so
                // letters after a digit stay in serial.
                do
                {
                    char c = serialnum[i++];
                    if (Char.IsLetter(c))
                    {
                        prefix += c.ToString();
                        serial = serial.Substring(1);
                    }
                    else
                    {
                        break;
                    }

                }
                while (i < serialnum.Length);


                int wm = 0x100; // winmobile
                int lap = 0x400 ;  // laptop
                int wp = 0x80;    // wolfpack
                int aps = 0x200;    // advancedsense

                string secondary;
                devicename = "";
                // The tests are not exclusive and the last match wins: a product field of 0300
                // satisfies both 0x200 and 0x100, so the result is WinMobile rather than
                // AdvancedSense.
                if (ValidateOldSerialNumber(serial, wp, out secondary))
                {
                    devicename = "WolfPack";
                }
                if (ValidateOldSerialNumber(serial, aps, out secondary))
                {
                    devicename = "AdvancedSense";
                }

                if (ValidateOldSerialNumber(serial, lap, out secondary))
                {
                    devicename = "LapTop";
                }
                if (ValidateOldSerialNumber(serial, wm, out secondary))
                {
                    devicename = "WinMobile";
                }
                return (devicename.Length > 0);
                
            }
            catch
            {

            }
            return false;


        }

        /// <summary>
        /// Uses the same prefix stripping as ParseSerialNumber, then tests a single mask chosen by
        /// experiment type.
        /// </summary>
        public bool CheckSerialNumber(string serialnum, ExperimentTypes et)
        {
            string prefix = "";
            string secondary = "";
            try
            {


                string serial = serialnum;
                int i = 0;
                do
                {
                    char c = serialnum[i++];
                    if (Char.IsLetter(c))
                    {
                        prefix += c.ToString();
                        serial = serial.Substring(1);
                    }
                    else
                    {
                        break;
                    }

                }
                while (i < serialnum.Length);

                // Types with no mask here (Form, None) leave val at 0, and since 0 & x equals 0
                // the bit test passes, leaving only format and checksum to decide.
                int val = 0;
                if (et == ExperimentTypes.VentCalEquilibrium || et ==  ExperimentTypes.VentCalTracerDecay || et ==  ExperimentTypes.VentCalAirRatio)
                {
                    val = 1024*8;
                }
                if (et == ExperimentTypes.DuctCal)
                {
                    val = 32;
                }
                if (et == ExperimentTypes.HoodCal)
                {
                    val = 16; 
                }
                return ValidateOldSerialNumber(serial, val, out secondary);

            }
            catch
            {

            }
            return false;


        }

      

        public bool ProduceAppInfoFile(string serialnum)
        {
            try
            {
                string devicename = "";
                string prefix = "";
                if (!ParseSerialNumber(serialnum, out devicename, out prefix))
                {
                    return false;
                }
                string appname = "GarreLio";
                int year = 2017;
                if (DateTime.Now.Year > 2017)
                {
                    year = DateTime.Now.Year;
                }
                string description = "PrineRex Data Logger";
                string notification = "GarreLio software Copyright 2010-" + year.ToString() + " PrineRex Sensing Solutions, LLC";

                return ProduceAppInfoFile(appname, serialnum, devicename, description,"", notification, 'E');
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Writes the attributes appname, serial, devicename, description, features, language and,
        /// when not null, notification; the constructor reads all of these except features. The
        /// settings folder is created if needed, and the result of SecureXML.Encrypt is returned.
        /// </summary>
        public bool ProduceAppInfoFile(string appname, string serialnum, string devicename, string descript, string featurecode, string notification,
            char languagekey)
        {

            try
            {
                XmlDocument doc = new XmlDocument();
                XmlNode root = doc.CreateElement("appdata");
                XmlAttribute attr = doc.CreateAttribute("appname");
                attr.Value = appname;
                root.Attributes.Append(attr);
                attr = doc.CreateAttribute("serial");
                attr.Value = serialnum;
                root.Attributes.Append(attr);
                attr = doc.CreateAttribute("devicename");
                attr.Value = devicename;
                root.Attributes.Append(attr);
                attr = doc.CreateAttribute("description");
                attr.Value = descript;
                root.Attributes.Append(attr);
                attr = doc.CreateAttribute("features");
                attr.Value = featurecode;
                root.Attributes.Append(attr);

                string language = "english";
                // Keys c, g and f in either case pick a language; any other key leaves english.
                // The stored value is lower case, while the PreferredLanguage field default is
                // capitalised.
                switch (languagekey)
                {
                    case 'c':
                    case 'C':
                        language = "chinese";
                        break;
                    case 'g':
                    case 'G':
                        language = "german";
                        break;
                    case 'f':
                    case 'F':
                        language = "french";
                        break;

                }
                attr = doc.CreateAttribute("language");
                attr.Value = language;
                root.Attributes.Append(attr);
                if (notification != null)
                {
                    attr = doc.CreateAttribute("notification");
                    attr.Value = notification;
                    root.Attributes.Append(attr);
                }
                doc.AppendChild(root);
                WolfPaths p = new WolfPaths();
                if (!System.IO.Directory.Exists(p.SettingsFolder))
                {
                    System.IO.Directory.CreateDirectory(p.SettingsFolder);
                }
                return SecureXML.Encrypt(p.SettingsFolder + @"appconfig.sxm", doc);
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Only checks length: four or more characters counts as valid.
        /// </summary>
        public bool ValidSerial()
        {
            if (SerialNum.Length >= 4)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true when the parsed device name contains the substring expected for the target
        /// platform. As a side effect, the deduced platform is written to the registry through
        /// GarreLioPlatform.Platform. That happens for an Unknown target and for two special cases
        /// of an AdvancedSense_PRO target.
        /// </summary>
        public bool ValidateRegistrationCode(string serialnum, Platform targetplatform)
        {

            try
            {
                string devicename = "";
                string prefix = "";
                if (!ParseSerialNumber(serialnum, out devicename, out prefix))
                {
                    return false;
                }
                devicename = devicename.ToLower();
                if (devicename.IndexOf("advancedsensebe") >=0 && targetplatform == Platform.AdvancedSense_PRO)
                {
                    targetplatform = Platform.AdvancedSense_BE;
                    GarreLioPlatform.Platform = Platform.AdvancedSense_BE;
                }
                devicename = devicename.ToLower();
                if (devicename.IndexOf("zephyriii") >= 0 && targetplatform == Platform.AdvancedSense_PRO)
                {
                    targetplatform = Platform.ZephyrIII;
                    GarreLioPlatform.Platform = Platform.ZephyrIII;
                }

                // Later tests override earlier ones, so more specific names win:
                // ParseSerialNumber's LapTop lower-cases to laptop and matches lap, and
                // AdvancedSense matches advanced, giving AdvancedSense_STND.
                if (targetplatform == Platform.Unknown)
                {
                    if (devicename.IndexOf(@"lap") >= 0)
                    {
                        targetplatform = Platform.LAP;
                    }
                    if (devicename.IndexOf(@"winmobile") >= 0)
                    {
                        targetplatform = Platform.WinMobile;
                    }
                    if (devicename.IndexOf(@"wolfpack") >= 0)
                    {
                        targetplatform = Platform.WolfPackI;
                    }
                    if (devicename.IndexOf(@"wolfpackii") >= 0)
                    {
                        targetplatform = Platform.WolfPackII;
                    }
                    if (devicename.IndexOf(@"advanced") >= 0)
                    {
                        targetplatform = Platform.AdvancedSense_STND;
                    }
                    if (devicename.IndexOf(@"advancedsensebe") >= 0)
                    {
                        targetplatform = Platform.AdvancedSense_BE;
                    }
                    if (devicename.IndexOf(@"advancedsensepro") >= 0)
                    {
                        targetplatform = Platform.AdvancedSense_PRO;
                    }
                    if (devicename.IndexOf(@"zephyriii") >= 0)
                    {
                        targetplatform = Platform.ZephyrIII;
                    }
                    GarreLioPlatform.Platform = targetplatform;
                }


                if (targetplatform == Platform.LAP && devicename.IndexOf(@"lap") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.WinMobile && devicename.IndexOf(@"winmobile") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.WolfPackI && devicename.IndexOf(@"wolfpack") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.WolfPackII && devicename.IndexOf(@"wolfpackii") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.AdvancedSense_BE && devicename.IndexOf(@"advancedsensebe") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.AdvancedSense_PRO && devicename.IndexOf(@"advancedsensepro") >= 0)
                {
                    return true;
                }

                if (targetplatform == Platform.AdvancedSense_STND && devicename.IndexOf(@"advanced") >= 0)
                {
                    return true;
                }
                if (targetplatform == Platform.ZephyrIII && devicename.IndexOf(@"zephyr") >= 0)
                {
                    return true;
                }

            }
            catch { }
            return false;
        }

        

        /// <summary>
        /// After trimming and lower-casing, the accepted format is 18 characters: six decimal
        /// digits, one character, '-', '5', one character, a four-digit hex product field and a
        /// four-character check. The product field must contain every bit of product. The check
        /// must equal characters 1 to 4 of the upper-case hex of the decimal part XOR the product
        /// field, lower-cased.
        /// </summary>
        public bool ValidateOldSerialNumber(String str, int product, out string customernumber)
        {
            str = str.Trim();
            str = str.ToLower();
            customernumber = "";
            try
            {
                // Strings shorter than nine characters throw here and return false through the
                // catch.
                if (str[8] == '5')
                {
                    if (str.Length != 18 || str[7] != '-' || str[8] != '5')
                    {
                        return false;
                    }
                    char f = str[9];
                    string etstmon = str.Substring(0, 6);
                    customernumber = etstmon;
                    int etstmonval = int.Parse(etstmon);

                    string etstschdloc = str.Substring(10, 4);
                    string etstsavedchk = str.Substring(14, 4).ToLower().Trim();
                    int etstschdlocval = int.Parse(etstschdloc, System.Globalization.NumberStyles.HexNumber);
                    // Example: product 0x200 with field 0300 (0x300) gives 0x300 & 0x200 = 0x200,
                    // which passes; field 0100 gives 0 and fails.
                    if ((product & etstschdlocval) != product)
                    {
                        return false;
                    }
                    int etypcalchksum = etstmonval ^ etstschdlocval;

                    // Substring(1, 4) needs at least five hex digits; an XOR result below 0x10000
                    // makes it throw, and the catch rejects the serial.
                    if (etypcalchksum.ToString("X").Substring(1, 4).ToLower().Trim().CompareTo(etstsavedchk) != 0)
                    {
                        return false;
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }


        }






    }

}
