using System;
using System.IO;
using System.Drawing;


namespace com.PrineRex.Utilities
{
    public class ThemeManager
    {
        public enum BackgroundAlign 
        {
            Default = 0,
            Strech = 1,
            LowerRight = 2

        }
        public enum ThemeType
        {
            None = 0,
            Dark = 1,
            Light = 2
        }
        ThemeType _themetype;
        BackgroundAlign _backgroundalignment;
        //colors
        Color _ReadingWarningColor = Color.Red;
        Color _LowBatteryColor = Color.OrangeRed;
        Color _StabilizingColor = Color.DarkGray;
        Color _ReadingColor = Color.Black;
        Color _AlarmColor = Color.Red;
        Color _WarningColor = Color.OrangeRed;
        Color _SolidBackground = Color.White;
        Color _CaptionBarColor = Color.FromArgb(19, 65, 193);
        Color _ReadingBackground = Color.White;
        String _themepath = "";

        public ThemeManager()
        {
            WolfPaths wp = new WolfPaths();
            String DEF = wp.ThemeFolder + "Standard On Gray_C3C3C3_light.bmp";
            WolfRegistry r = new WolfRegistry("Themes");

            // Default means nothing is stored yet; it becomes Strech with the standard gray
            // background as the default image.
            _backgroundalignment = (BackgroundAlign)r.GetRegistryItem("alignment", BackgroundAlign.Default);
            if (_backgroundalignment == BackgroundAlign.Default)
            {
                DEF = wp.ThemeFolder + "Standard on Gray_C3C3C3_Light.bmp";
                _backgroundalignment = BackgroundAlign.Strech;
            }

            String tp = (String)r.GetRegistryItem("livebackground", DEF);
            if ((tp == null) || (tp.Length == 0))
            {
                _themetype = ThemeType.None;
                _themepath = "";
                return;//none defined for use.
            }

            _themepath = tp;
            if (!(File.Exists(_themepath)))
            {
                _themepath = "";
                _themetype = ThemeType.None;
                return;//not found
            }

            // A "_dark" tag anywhere in the path after its first character gives the dark palette;
            // everything else is light.
            if (tp.ToLower().IndexOf("_dark") > 0)
            {
                _themetype = ThemeType.Dark;
            }
            else
            {
                _themetype = ThemeType.Light;
            }

            if (_themetype == ThemeType.Dark)
            {
                _ReadingWarningColor = Color.Orange;
                _LowBatteryColor = Color.Orange;
                _StabilizingColor = Color.LightGray;
                _ReadingColor =  Color.White;
                _AlarmColor = Color.LightSalmon;
                _WarningColor = Color.LightYellow;
                _ReadingBackground = Color.Black;
            }

            //now try to guess the color of the notebar that floats above the background
            try
            {
                // Expects file names like "Name_RRGGBB_light.bmp". The six hex digits after the
                // first underscore give the solid background color; for example C3C3C3 gives
                // RGB(195,195,195).
                string fn = DirectoryRelated.GetLocationName(tp);
                int fb1 = fn.IndexOf('_');
                if (fb1 > 0)
                {
                    int fb2 = fn.IndexOf('_', fb1 + 1);
                    string hex = fn.Substring(fb1 + 1, 6);
                    string r1 = hex.Substring(0, 2);
                    string g1 = hex.Substring(2, 2);
                    string b1 = hex.Substring(4, 2);

                    int rr = int.Parse(r1, System.Globalization.NumberStyles.HexNumber);
                    int gg = int.Parse(g1, System.Globalization.NumberStyles.HexNumber);
                    int b = int.Parse(b1, System.Globalization.NumberStyles.HexNumber);
                    Color realcolor = Color.FromArgb(rr, gg, b);
                    _SolidBackground =realcolor;

                    // Only a file name that parses gets here with the theme active; anything else
                    // falls through and the theme is turned off.
                    return;
                }

            }
            catch
            {
            }
            _themepath = "";
            _themetype = ThemeType.None;

        }

        public void RemoveTheme()
        {
            WolfRegistry r = new WolfRegistry("Themes");
            _themetype = ThemeType.None;
            _themepath = "";

            // An empty value is written before the entry is deleted, so a later read finds nothing
            // even if the delete fails.
            r.WriteRegistryItem("livebackground", "");
            r.DeleteEntry("livebackground");
        }

        public bool ThemeActive
        {
            get
            {
                if (_themetype == ThemeType.None)
                    return false;
                return true;
            }
        }

        /// <summary>
        ///  Gets a color that is meant to be shown on the reading background to represent critical level warnings
        /// </summary>
        public Color ReadingWarningColor
        {
            get
            {
                return _ReadingWarningColor;
            }
        }

        /// <summary>
        ///  Gets a color that is meant to be shown on the reading background to represent battery warnings
        /// </summary>
        public Color LowBatteryColor
        {
            get
            {
                return _LowBatteryColor;
            }
        }
        /// <summary>
        ///  Gets a color that is meant to be shown on the reading background to represent that the sensor is stabilizing
        /// </summary>
        public Color StabilizingColor
        {
            get
            {
                return _StabilizingColor;
            }
        }
        /// <summary>
        ///  Gets a color that is meant to be shown on the reading background to represent that the sensor is normal mode
        /// </summary>
        public Color ReadingColor
        {
            get
            {
                return _ReadingColor;
            }
        }
        /// <summary>
        /// Gets a color on the reading background that represents that an alarm is currently active
        /// </summary>
        public Color AlarmColor
        {
            get
            {
                return _AlarmColor;
            }
        }
        /// <summary>
        /// Gets a color on the reading background that represents that there is a warning
        /// </summary>
        public Color WarningColor
        {
            get
            {
                return _WarningColor;
            }
        }
        /// <summary>
        /// Gets a color that is good match with the colors of the background
        /// </summary>
        public Color SolidBackground
        {
            get
            {
                return _SolidBackground;
            }
        }

        /// <summary>
        /// Gets a color that is supposed to be a match for the GarreLio caption bar
        /// </summary>
        public Color WolfCaptionColor
        {
            get
            {
                return _CaptionBarColor;
            }
        }

        /// <summary>
        /// Gets a color that is supposed to be a match to create a light theme for the note bar buttons
        /// </summary>
        public Color NoteBarColor
        {
            get
            {
                return _SolidBackground;
            }
        }
        /// <summary>
        /// Gets a color that is reccomended by the theme manager that the reading and text should be displayed on top of.
        /// </summary>
        public Color ReadingBackground
        {
            get
            {
                return _ReadingBackground;
            }
        }

        public String LiveBackground
        {
            get
            {
                return _themepath;
            }
        }

        public BackgroundAlign Alignment
        {
            get
            {
                return _backgroundalignment;
            }
        }

        public String [] AvailableThemePaths()
        {
            WolfPaths wp = new WolfPaths();
            return Directory.GetFiles(wp.ThemeFolder, "*.bmp");
        }
        public static String FriendlyThemeName(String t)
        {
            try
            {
                string fn = Path.GetFileNameWithoutExtension(t);
                //fix for 2010 garrelio rev, remove _xxxxxx from name end
                int fb =fn.IndexOf('_');
                if (fb > 0)
                    return fn.Substring(0, fb);
            }
            catch
            {
            }
            return "";
        }
    }
}
