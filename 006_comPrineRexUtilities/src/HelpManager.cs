/*
 * Loads help content as RTF text, plain text or an image from a help folder under the application
 * directory recorded in the RENTALIX registry settings. Each loader resolves a name the same way:
 * a name containing a backslash is used as a full path, otherwise it is appended to RootPath. A
 * default extension is added when the name has none. Any failure gives null instead of an
 * exception.
 */
using System;
using System.Drawing;

namespace com.PrineRex.Utilities
{
    public class HelpManager
    {
        
        public HelpManager()
        {
        }

        public static string RootPath
        {
            get
            {
                // root path to where the application itself resides
                string approotpath = RegistryRelated.GetRENTALIXRegistryItem("Directory:ApplicationPath","") as string;
                // the help file is expected in the help folder...
                if (!approotpath.EndsWith("\\"))
                    approotpath += "\\";
                // The backslash check above ensures that an application path with or without a
                // trailing backslash yields the same result ending in help\\.
                approotpath += "help\\";
                return approotpath;
            }
        }

        public static string GetHelpRTF(string autoname)
        {
            string rtfText = null;
            try
            {
                string fname = RootPath;
                if (autoname.Contains("\\"))
                    fname = autoname;
                else
                    fname += autoname;
                // The extension is tested on autoname, not on fname. For example, "intro" becomes
                // RootPath + "intro.rtf", while "intro.rtf" is used as given.
                if (DirectoryRelated.GetExt(autoname).Length <= 0)
                    fname += ".rtf";
                rtfText = FileRelated.ReadAllTextFromFile(fname);
            }
            catch
            {
                rtfText = null;
            }

            return rtfText;
        }

        public static string GetHelpTXT(string autoname)
        {
            string txt = null;
            try
            {
                string fname = RootPath;
                if (autoname.Contains("\\"))
                    fname = autoname;
                else
                    fname += autoname;
                if (DirectoryRelated.GetExt(autoname).Length <= 0)
                    fname += ".txt";
                txt = FileRelated.ReadTextFromFile(fname);
            }
            catch
            {
                txt = null;
            }

            return txt;
        }

        public static Image GetHelpImage(string autoname)
        {
            Image img = null;
            try
            {
                string fname = RootPath;

                if (autoname.Contains("\\"))
                    fname = autoname;
                else
                    fname += autoname;

                // With no extension in the name, the file system is probed for .bmp, .jpg and then
                // .gif. If none exists, fname keeps no extension and goes to Load as it is, and a
                // failure there is caught below.
                if (DirectoryRelated.GetExt(autoname).Length <= 0)
                {
                    if (System.IO.File.Exists(fname + ".bmp"))
                        fname += ".bmp";
                    if (System.IO.File.Exists(fname + ".jpg"))
                        fname += ".jpg";
                    if (System.IO.File.Exists(fname + ".gif"))
                        fname += ".gif";
                }

                img = ImageRelated.Load(fname);
            }
            catch
            {
                img = null;
            }

            return img;
        }
    }
}
