/*
 * Finds legacy plain-text data (text category .txe files, equipment .txt files and sensor tip .tip
 * files) and converts it to RTF. HasLegacyData reports whether any remain, and each Convert method
 * writes an .rtf beside each legacy file and then deletes the legacy file. A legacy file whose
 * .rtf already exists is deleted without being read. No exceptions are caught, so an I/O error
 * stops the current method and reaches the caller.
 */
using System.IO;
using com.PrineRex.DocumentInterface;
using com.PrineRex.Utilities;

namespace com.PrineRex.Reports
{
    public class UpgradeToRTF
    {
        public UpgradeToRTF()
        {
            
        }

        /// <summary>
        /// Returns true at the first folder holding a matching file, checking text categories, then
        /// the equipment root, then tip folders. A null tip path list counts as empty.
        /// </summary>
        public static bool HasLegacyData()
        {
            foreach (string path in TextManager.GetCategories(true))
            {
                string[] list = Directory.GetFiles(path, "*.txe");
                if (list != null && list.Length > 0)
                    return true;
            }

            string[] list1 = Directory.GetFiles(Equipment.RootPath, "*.txt");
            if (list1 != null && list1.Length > 0)
                return true;

            foreach (string path in SensorTips.GetCategoryPaths() ?? new string[0])
            {
                string[] list = Directory.GetFiles(path, "*.tip");
                if (list != null && list.Length > 0)
                    return true;
            }            

            return false;
        }

        public static void ConvertText()
        {
            foreach (string path in TextManager.GetCategories(true))
            {
                string[] list = Directory.GetFiles(path, "*.txe");
                if (list != null)
                {
                    foreach (string ff in list)
                    {
                        string target = DirectoryRelated.RemoveExt(ff) + ".rtf";
                        // An existing .rtf is left untouched, and only the legacy file is removed
                        // below.
                        if (!File.Exists(target))
                        {
                            string txt = TextManager.GetTextData(ff);
                            // Text that could not be read comes back as a plain error message:
                            // the legacy file is kept.
                            if (!RTFConverter.IsRTF(txt))
                                continue;
                            TextManager.CreateTextFile(target, null, txt);
                        }

                        // Clearing attributes first lets File.Delete remove a read-only file,
                        // which it would otherwise refuse.
                        File.SetAttributes(ff, FileAttributes.Normal);
                        File.Delete(ff);
                    }
                }
            }
        }

        public static void ConvertEquipment()
        {
            string[] list = Directory.GetFiles(Equipment.RootPath, "*.txt");
            if (list != null)
            {
                foreach (string ff in list)
                {
                    string target = DirectoryRelated.RemoveExt(ff) + ".rtf";
                    if (!File.Exists(target))
                    {
                        string txt = TextManager.GetTextData(ff);
                        // As in ConvertText, a result without the RTF marker keeps the legacy file
                        // in place.
                        if (!RTFConverter.IsRTF(txt))
                            continue;
                        TextManager.CreateTextFile(target, null, txt);
                    }
                    File.SetAttributes(ff, FileAttributes.Normal);
                    File.Delete(ff);
                }
            }
        }

        public static void ConvertTips()
        {
            // One SensorTips instance does every write; ReadOldTip and GetCategoryPaths are called
            // statically.
            SensorTips tipconverter = new SensorTips();

            foreach (string path in SensorTips.GetCategoryPaths() ?? new string[0])
            {
                string[] list = Directory.GetFiles(path, "*.tip");
                if (list != null)
                {
                    foreach (string ff in list)
                    {
                        string target = DirectoryRelated.RemoveExt(ff) + ".rtf";
                        if (!File.Exists(target))
                        {
                            // The old tip text is wrapped in RTF by StringToRTF before it is
                            // written.
                            string old = SensorTips.ReadOldTip(ff);
                            // A tip that could not be read or written is kept.
                            if (old == null || !tipconverter.WriteTip(target, RTFConverter.StringToRTF(old)))
                                continue;
                        }

                        File.SetAttributes(ff, FileAttributes.Normal);
                        File.Delete(ff);
                    }
                }
            }            
        }
    }
}
