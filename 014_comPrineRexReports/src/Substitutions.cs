/*
 * Collects the <<name>> markers found in report text and fills them in from a saved set of
 * name/value pairs. Process in Scan mode feeds Scan, which adds each marker name, uppercased and
 * trimmed, once to _subs in first-seen order. GetList and GetDataList then return those names and
 * their stored values as index-aligned arrays. The values live in _oldvalues: Load reads them from
 * disk when the object is built, AddOld or StartUpValues change them, and Save writes them back.
 * Process in Replace mode swaps each marker in the text for its value from _oldvalues.
 */
#region

using System;
using System.Collections.Specialized;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;
using com.PrineRex.Utilities;

#endregion

namespace com.PrineRex.Reports
{
    public class Substitutions
    {
        /// <summary>
        /// Exposes the live value collection itself; assigning a new one changes what Replace,
        /// GetDataList, GetDefault and Save use from then on.
        /// </summary>
        public NameValueCollection StartUpValues
        {
            get { return _oldvalues; }
            set { _oldvalues = value; }
        }

        /// <summary>
        /// Marker names found by Scan, stored uppercased and trimmed, with no duplicates and in the
        /// order first seen.
        /// </summary>
        private StringCollection _subs = new StringCollection();
        private StringCollection _data = new StringCollection();
        /// <summary>
        /// Marker name to value pairs; starts empty and stays empty if Load cannot read a file.
        /// </summary>
        private NameValueCollection _oldvalues = new NameValueCollection();

        /// <summary>
        /// Load runs after the field initializers, so a failed load still leaves an empty value
        /// collection in place.
        /// </summary>
        public Substitutions()
        {
            // All Substitutions are <name> surrounded by << >>
            Load();
        }

        /// <summary>
        /// Returns the stored value for the name, or null when no value is stored under it.
        /// </summary>
        public String GetDefault(String text)
        {
            return _oldvalues.Get(text);
        }

        /// <summary>
        /// Walks the text left to right, and each search for '&lt;&lt;' restarts at the last
        /// '&gt;&gt;' found. For "&lt;&lt;Name&gt;&gt; on &lt;&lt; date &gt;&gt;", Add gets "Name"
        /// and " date ", which become NAME and DATE. A '&lt;&lt;' with no '&gt;&gt;' after it ends
        /// the scan, and "&lt;&lt;&gt;&gt;" adds an empty name.
        /// </summary>
        protected void Scan(String text)
        {
            // Look for matching '<<'
            int pos = 0;

            while (pos < text.Length)
            {
                int startpos = text.IndexOf("<<", pos);
                if (startpos < 0)
                {
                    break;
                }

                pos = startpos;

                // Look for matching '>>'
                int endpos = text.IndexOf(">>", pos);

                if (endpos >= 0)
                {
                    // The name is everything between the two markers, so "<<a<<b>>" yields "a<<b".
                    String subname = text.Substring(startpos + 2, endpos - startpos - 2);

                    pos = endpos;

                    Add(subname);
                }
                else
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Normalises the name the same way Replace does before its lookup, so "&lt;&lt; date
        /// &gt;&gt;" and "&lt;&lt;DATE&gt;&gt;" count as one entry. Duplicates are found by a
        /// linear CompareTo scan, which compares using the current culture.
        /// </summary>
        public void Add(String s)
        {
            bool foundmatch = false;
            String strnew = s.ToUpper();
            strnew = strnew.Trim();

            for (int i = 0; i < _subs.Count; i++)
            {
                if (strnew.CompareTo(_subs[i]) == 0)
                {
                    foundmatch = true;
                    break;
                }
            }

            if (!foundmatch)
            {
                _subs.Add(strnew);
            }
        }

        /// <summary>
        /// Returns a copy, so changing the array does not change the collected names.
        /// </summary>
        public String[] GetList()
        {
            String[] strlist = new String[_subs.Count];
            _subs.CopyTo(strlist, 0);

            return strlist;
        }

        /// <summary>
        /// Builds an array aligned by index with GetList, with an empty string wherever no value is
        /// stored. For example, with names NAME and DATE and only NAME set to "Ann", it returns
        /// {"Ann", ""}.
        /// </summary>
        public String[] GetDataList()
        {
            String[] strlist = new String[_subs.Count];

            for (int i = 0; i < _subs.Count; i++)
            {
                String strvalue = _oldvalues.Get(_subs[i]);

                if (strvalue != null)
                {
                    strlist[i] = strvalue;
                }
                else
                {
                    strlist[i] = "";
                }
            }

            return strlist;
        }


        /// <summary>
        /// Reads myinfo.dat from the data folder, or default.dat when myinfo.dat is absent. The
        /// folder is the result of RegistryRelated.GetRENTALIXRegistryItem for
        /// "Directory:Templates", with the Documents-folder path passed as the second argument; a
        /// trailing backslash is added if missing.
        /// </summary>
        public void Load()
        {
            String datfile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                             "\\PrineRex\\Advanced Report Generator\\Data\\";
            datfile = RegistryRelated.GetRENTALIXRegistryItem("Directory:Templates", datfile) as String;

            if (!datfile.EndsWith("\\"))
            {
                datfile += "\\";
            }

            String defdatfile = datfile;


            try
            {
                datfile += "myinfo.dat";

                if (!File.Exists(datfile))
                {
                    datfile = defdatfile + "default.dat";
                }

                // Clearing attributes first lets a read-only file be opened; a failure here is
                // ignored, and the open below decides.
                try
                {
                    File.SetAttributes(datfile, FileAttributes.Normal);
                }
                catch
                {
                }

                FileStream fs = null;
                fs = new FileStream(datfile, FileMode.Open);
                BinaryReader br = new BinaryReader(fs);
                BinaryFormatter formatter = new BinaryFormatter();
                // Any type in the stream that the binder rejects throws; the outer catch absorbs
                // it, and _oldvalues keeps its previous contents.
                formatter.Binder = new SubstitutionDataBinder();
                _oldvalues = formatter.Deserialize(fs) as NameValueCollection;
                fs.Close();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes _oldvalues to myinfo.dat in the same folder Load reads, creating the folder
        /// first. It never writes default.dat, so the next Load prefers this file. Returns false on
        /// any exception.
        /// </summary>
        public bool Save()
        {
            try
            {
                String datfile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) +
                                 "\\PrineRex\\Advanced Report Generator\\Data\\";
                datfile = RegistryRelated.GetRENTALIXRegistryItem("Directory:Templates", datfile) as String;

                if (!datfile.EndsWith("\\"))
                {
                    datfile += "\\";
                }

                Directory.CreateDirectory(datfile);

                datfile += "myinfo.dat";

                try
                {
                    File.SetAttributes(datfile, FileAttributes.Normal);
                }
                catch
                {
                }

                FileStream fs = null;
                // FileMode.Create truncates an existing file, so the old contents are replaced,
                // not appended to.
                fs = new FileStream(datfile, FileMode.Create);
                BinaryWriter wr = new BinaryWriter(fs);
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Serialize(fs, _oldvalues);

                fs.Close();

                return true;
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Set replaces any values already stored under the marker. Replace and GetDataList look
        /// names up trimmed, so a marker stored with surrounding spaces is not found by them.
        /// </summary>
        public void AddOld(String marker, String data)
        {
            _oldvalues.Set(marker, data);
        }

        /// <summary>
        /// Replace mode rewrites the caller's string and sets HasReplaced; Scan mode leaves the
        /// string as it is and only collects names. Replace catches its own errors and returns an
        /// empty string, which then becomes the text.
        /// </summary>
        public void Process(ref string text, SubstitutionMode mode)
        {
            try
            {
                switch (mode)
                {
                    case SubstitutionMode.Replace:
                        text = Replace(text);
                        _hasreplaced = true;
                        break;
                    case SubstitutionMode.Scan:
                        Scan(text);
                        break;
                }
            }
            catch (Exception x)
            {
            }
        }

        /// <summary>
        /// Becomes true after the first Replace pass; nothing in this class sets it back to false.
        /// </summary>
        public bool HasReplaced
        {
            get { return _hasreplaced; }
        }

        private bool _hasreplaced = false;

        /// <summary>
        /// Each marker is cut out, and the stored value, or the literal ERROR when none is stored,
        /// is inserted in its place. For "Dear &lt;&lt;name&gt;&gt;," with NAME set to "Ann":
        /// startpos is 5, endpos is 11 and subname is "name". Remove(5, 8) leaves "Dear ,", Insert
        /// gives "Dear Ann,", and pos moves to 8.
        /// </summary>
        protected String Replace(String text)
        {
            try
            {
                int pos = 0;

                while (pos < text.Length)
                {
                    int startpos = text.IndexOf("<<", pos);

                    if (startpos < 0)
                    {
                        break;
                    }

                    pos = startpos;

                    // Look for matching '>>'
                    int endpos = text.IndexOf(">>", pos);

                    // Scanning resumes after the inserted text, so a value that itself contains
                    // <<...>> is copied as is and not expanded again.
                    if (endpos >= 0)
                    {
                        String subname = text.Substring(startpos + 2, endpos - startpos - 2);

                        // Remove the substitution from the text
                        text = text.Remove(startpos, subname.Length + 4);

                        // Uses the same uppercase-and-trim form as Add, so names match the entries
                        // Scan collected.
                        String item = subname.ToUpper().Trim();
                        String strvalue = _oldvalues.Get(item);

                        if (strvalue != null)
                        {
                            // Replace with the substring
                            text = text.Insert(startpos, strvalue);
                        }
                        else
                        {
                            // Keyword not found.
                            text = text.Insert(startpos, "ERROR");
                        }

                        // Go on after the inserted value
                        pos = startpos + (strvalue != null ? strvalue.Length : "ERROR".Length);
                    }
                    else
                    {
                        break;
                    }
                }


                return text;
            }
            catch
            {
                // Any exception discards the partly rewritten text and returns an empty string.
                return "";
            }
        }
    }

    /// <summary>
    /// Lets only the saved values be read back: a NameValueCollection of strings, with its lists
    /// and its case-insensitive comparers.
    /// </summary>
    internal sealed class SubstitutionDataBinder : System.Runtime.Serialization.SerializationBinder
    {
        /// <summary>
        /// Each type named in the stream must match one of these by FullName, or BindToType throws.
        /// </summary>
        private static readonly Type[] _allowed =
        {
            typeof(NameValueCollection), typeof(System.Collections.ArrayList),
            typeof(System.Collections.CaseInsensitiveHashCodeProvider), typeof(System.Collections.CaseInsensitiveComparer),
            typeof(System.Globalization.CompareInfo), typeof(System.Globalization.TextInfo),
            typeof(System.Globalization.SortVersion), typeof(Guid)
        };

        /// <summary>
        /// Matches by type name alone, so a file written by another framework version still loads.
        /// </summary>
        public override Type BindToType(string assemblyName, string typeName)
        {
            foreach (Type type in _allowed)
            {
                if (type.FullName == typeName)
                {
                    return type;
                }
            }
            throw new System.Runtime.Serialization.SerializationException("Unexpected type in substitution data: " + typeName);
        }
    }
}
