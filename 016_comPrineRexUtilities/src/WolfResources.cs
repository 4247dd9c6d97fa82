/*
 * Looks up localized strings, bitmaps and icons from resource tables inside separately loaded
 * assemblies, and maps experiment kinds to short names. GarreLioResources chooses one assembly and
 * resource base name in its constructor from a ResourceSystem value and keeps the resulting
 * ResourceManager in one field that every getter reads. A load failure is shown in a message box
 * and leaves that field null. The string getters then return the caller's backup text with an
 * asterisk in front, and the image getters return null. An instance keeps the table it chose at
 * construction.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Reflection;
using System.Drawing;
using System.Resources;

namespace com.PrineRex.Utilities
{
    public class ExperimentNames
    {
        public ExperimentNames()
        {
        }

        /// <summary>
        /// DuctCal and HoodCal keep their own names, and the three VentCal variants all collapse to
        /// "VentCal". Any other enum value falls through the switch and returns the initial "None".
        /// </summary>
        public static String GetName(ExperimentTypes et)
        {
            String et_name="None";
            switch (et)
            {
                case ExperimentTypes.DuctCal:
                    et_name = "DuctCal";
                    break;
                case ExperimentTypes.HoodCal:
                    et_name = "HoodCal";
                    break;
                case ExperimentTypes.VentCalTracerDecay:
                case ExperimentTypes.VentCalEquilibrium:
                case ExperimentTypes.VentCalAirRatio:
                    et_name = "VentCal";
                    break;
            }
            return et_name;
        }

    }
    public class GarreLioResources
    {
        private ResourceManager _resources=null;
        /// <summary>
        /// The path is a plain concatenation of ApplicationFolder and the file name, so the folder
        /// value must carry its own trailing separator. If that file exists it is loaded from
        /// there; otherwise the bare name is passed to LoadFrom and resolved from the current
        /// directory. If the result is null, the constructor's ResourceManager call throws, and
        /// that is what leaves _resources null.
        /// </summary>
        private Assembly LapLoad(String assemblyname)
        {
            try
            {
                WolfPaths wp = new WolfPaths();

                String assemblyfile = wp.ApplicationFolder + assemblyname;
                FileInfo fi_assembly = new FileInfo(assemblyfile);

                try
                {
                    if (fi_assembly.Exists)
                        return Assembly.LoadFrom(assemblyfile);
                    else
                        return Assembly.LoadFrom(assemblyname);

                }
                catch (Exception eee)
                {
                    // After the error is shown, the load is tried once more: UnsafeLoadFrom for an
                    // existing file, or the same bare-name LoadFrom again. If the retry throws,
                    // the outer catch shows a second message and returns null.
                    MessageBox.Show(eee.Message + eee.StackTrace.ToString());
                    if (fi_assembly.Exists)
                        return Assembly.UnsafeLoadFrom(assemblyfile);
                    else
                        return Assembly.LoadFrom(assemblyname);
                }
            }
            catch (Exception ee1)
            {
                MessageBox.Show(ee1.Message + ee1.StackTrace.ToString());
                return null;
            }
        }
        public GarreLioResources(ResourceSystem rs)
        {
            try
            {
                // Experiments is the only system read from the analysis assembly; every other
                // value reads a table in the shared resources assembly.
                if (rs == ResourceSystem.Experiments)
                {
                    Assembly analysis = LapLoad("WolfAnalysisPC.dll");
                    _resources = new ResourceManager("com.PrineRex.WolfAnalysis.ExperimentResources", analysis);
                }
                else
                {
                    try
                    {
                        Assembly sharedlap = LapLoad("GarreLioResourcesLAP.dll");

                        // Exactly one of these tests matches, because every ResourceSystem value
                        // other than Experiments is covered once here.
                        if (rs == ResourceSystem.Errors)
                            _resources = new ResourceManager("com.PrineRex.GarreLioResources.Properties.Errors", sharedlap);
                        if (rs == ResourceSystem.General)
                            _resources = new ResourceManager("com.PrineRex.GarreLioResources.Properties.General", sharedlap);
                        if (rs == ResourceSystem.Modules)
                            _resources = new ResourceManager("com.PrineRex.GarreLioResources.Properties.Modules", sharedlap);
                        if (rs == ResourceSystem.MenusAndNavigation)
                            _resources = new ResourceManager("com.PrineRex.GarreLioResources.Properties.MenusAndNav", sharedlap);
                        if (rs == ResourceSystem.RunWolf)
                            _resources = new ResourceManager("com.PrineRex.GarreLioResources.Properties.RunWolfAnimation", sharedlap);
                    }
                    catch (Exception eee)
                    {
                        // This failure is shown to the user, and _resources keeps its null
                        // initializer, so all later lookups fall back.
                        MessageBox.Show(eee.Message + eee.StackTrace.ToString());

                    }
                }
                
            }
            catch (Exception )
            {
                // A failure on the Experiments branch is not shown to the user; the field is
                // simply forced to null.
                _resources = null;
            }
        }
        public String GetString(String name)
        {
            // With no backup given, a missing entry comes back as "*Error".
            return GetString(name, "Error");
        }
        /// <summary>
        /// ResourceManager.GetString returns null for an unknown name, so s.Length throws and the
        /// catch returns the fallback. The asterisk marks text that did not come from the table;
        /// for example, a missing name with backup "Save" yields "*Save". An entry that exists but
        /// is empty is treated the same way.
        /// </summary>
        public String GetString(String name, String backup)
        {
            try
            {
                if (_resources != null)
                {
                    String s = _resources.GetString(name);
                    if (s.Length == 0)
                        s = "*" + backup;

                    return s;
                }
                else
                {
                    return "*"+backup;
                }
            }
            catch (Exception)
            {
                return "*" + backup;
            }
        }
        public String GetString(int id, String backup)
        {
            try
            {
                // The "N3" format uses the current culture with group separators and three
                // decimals, so the key depends on that culture. For example, id 5 gives "ID5.000"
                // and id 1234 gives "ID1,234.000" under en-US formatting, and the resource names
                // must match that form.
                String name = "ID" + id.ToString("N3");
                if (_resources != null)
                {
                    String s = _resources.GetString(name);

                    if (s.Length == 0)
                        s = "*" + backup;

                    return s;
                }
                else
                {
                    return "*" + backup;
                }
            }
            catch (Exception)
            {
                return "*" + backup;
            }
        }

        /// <summary>
        /// GetObject returns null for an unknown name, and casting null gives null. An entry of
        /// another type throws InvalidCastException, which the catch turns into null, so callers
        /// must check for null.
        /// </summary>
        public Bitmap GetBitmap(String name)
        {
            try
            {
                if (_resources != null)
                {
                    return (Bitmap)_resources.GetObject(name);
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Same rules as GetBitmap: null when the table is missing, the name is unknown or the
        /// entry is not an Icon.
        /// </summary>
        public System.Drawing.Icon GetIcon(String name)
        {
            try
            {
                if (_resources != null)
                {
                    return (System.Drawing.Icon)_resources.GetObject(name);
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Selects which assembly and base name the constructor uses; the numeric values follow
        /// declaration order from 0.
        /// </summary>
        public enum ResourceSystem : int
        {
            General,
            Errors,
            Modules,
            MenusAndNavigation,
            RunWolf, 
            Experiments
        }
    
    }
}
