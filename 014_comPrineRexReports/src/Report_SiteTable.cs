/*
 * Builds a report element that writes a summary of one or more sites into an IARGDocument. Its
 * settings live in a serializable Report_SiteTable_Storage, which Save writes with BinaryFormatter
 * after an int element code and Load reads back through ReportDataBinder. RenderTo first collects
 * site paths, either from the site list or from note paths found under each location. For each
 * site it then writes a heading, a summary table for site sources, and the note kinds whose flags
 * are set, updating PercentComplete as it goes.
 */
using System;
using System.Collections.Generic;

namespace com.PrineRex.Reports
{
    using System.IO;
    using System.Collections.Specialized;
    using System.Data;

    using com.PrineRex.DocumentInterface;
    using com.PrineRex.FileLocation;
    using com.PrineRex.Utilities;


    /// <summary>
    /// Every public field is part of the binary-serialized form, so renaming or retyping one
    /// changes which saved report data can be loaded. The four bools choose which note kinds
    /// RenderTo writes for each site.
    /// </summary>
    [Serializable]
    public class Report_SiteTable_Storage : IReportData
    {
        public string headline;
        public string sitepath;
        public bool textnotes = false;
        public bool wordnotes = false;
        public bool photonotes = false;
        public bool drawingnotes = false;

        #region IReportData Members
        public void Strip()
        {
        }

        public string HeadLine
        {
            get { return headline; }
            set { headline = value; }
        }

        public string DataPath
        {
            get { return  sitepath; }
            set { sitepath = value; }
        }
        #endregion
    }



    public class Report_SiteTable : IReportElement
    {
        LicenseType _licensemode;
        /// <summary>
        /// Set by RenderTo before each site is rendered and read through PercentComplete; it stays
        /// 0 until rendering starts.
        /// </summary>
        private int _percent;
        private Report_SiteTable_Storage _storage = new Report_SiteTable_Storage();

        #region IReportElement Members

        public IReportData Storage
        {
            get
            {
                return _storage;
            }
        }

        public LicenseType LicenseMode
        {
            get
            {
                return _licensemode;
            }
            set
            {
                _licensemode = value;
            }
        }
        #endregion

        public Report_SiteTable()
        {
        }

        /// <summary>
        /// Sets only the headline and note flags; sitepath stays null until a caller sets it
        /// through Storage.DataPath, and RenderTo passes that value to the Site lookups.
        /// </summary>
        public Report_SiteTable(string headline, bool textnotes, bool photonotes, bool drawingnotes, bool wordnotes)
        {
            _storage.headline = headline;
            _storage.textnotes = textnotes;
            _storage.wordnotes = wordnotes;
            _storage.photonotes = photonotes;     
            _storage.drawingnotes = drawingnotes;
        }

        #region IReportElement Members

        public ReportElements ElementCode
        {
            get
            {
                return (ReportElements.SiteTable);
            }
        }

        /// <summary>
        /// The binder limits deserialization to types in the com.PrineRex namespaces; without it
        /// any serializable type in the stream could be created.
        /// </summary>
        public void Load(FileStream fs)
        {
            // Reads only the serialized storage, so the stream must already be positioned after
            // the int element code that Save writes in front of it.
            System.Runtime.Serialization.Formatters.Binary.BinaryFormatter f = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            f.Binder = new ReportDataBinder();
            _storage = (Report_SiteTable_Storage)f.Deserialize(fs);
        }

        public void Save(FileStream fs)
        {
            // The element code goes first and the storage object directly after it in the same
            // stream; the writer is not disposed, which would also close the FileStream.
            BinaryWriter bw = new BinaryWriter(fs);
            bw.Write((int)ElementCode);

            System.Runtime.Serialization.Formatters.Binary.BinaryFormatter f = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            f.Serialize(fs, _storage);
        }

        public void RenderTo(IARGDocument doc)
        {
            // Each site table starts on a new page, and the headline heading is skipped when the
            // headline is empty.
            doc.ForcePageBreak();
            if (_storage.HeadLine.Length > 0)
            {
                doc.AddHeading(_storage.HeadLine, FontType.head1);
            }
            // For a site source the site list comes straight from sitepath; for any other source,
            // site paths are derived from the note files found under each location.
            Site.DataSourceType type = Site.SourceType(this.Storage.DataPath);
            StringCollection loclist = Site.LocationList(this.Storage.DataPath);
            StringCollection sites = new StringCollection();
            if (type == Site.DataSourceType.Site)
            {
                Site.SiteList(_storage.sitepath, ref sites);
            }
            else
            {
                foreach (string site in loclist)
                {
                    string[] notn = Notes.GetSiteNotePaths(site);
                    if (notn != null)
                    {
                        // Note paths are taken from last to first, and everything from a
                        // case-insensitive match of "site_note.loc" onward is cut off, so
                        // "C:\Data\North\Site_Note.loc" becomes "C:\Data\North\".
                        for (int i = notn.Length - 1; i >= 0; i--)
                        {
                            string str = notn[i];
                            string el = "site_note.loc";
                            int ine = str.ToLower().IndexOf(el);
                            if (ine >= 0)
                            {
                                str = str.Remove(ine);
                            }
                            sites.Add(str);
                        }
                    }
                }
            }

            for (int siten = 0; siten < sites.Count; siten++)
            {
                // Progress is the share of sites already finished: with 4 sites it reads 0, 25, 50
                // and 75 as each one starts, so it does not reach 100 inside this loop.
                float pi = 100 * ((float)siten / sites.Count);
                _percent = (int)pi;
                string nam = Site.SiteName(_storage.DataPath, sites[siten]);

                Site sit = new Site(sites[siten], null);
                sit.DateFormat = Site.DateSpanFormats.SingleLine;
                string name = "";
                // The level-two heading joins the names of this site and of every site before it,
                // each followed by a space; with sites named A, B and C, the third heading is
                // "Site: A B C ". The level-three headings use only this site's own name.
                for (int h = 0; h <= siten; h++)
                {
                    name += Site.SiteName(_storage.DataPath, sites[h]);
                    name += " ";
                }
                if (name.Length == 0) name = nam;

                doc.AddHeading("Site: " + name, FontType.head2);

                DataTable[] dtt;

                // A summary table is built only for site sources; any exception while creating or
                // splitting it drops the table, and the notes below are still written.
                if(type == Site.DataSourceType.Site)
                {
                    try
                    {
                        dtt = DataRelated.SplitTable(sit.CreateTable(-1, null), 2, 5);

                    }
                    catch
                    {
                        dtt = null;
                    }
                    
                }
                else
                {
                    dtt = null;
                }
                if(dtt != null && dtt.Length > 0)
                {
                    doc.AddHeading("Site Summary Table: " + nam, FontType.head3);
                    float[] bb = new float[2] { 2f, 2f };
                    foreach(System.Data.DataTable t in dtt)
                    {
                        if(t != null)
                        {
                            doc.AddTable(t, bb, "");
                            doc.AddParagraphBreak();
                        }
                    }
                }
                
                // Note files of all four kinds are looked up for every site, but each kind is
                // written only when its flag is set, in the fixed order text, photos, drawings,
                // field forms.
                string[] txtnotes = Notes.FindSiteNotes(sites[siten], ".txt");
                string[] photonotes = Notes.FindSiteNotes(sites[siten], ".jpg");
                string[] drawingnotes = Notes.FindSiteNotes(sites[siten], ".drw");
                string[] wordnotes = Notes.FindSiteNotes(sites[siten], ".rtf");

                foreach (string path in txtnotes)
                {
                    if (_storage.textnotes)
                    {
                        RenderNotes(path, Notes.NoteType.Text, doc, nam);
                    }
                }

                foreach (string path in photonotes)
                {
                    if (_storage.photonotes)
                    {
                        doc.AddHeading("Site Photo " + nam, FontType.head3);
                        doc.AddImage(path, false);
                        doc.AddParagraphBreak();
                    }
                }

                foreach (string path in drawingnotes)
                {
                    if (_storage.drawingnotes)
                    {
                        RenderNotes(path, Notes.NoteType.Drawing, doc, nam);
                    }
                }
                foreach (string path in wordnotes)
                {
                    if(_storage.wordnotes)
                    {
                        doc.AddSectionFile(path, "Site Field Form " + nam, FontType.head3);
                    }
                }
            }
        }

        /// <summary>
        /// Handles only Text and Drawing; any other type writes nothing. An empty text note adds
        /// nothing, while a drawing note always gets its heading and adds the image only when
        /// GetDrawingNote returns one.
        /// </summary>
        public void RenderNotes(string path, FileLocation.Notes.NoteType type, IARGDocument doc, string shortname)
        {
            Notes n = new Notes(path);
            string note = "";
            if (Notes.NoteType.Text == type)
            {
                if (n.HasType(Notes.NoteType.Text))
                {
                    note = n.GetNoteAsString(type);
                    if (note.Length > 0)
                    {
                        doc.AddSection(note, "Site Text Note " + shortname, FontType.head3);
                    }
                }
            }

            if (Notes.NoteType.Drawing == type)
            {
                if (n.HasType(Notes.NoteType.Drawing))
                {
                    doc.AddHeading("Site Drawing " + shortname, FontType.head3);
                    System.Drawing.Image b = n.GetDrawingNote();
                    if (b != null)
                    {
                        doc.AddImage(b);
                        doc.AddParagraphBreak();
                    }
                }
            }
        }
        #endregion


        #region IReportElement Members

        public string Name
        {
            get
            {
                return "Data: Site Summary";
            }
        }

        public string Description
        {
            get
            {
                // With text and photo notes chosen, nt becomes "Text Notes, Photo Notes, ".
                // Trimming and dropping the last comma leave "Text Notes, Photo Notes", and the
                // result ends "Site Text Notes, Photo Notes will also be included."
                string txt = "A table summarizing all Locations within the Site and its sub-sites will be included in your report. ";
                string nt = "";
                if(_storage.textnotes)
                {
                    nt += "Text Notes, ";
                }
                if(_storage.photonotes)
                {
                    nt += "Photo Notes, ";
                }
                if (_storage.drawingnotes)
                {
                    nt += "Drawing Notes, ";
                }
                if(_storage.wordnotes)
                {
                    nt += "Field Forms, ";
                }

                if(nt.Length > 0)
                {
                    nt = nt.Trim();
                    if(nt.EndsWith(","))
                    {
                        nt = nt.Substring(0, nt.Length - 1);
                    }

                    txt += "Site ";
                    txt += nt;
                    txt += " will also be included.";
                }  
                return txt;
            }
        }

        /// <summary>
        /// Only the headline is substituted, in place in the storage field, so a later Save or
        /// RenderTo sees the substituted text.
        /// </summary>
        public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
        {
            subs.Process(ref _storage.headline, mode);

        }

        public int PercentComplete
        {
            get
            {
                return _percent;
            }
        }
        #endregion
    }

    /// <summary>
    /// Restricts deserialized report data to the program's own types.
    /// </summary>
    internal sealed class ReportDataBinder : System.Runtime.Serialization.SerializationBinder
    {
        /// <summary>
        /// Only names starting with "com.PrineRex." are resolved; a second try uses just the simple
        /// assembly name so data from another assembly version still loads.
        /// </summary>
        public override Type BindToType(string assemblyName, string typeName)
        {
            Type type = null;
            // The prefix test is on the whole type name, so a generic type such as a System list
            // of program types fails here even when its arguments would pass IsProgramType.
            if (typeName != null && assemblyName != null && typeName.StartsWith("com.PrineRex.", StringComparison.Ordinal))
            {
                type = Type.GetType(typeName + ", " + assemblyName, false);
                if (type == null)
                {
                    type = Type.GetType(typeName + ", " + new System.Reflection.AssemblyName(assemblyName).Name, false);
                }
            }
            // A type that was not resolved, or whose namespace, element type or generic arguments
            // fall outside com.PrineRex, stops deserialization with a SerializationException
            // instead of returning null.
            if (type == null || !IsProgramType(type))
            {
                throw new System.Runtime.Serialization.SerializationException("Unexpected type in report data: " + typeName);
            }
            return type;
        }

        /// <summary>
        /// Arrays, pointers and by-ref types are judged by their element type, recursively, so a
        /// jagged array of a program type passes. A type with no namespace fails, and so does one
        /// in the namespace com.PrineRex itself, since the test needs the trailing dot. Generic
        /// types also need every type argument to pass.
        /// </summary>
        private static bool IsProgramType(Type type)
        {
            if (type.HasElementType)
            {
                return IsProgramType(type.GetElementType());
            }
            if (type.Namespace == null || !type.Namespace.StartsWith("com.PrineRex.", StringComparison.Ordinal))
            {
                return false;
            }
            if (type.IsGenericType)
            {
                foreach (Type arg in type.GetGenericArguments())
                {
                    if (!IsProgramType(arg))
                    {
                        return false;
                    }
                }
            }
            return true;
        }
    }
}
