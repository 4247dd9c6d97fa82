/*
 * Maps a location file path to the companion note files stored beside it, and converts between
 * note kinds, file extensions and display names. A Notes instance keeps the location path in one
 * field, which the constructors set to a ".loc" path. Every instance query builds a file name or a
 * wildcard pattern from that path's folder and base name and then checks the file system. The Find
 * methods list the companion files, HasType and the GetAll methods turn those listings into the
 * kinds present, and GetAllNoteTagData packs them into NoteTagData entries. Static helpers derive
 * caption and thumbnail paths, read and write tab-separated caption files, and walk parent folders
 * for site note paths.
 */
using System;
using com.PrineRex.Shared.Location;
using com.PrineRex.Utilities;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Xml;

namespace com.PrineRex.FileLocation
{

	public partial class Notes
	{
        /// <summary>
        /// Members from None through ExportToExcel take consecutive values from zero. Every later
        /// member is an alias set to one of them, so an alias compares equal to its target, and
        /// switches here need only the main names. Inserting a new kind before ExportToExcel shifts
        /// the numeric value of every kind after it.
        /// </summary>
        public enum NoteType
        {
            None, Text, Calibration, Report, Sound, Drawing, HTML, Stats, Event, User, Photos,
            Audit, Graph, Videos, ExpResults, XMLForm,
            // Kinds the note views name that keep no file of their own here.
            CalibrationExplorer, CalibrationText, Experiment, Budget, Phase, Link, News, Calendar, External, SentData, Reading, ExportToExcel,
            // The names callers use, each on the kind it means.
            TEXT = Text, text = Text, TextNote = Text, NTTEXT = Text, UserNote_TEXT = Text,
            CALIBRATION = Calibration, CALIBRATIONTEXT = CalibrationText,
            drawing = Drawing, DrawingNote = Drawing, NDRAW = Drawing, UserNote_DRAW = Drawing,
            STATS = Stats, Statistics = Stats, TrendLog = Stats, NSTATS = Stats, UserNote_STATS = Stats,
            Events = Event, Graph_Events = Event, EventNote = Event, NEVENT = Event, UserNote_Event = Event,
            Photo = Photos, PHOTO = Photos, PhotoNote = Photos, NPHOTO = Photos, UserNote_PHOTO = Photos,
            GraphNote = Graph, GraphFile = Graph, NSITEGRAPH = Graph, UserNote_GRAPH = Graph,
            NVIDEO = Videos, SiteNote_video = Videos, NAUDIO = Sound, UserNote_SOUND = Sound,
            Results = ExpResults, FieldForm = Report, DataForm = XMLForm, NDATAFORM = XMLForm, UserNote_FormData = XMLForm, NCUSTOM = User,
            UserNote_Budget = Budget, UserNote_Phase = Phase, UserNote_LINK = Link, UserNote_NEWS = News, NCALENDAR = Calendar,
            NEXTERNAL = External, NSENTDATA = SentData, SiteNote_Reading = Reading, SiteNote_ExportToExcell = ExportToExcel
        };

        /// <summary>
        /// Leaves the path normalisation to Construct, so the stored path always ends up with a
        /// ".loc" extension.
        /// </summary>
        public Notes(string filename)
        {
            Construct(filename);
        }

        /// <summary>
        /// Derives the location path from a note file rather than a location file. Report and
        /// XMLForm names go to FieldFormManager.ExtractLocationName, and its result is stored
        /// without going through Construct. Photos paths keep everything before the first "_photo"
        /// and add ".loc". Any other kind, or a photo name with no marker after its first
        /// character, goes through Construct.
        /// </summary>
        public Notes(string filename, NoteType nt)
        {
            if (nt == NoteType.Report || nt== NoteType.XMLForm)
            {
                FieldFormManager ffm = new FieldFormManager();
                _locationname = ffm.ExtractLocationName(filename);
            }
            else if (nt == NoteType.Photos)
            {
                // The search runs on a lowercased copy, but Substring cuts the original string, so
                // the name keeps its case. For example, "C:\Site\Pump1_Photo3.jpg" gives
                // "C:\Site\Pump1" and then "C:\Site\Pump1.loc".
                int index = filename.ToLower().IndexOf("_photo");
                if (index > 0)
                {
                    _locationname = filename.Substring(0, index);
                    // Trim drops spaces that sat just before the "_photo" marker, so "Pump1
                    // _photo2.jpg" still maps to "Pump1.loc".
                    _locationname = _locationname.Trim() + ".loc";
                }
                else
                {
                    Construct(filename);
                }
            }
            else
            {
                Construct(filename);
            }
        }

        /// <summary>
        /// Returns the extension without a dot. The result is empty for None, Stats, Graph and
        /// every kind in the second enum list, and Path treats that empty result as meaning there
        /// is no single note file. User gives "*" so that Path builds a wildcard covering any
        /// extension.
        /// </summary>
        public static string GetExtension(Notes.NoteType nt)
        {
            string ext = "";
            switch (nt)
            {
                case NoteType.Text: ext = "txt"; break;
                case NoteType.Drawing: ext = "bmp"; break;
                case NoteType.Calibration: ext = "clx"; break;
                case NoteType.Sound: ext = "wav"; break;
                case NoteType.Report: ext = "rtf"; break;
                case NoteType.XMLForm: ext = "xml"; break;
                case NoteType.HTML: ext = "htm"; break;
                case NoteType.Event: ext = "evt"; break;
                case NoteType.Audit: ext = "lck"; break;
                case NoteType.Photos: ext = "jpg"; break;
                case NoteType.Videos: ext = "avi"; break;
                case NoteType.ExpResults: ext = "exp"; break;
                case NoteType.User: ext = "*"; break;
                default: break;
            }

            return ext;
        }
   
		/// <summary>
		/// Matches the whole extension against a fixed list, ignoring case, so a leading dot
		/// (".txt") gives None. It also accepts "cal" and "mp3", which GetExtension never produces,
		/// while "avi" and "*" map to None. Only some kinds round-trip: GetExtension(Calibration)
		/// is "clx", and that maps back to Calibration.
		/// </summary>
		public static NoteType GetNoteFromExtension(string extension)
		{
			NoteType nt = NoteType.None;
			string ext = extension.ToLower();

			if(ext.CompareTo("txt")==0)
			{
				nt = NoteType.Text;
			}
			else if(ext.CompareTo("bmp")==0)
			{
				nt = NoteType.Drawing;
			}
			else if(ext.CompareTo("jpg")==0)
			{
				nt = NoteType.Photos;
			}
			else if(ext.CompareTo("cal")==0)
			{
				nt = NoteType.Calibration;
			}
			else if (ext.CompareTo("clx") == 0)
			{
				nt = NoteType.Calibration;
			}
			else if(ext.CompareTo("wav")==0)
			{
				nt = NoteType.Sound;
			}
			else if(ext.CompareTo("mp3")==0)
			{
				nt = NoteType.Sound;
			}
			else if(ext.CompareTo("rtf")==0)
			{
				nt = NoteType.Report;
			}
			else if(ext.CompareTo("xml")==0)
			{
				nt = NoteType.XMLForm;
			}
			else if(ext.CompareTo("htm")==0)
			{
				nt = NoteType.HTML;
			}
			else if(ext.CompareTo("evt")==0)
			{
				nt = NoteType.Event;
			}
			else if(ext.CompareTo("lck")==0)
			{
				nt = NoteType.Audit;
			}
			else if(ext.CompareTo("exp")==0)
			{
				nt = NoteType.ExpResults;
			}
			
            return nt;
		}

        /// <summary>
        /// Resolves a display or type name in three stages, and the first match wins. First it
        /// tests prefixes of the lowercased name. Next it compares the name with the localized name
        /// of each kind from GetAllNoteTypes. Last it asks FieldFormManager whether the name is a
        /// form. Every English label from GetNoteDescription resolves back through the first stage,
        /// for example "Field Form(s)" to Report, "Custom Note(s)" to User and "Log Statistics" to
        /// Stats.
        /// </summary>
        public static NoteType GetNoteFromTypeName(string name)
        {
            string n = name.ToLower();
            // The tests are prefix tests, so "Textual" also counts as Text. Their order matters
            // where prefixes overlap: "exp" catches "Experiment" and also any other name starting
            // with those letters.
            if (n.IndexOf("text") == 0)
            {
                return NoteType.Text;
            }
         
            if (n.IndexOf("drawing") == 0)
            {
                return NoteType.Drawing;
            }
          
            if (n.IndexOf("calibration") == 0)
            {
                return NoteType.Calibration;
            }
          
            if (n.IndexOf("sound") == 0)
            {
                return NoteType.Sound;
            }
        
            if (n.IndexOf("audio") == 0)
            {
                return NoteType.Sound;
            }
           
            if (n.IndexOf("report") == 0)
            {
                return NoteType.Report;
            }

            if (n.IndexOf("field form") == 0)
            {
                return NoteType.Report;
            }

            if (n.IndexOf("data form") == 0)
            {
                return NoteType.XMLForm;
            }

            if (n.IndexOf("event") == 0)
            {
                return NoteType.Event;
            }

            if (n.IndexOf("photo") == 0)
            {
                return NoteType.Photos;
            }

            if (n.IndexOf("stats") == 0)
            {
                return NoteType.Stats;
            }

            if (n.IndexOf("user") == 0)
            {
                return NoteType.User;
            }

            if (n.IndexOf("custom") == 0)
            {
                return NoteType.User;
            }

            if (n.IndexOf("video") == 0)
            {
                return NoteType.Videos;
            }

            if (n.IndexOf("exp") == 0)
            {
                return NoteType.ExpResults;
            }

            // Unlike the tests above, this one matches anywhere in the name. That is what catches
            // "Log Statistics", since "statistics" does not start with "stats".
            if (n.IndexOf("statistics") >= 0)
            {
                return NoteType.Stats;
            }

            // The second stage compares names in upper case, so the comparison ignores case as the
            // prefix tests do.
            string uname = name.ToUpper();
            System.Collections.ArrayList types = GetAllNoteTypes();
            for (int i = 0; i < types.Count; i++)
            {
                NoteType nt = (NoteType)types[i];
                // The lookup key is the uppercased NoteName of each of the ten kinds that
                // GetAllNoteTypes returns. Only those kinds can be found in this stage.
                string tn = GlobalResources.Resource.NoteLookup(NoteName(nt).ToUpper(), "");
                if (tn.ToUpper().CompareTo(uname) == 0)
                {
                    return nt;
                }
            }

            // The third stage applies only when LocateSource returns a non-null path. An extension
            // containing "xml" means a data form, and any other extension is treated as a field
            // form.
            FieldFormManager ffm = new FieldFormManager();
            string form = ffm.LocateSource(name);
            if (form != null)
            {
                string ext = DirectoryRelated.GetExt(form);
                if (ext.ToLower().IndexOf("xml") >= 0)
                {
                    return NoteType.XMLForm;
                }

                return NoteType.Report;
            }

            return NoteType.None;
        }
		
        /// <summary>
        /// Sets the English label through independent checks, and kinds not listed keep an empty
        /// label. For any language other than English, the label is replaced by a lookup keyed
        /// "NOTE_" plus the uppercased NoteName. The English label is passed as the lookup's
        /// default. The method reads no instance state.
        /// </summary>
        public string GetNoteDescription(NoteType nt)
        {
            string desc = "";
            if(nt == NoteType.Calibration)
            {
                desc = "Calibration";
            }
            
            if(nt == NoteType.Drawing)
            {
                desc = "Drawing";
            }
           
            if(nt == NoteType.Event)
            {
                desc = "Event(s)";
            }

            if (nt == NoteType.Photos)
            {
                desc = "Photo(s)";
            }

            if (nt == NoteType.Videos)
            {
                desc = "Video(s)";
            }

            if (nt == NoteType.Report)
            {
                desc = "Field Form(s)";
            }

            if (nt == NoteType.XMLForm)
            {
                desc = "Data Form(s)";
            }

            if (nt == NoteType.Sound)
            {
                desc = "Audio";
            }

            if (nt == NoteType.Text)
            {
                desc = "Text";
            }

            if (nt == NoteType.User)
            {
                desc = "Custom Note(s)";
            }

            if (nt == NoteType.Stats)
            {
                desc = "Log Statistics";
            }

            if (nt == NoteType.ExpResults)
            {
                desc = "Experiment";
            }

            if (GlobalResources.Resource.SelectedLanguage != International.Languages.English)
            {
                desc = GlobalResources.Resource.NoteLookup("NOTE_" + NoteName(nt).ToUpper(), desc);
            }
            return desc;
        }

        public bool IsSite
        {
            set
            {
                _issite = value;
            }
            get
            {
                return _issite;
            }
        }

        /// <summary>
        /// Returns the same base name that the Find methods use as the file-name prefix for
        /// companion notes.
        /// </summary>
        public string ShortLocationName
        {
            get
            {
                return DirectoryRelated.GetLocationName(_locationname);
            }
        }

        public string FullLocationPath
        {
            get
            {
                return _locationname;
            }
        }

        /// <summary>
        /// Returns the name of the folder that holds the location file. For example, if
        /// GetPath("C:\Sites\North\Pump1.loc") gives "C:\Sites\North\", the trailing backslash is
        /// dropped and the text after the last backslash, "North", is returned.
        /// </summary>
        public string ShortSiteName
        {
            get
            {
                string path = DirectoryRelated.GetPath(_locationname);
                if (path.EndsWith("\\"))
                {
                    path = path.Substring(0, path.Length - 1);
                }
                int ind = path.LastIndexOf("\\");
                if (ind <= 0) ind = 0;
                path = path.Substring(ind + 1);
                return path;
            }
        }

        /// <summary>
        /// The site note sits in the same folder as the location file and is always named
        /// "site_note.loc". With no location set, the result is empty.
        /// </summary>
        public string GetSiteNoteName()
        {
            string siteloc = "";
            if (_locationname.Length > 0)
            {
                siteloc = DirectoryRelated.GetPath(_locationname) + "site_note.loc";
            }
            return siteloc;
        }
		
        /// <summary>
        /// Builds the single note path by swapping the location's extension. For "C:\S\Pump1.loc",
        /// Text gives "C:\S\Pump1.txt". Report gives "C:\S\Pump1*.rtf" and User gives
        /// "C:\S\Pump1.*"; both are wildcard patterns rather than file names. A kind with no
        /// extension gives an empty string.
        /// </summary>
        public string Path(NoteType n)
		{
			string path = "";
			string ext = GetExtension(n);
			
			if(ext.Length > 0)
			{	
				path = DirectoryRelated.RemoveExt(_locationname);
                // These kinds can have many files per location, so a "*" after the base name lets
                // the result match every one of them.
                if (n == NoteType.Report || 
                    n == NoteType.HTML ||
                    n == NoteType.XMLForm)
                {
                    path += "*";
                }
                path.Trim();
				path += ".";
				path += ext;
			}
			
			return path;
		}
		
        /// <summary>
        /// Returns false at once when no location is set. Stats and the multi-file kinds are
        /// answered from their own finders, and a null or empty listing means absent. Drawing
        /// checks both the older ".drw" file and the ".bmp" file. Every other kind checks that
        /// Path(n) exists. A kind with no branch and no extension returns false.
        /// </summary>
        public bool HasType(Notes.NoteType n)
        {
            if (_locationname.Length == 0) return false;
            string path;
            bool ret = false;
            string ext = GetExtension(n);

            if (NoteType.Stats == n)
            {
                return HasStats();
            }
          
            if (Notes.NoteType.Photos == n)
            {
                string[] ps = FindPhotoNotes();
                if (ps != null && ps.Length > 0) ret = true;
                return ret;
            }
            
            if (Notes.NoteType.Videos == n)
            {
                string[] vs = FindVideoNotes();
                if (vs != null && vs.Length > 0) ret = true;
                return ret;
            }
            
            if (Notes.NoteType.Graph == n)
            {
                string[] gs = FindGraphNotes();
                if (gs.Length > 0) ret = true;
                return ret;
            }
           
            if (Notes.NoteType.Report == n)
            {
                string[] rs = FindReportNotes();
                if (rs != null && rs.Length > 0) ret = true;
                return ret;
            }
            
            if (Notes.NoteType.XMLForm == n)
            {
                string[] rs = FindXMLFormNotes();
                if (rs != null && rs.Length > 0) ret = true;
                return ret;
            }

            if (Notes.NoteType.HTML == n)
            {
                string[] hs = FindResultsNotes();
                if (hs != null && hs.Length > 0) ret = true;
                return ret;
            }

            if (Notes.NoteType.User == n)
            {
                string[] us = FindUserNotes();
                if (us != null && us.Length > 0) ret = true;
                return ret;
            }
           
            if (Notes.NoteType.Drawing == n)
            {
                // Cutting the last four characters assumes the stored path ends in the
                // four-character ".loc" that Construct and the photo constructor add. For example,
                // "Pump1.loc" becomes "Pump1.drw".
                if (File.Exists(_locationname.Substring(0, _locationname.Length - 4) + ".drw"))
                {
                    ret = true;
                }
                if (File.Exists(_locationname.Substring(0, _locationname.Length - 4) + ".bmp"))
                {
                    ret = true;
                }
            }

            // Drawing also falls through to this check, so an existing ".bmp" at Path(Drawing)
            // counts. The check can only turn the result to true, never back to false.
            if (ext.Length > 0)
            {
                path = Path(n);
                if (path.Length > 0)
                {
                    if (File.Exists(path))
                    {
                        ret = true;
                    }
                }
            }

            return ret;
        }

        /// <summary>
        /// A missing or empty location file means no statistics. Otherwise the file is read as a
        /// Location, and more than two rows counts as having statistics. Any exception while
        /// reading gives false.
        /// </summary>
        public bool HasStats()
        {
            if (!File.Exists(_locationname)) return false;
            if (FileRelated.IsEmptyFile(_locationname)) return false;
            try
            {
                Location l = new Location();
                l.Read(_locationname);
                l.Close();
                if (l.NumRows > 2)
                {
                    return true;
                }
            }
            catch 
            {
            }
            return false;
        }

        /// <summary>
        /// Joins the lines from DataRelated.Statistics, each ending in CRLF, and can append an
        /// alarm section. The alarm section comes from a sibling ".lsx" XML file that has an
        /// ALARMDATA element under its root. A failure in the alarm part still returns the plain
        /// statistics. A failure before that, a missing or empty file, or null statistics all give
        /// null.
        /// </summary>
        public string GetStats()
        {
            if (!File.Exists(_locationname)) return null;
            if (FileRelated.IsEmptyFile(_locationname)) return null;
            try
            {
                Location location = new Location();
                DataTable t = location.SafeReadSingleDataTable(_locationname);
                string[] stats = DataRelated.Statistics(t);
                if (stats != null)
                {
                    string strdata = "";
                    foreach (string s in stats)
                    {
                        strdata += s;
                        strdata += "\r\n";
                    }

                    try
                    {
                        string altmarkname = DirectoryRelated.RemoveExt(_locationname) + ".lsx";
                        if (File.Exists(altmarkname))
                        {
                            XmlDocument doc = new XmlDocument();
                            doc.Load(altmarkname);
                            XmlNode node = doc.DocumentElement["ALARMDATA"];
                            if (node != null)
                            {
                                XmlDocument fragdoc = new XmlDocument();
                                // The element's inner XML is loaded as a document of its own, so
                                // it must have exactly one top-level element. Otherwise LoadXml
                                // throws, and the inner catch returns the statistics without the
                                // alarm section.
                                fragdoc.LoadXml(node.InnerXml);
                                StatisticsAlarmDecode salarm = new StatisticsAlarmDecode(fragdoc);
                                string cdata = salarm.FormatReadings();
                                strdata += "\r\n-----------------------------------------------\r\nSTEL and TWA data collected during log cycle.\r\n\r\n";
                                strdata += cdata;
                                strdata += "\r\n";
                                strdata += "NOTE: Percentages indicate the amount logged data used to calculate the TWA or STEL average. For example, a 50% after a 8-Hour TWA indicates only 4 hours of data was collected. A 100% means data was collected for the entire time period. For logs exceeding TWA and STEL duration, figures shown are last windowed time period.";
                            }
                        }
                    }
                    catch 
                    {
                    }
                    return strdata;
                }
            }
            catch 
            {
            }
            return null;
        }

        public string[] FindPhotoNotes()
        {
            // Lists the photos sorted with PhotoNoteSortMostRecent. Index-based callers such as
            // GetPhotoNote and GetAllNoteTagData see this order.
            return FindPhotoNotes(true);
        }

        /// <summary>
        /// Matches "&lt;base&gt;_photo*.*" in the location's folder. An empty folder part becomes
        /// "\", the root of the current drive. No location set, or any exception such as a missing
        /// folder, gives null.
        /// </summary>
        public string[] FindPhotoNotes(bool sort)
        {
            try
            {
                if (_locationname.Length == 0) return null;
                string str = DirectoryRelated.GetLocationName(_locationname) + "_photo*.*";
                string path = DirectoryRelated.GetPath(_locationname);
                if (path.Length == 0) path = "\\";
                string[] photos = Directory.GetFiles(path, str);
                if (photos != null)
                {
                    if (sort)
                    {
                        Array.Sort(photos, new PhotoNoteSortMostRecent());
                    }
                    return photos;
                }
            }
            catch
            {
            }
            return null;
        }

        public string[] FindExperimentNotes()
        {
            try
            {
                if (_locationname.Length == 0) return null;
                // Matches numbered experiment files such as "Pump1_exp2.exp", the names
                // GetNextExperimentPath creates. An empty location or any exception gives null.
                string str = DirectoryRelated.GetLocationName(_locationname) + "_exp*.exp";
                string path = DirectoryRelated.GetPath(_locationname);
                if (path.Length == 0) path = "\\";
                return Directory.GetFiles(path, str);
            }
            catch
            {
            }
            return null;
        }

        public string[] FindVideoNotes()
        {
            try
            {
                if (_locationname.Length == 0) return null;
                // Matches "<base>_video*.*", the names GetNextVideoPath creates. The same null
                // rules apply as for photos, and the result is not sorted.
                string str = DirectoryRelated.GetLocationName(_locationname) + "_video*.*";
                string path = DirectoryRelated.GetPath(_locationname);
                if (path.Length == 0) path = "\\";
                return Directory.GetFiles(path, str);
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Matches "&lt;base&gt;_graph*.bmp". This finder has no try block, so a missing folder
        /// raises an exception to the caller instead of returning null.
        /// </summary>
        public string[] FindGraphNotes()
        {
            if (_locationname.Length == 0) return null;
            string str = DirectoryRelated.GetLocationName(_locationname) + "_graph*.bmp";
            string path = DirectoryRelated.GetPath(_locationname);
            if (path.Length == 0) path = "\\";
            return Directory.GetFiles(path, str);
        }
        
        public string[] FindUserNotes()
        {
            try
            {
                // There is no empty-location check here. Whatever GetPath and GetLocationName do
                // with an empty path, any exception ends in null.
                string str = DirectoryRelated.GetLocationName(_locationname) + "_user*.*";
                return Directory.GetFiles(DirectoryRelated.GetPath(_locationname), str);
            }
            catch
            {
            }
            return null;
        }
        
        public string[] FindReportNotes()
        {
            try
            {
                // Matches every ".rtf" file whose name starts with the location's base name. The
                // text between the base name and the extension is the form name that
                // GetShortReportName extracts.
                string str = DirectoryRelated.GetLocationName(_locationname) + "*.rtf";
                return Directory.GetFiles(DirectoryRelated.GetPath(_locationname), str);
            }
            catch
            {
            }
            return null;
        }

        public string[] FindXMLFormNotes()
        {
            try
            {
                string str = DirectoryRelated.GetLocationName(_locationname) + "*.xml";
                return Directory.GetFiles(DirectoryRelated.GetPath(_locationname), str);
            }
            catch
            {
            }
            return null;
        }

        public string[] FindResultsNotes()
        {
            try
            {
                string str = DirectoryRelated.GetLocationName(_locationname) + "*.htm";
                return Directory.GetFiles(DirectoryRelated.GetPath(_locationname), str);
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Turns each form file name into its short form name. It removes the folder, then as many
        /// leading characters as the base name has, then the last four characters. For example,
        /// "C:\S\Pump1 Inspection.rtf" with base "Pump1" gives " Inspection", and unlike
        /// GetShortReportName the leading space is kept. No files, a null listing or any exception
        /// gives null.
        /// </summary>
        public string[] GetShortFormNames(bool xml)
        {
            try
            {
                string[] fileforms;
                if (xml)
                {
                    fileforms = FindXMLFormNotes();
                }
                else
                {
                    fileforms = FindReportNotes();
                }
                if (fileforms.Length > 0)
                {
                    string[] rnames = new string[fileforms.Length];
                    string locname = DirectoryRelated.GetLocationName(_locationname);
                    for (int i = 0; i < fileforms.Length; i++)
                    {
                        string rname = DirectoryRelated.RemovePath(fileforms[i]);
                        rname = rname.Remove(0, locname.Length);
                        rname = rname.Remove(rname.Length - 4, 4);
                        rnames[i] = rname;
                    }
                    return rnames;
                }
                else return null;
            }
            catch { return null; }
        }

        /// <summary>
        /// Uses the same trimming as GetShortFormNames, then trims spaces. The file name must start
        /// with the location's base name. There is no try block, so a name shorter than the base
        /// name plus four characters throws to the caller.
        /// </summary>
        public string GetShortReportName(string longname)
        {
            string locname = DirectoryRelated.GetLocationName(_locationname);
            string rname = DirectoryRelated.RemovePath(longname);
            rname = rname.Remove(0, locname.Length);
            rname = rname.Remove(rname.Length - 4, 4);
            return rname.Trim();
        }

        /// <summary>
        /// Short names of the ".htm" results files, trimmed the same way as form names and with
        /// spaces kept. No files or any error gives null.
        /// </summary>
        public string[] GetResultsNames()
        {
            try
            {
                string[] fileres = FindResultsNotes();
                if (fileres.Length > 0)
                {
                    string[] rnames = new string[fileres.Length];
                    string locname = DirectoryRelated.GetLocationName(_locationname);
                    for (int i = 0; i < fileres.Length; i++)
                    {
                        string rname = DirectoryRelated.RemovePath(fileres[i]);
                        rname = rname.Remove(0, locname.Length);
                        rname = rname.Remove(rname.Length - 4, 4);
                        rnames[i] = rname;
                    }
                    return rnames;
                }
                else return null;
            }
            catch { return null; }
        }

        /// <summary>
        /// Prefers the ".bmp" drawing at Path(Drawing). Failing that, it renders the older ".drw"
        /// vector file onto a white 240 by 320 bitmap. It returns null when neither file exists or
        /// when loading or parsing fails.
        /// </summary>
        public System.Drawing.Image GetDrawingNote()
        {
            System.Drawing.Image image = null;
            try
            {
                string dwpath = Path(NoteType.Drawing);

                // version 5.0 onwards .bmp
                if (File.Exists(dwpath))
                {
                    image = ImageRelated.Load(dwpath);
                    return image;
                }

                // version 4 .drw
                string dpath = dwpath.Substring(0, dwpath.Length - 4) + ".drw";
                if (File.Exists(dpath))
                {
                    image = new System.Drawing.Bitmap(240, 320);
                    Graphics g = Graphics.FromImage(image);
                    Brush b = new SolidBrush(Color.White);
                    g.FillRectangle(b, 0, 0, 240, 320);

                    FileStream fs = File.OpenRead(dpath);
                    BinaryReader br = new BinaryReader(fs);
                    
                    // check
                    for (int i = 0; i < 4; i++)
                    {
                        // ReadInt16 reads little-endian 16-bit values. The four header words must
                        // all be zero, or the IOException sends the whole call to the catch, which
                        // returns null.
                        int tag = br.ReadInt16();
                        if (tag != 0) throw new IOException("Unexpected file tag in .drw");
                    }

                    bool firstpoint = false;
                    int i1 = 0;
                    int j1 = 0;
                    // The file body is a run of (x, y) Int16 pairs, and a (0, 0) pair lifts the
                    // pen. The first point after a lift is drawn as a dot, and later points are
                    // joined to the point before. For example, (10,10) (20,10) (0,0) (5,5) gives a
                    // dot at 10,10, a line to 20,10, and a dot at 5,5. A trailing part-pair makes
                    // ReadInt16 throw, so the result is null.
                    while (fs.Position < fs.Length)
                    {
                        int i2 = br.ReadInt16();
                        int j2 = br.ReadInt16();
                        if (i2 == 0 && j2 == 0)
                        {
                            firstpoint = false;
                        }
                        else
                        {
                            if (firstpoint)
                            {
                                g.DrawLine(new Pen(Color.Black, 1.0f), i1, j1, i2, j2);
                            }
                            else
                            {
                                g.DrawEllipse(new Pen(Color.Black, 1.0f), i2, j2, 1, 1);
                            }
                            firstpoint = true;
                        }
                        // The previous point is updated even on a lift pair. This causes no stray
                        // line, because firstpoint is false until the next real point.
                        i1 = i2;
                        j1 = j2;
                    }
                    br.Close();
                    g.Dispose();
                }
                return image;
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Loads every photo fully into memory in the sorted order from FindPhotoNotes and pairs
        /// each one with its file's last write time. There is no try block, so a file that cannot
        /// be loaded throws to the caller.
        /// </summary>
        public PhotoNotePack[] GetPhotoNotes()
        {
            string[] photoPaths = FindPhotoNotes();
            
            PhotoNotePack[] photos = new PhotoNotePack[photoPaths.Length];
            for (int i = 0; i < photoPaths.Length; i++)
            {
                photos[i].image = ImageRelated.Load(photoPaths[i]);
                photos[i].timestamp = File.GetLastWriteTime(photoPaths[i]);
            }
            return photos;
        }
        
        public System.Drawing.Image[] GetGraphNotes()
        {
            // Loads the graph bitmaps in the order Directory.GetFiles returns them, with no
            // sorting.
            string[] graphPaths = FindGraphNotes();
            Image[] graphs = new Image[graphPaths.Length];
            for (int i = 0; i < graphPaths.Length; i++)
            {
                graphs[i] = ImageRelated.Load(graphPaths[i]);
            }
            return graphs;
        }
        
        /// <summary>
        /// The index counts into the sorted photo list, not the number in the file name. An index
        /// past the end gives null.
        /// </summary>
        public System.Drawing.Image GetPhotoNote(int i)
        {
            Image ret = null;
            string[] photoPaths = FindPhotoNotes();
            if (photoPaths.Length > 0 && i < photoPaths.Length)
            {
                ret = ImageRelated.Load(photoPaths[i]);
            }
            return ret;
        }

        /// <summary>
        /// Checks the same ten kinds as GetAllNoteTypes, in the same order, and keeps the ones
        /// present. Videos, Stats, Graph and HTML are never reported here.
        /// </summary>
        public ArrayList GetAllNotes()
        {
            ArrayList notes = new ArrayList();
            ArrayList notetypes = new ArrayList();
            notetypes.Add(NoteType.Text);
            notetypes.Add(NoteType.Calibration);
            notetypes.Add(NoteType.Drawing);
            notetypes.Add(NoteType.Event);
            notetypes.Add(NoteType.Photos);
            notetypes.Add(NoteType.Sound);
            notetypes.Add(NoteType.Report);
            notetypes.Add(NoteType.XMLForm);
            notetypes.Add(NoteType.ExpResults);
            notetypes.Add(NoteType.User);

            for (int i = 0; i < notetypes.Count; i++)
            {
                NoteType nt = (NoteType)notetypes[i];
                if (HasType(nt))
                {
                    notes.Add(nt);
                }
            }
            return notes;
        }

        /// <summary>
        /// This list also limits which kinds the localized-name stage of GetNoteFromTypeName can
        /// find.
        /// </summary>
        public static ArrayList GetAllNoteTypes()
        {
            ArrayList notetypes = new ArrayList();
            notetypes.Add(NoteType.Text);
            notetypes.Add(NoteType.Calibration);
            notetypes.Add(NoteType.Drawing);
            notetypes.Add(NoteType.Event);
            notetypes.Add(NoteType.Photos);
            notetypes.Add(NoteType.Sound);
            notetypes.Add(NoteType.Report);
            notetypes.Add(NoteType.XMLForm);
            notetypes.Add(NoteType.ExpResults);
            notetypes.Add(NoteType.User);
            return notetypes;
        }

        public System.Collections.ArrayList GetAllNoteTagData()
        {
            return GetAllNoteTagData(false);
        }

        /// <summary>
        /// Builds the display list in a fixed order. It starts with the present single-file kinds,
        /// then photos, field forms, custom notes, videos, statistics, calibration, experiments and
        /// data forms. With consolidation on, only the first photo and the first video are kept.
        /// For photos that is the first after sorting.
        /// </summary>
        public System.Collections.ArrayList GetAllNoteTagData(bool consolidatephotosandvideos)
        {
            System.Collections.ArrayList stds = new System.Collections.ArrayList();
            NoteTagData std;
            
            System.Collections.ArrayList singles = GetAllSingleNotes();
            if (singles.Count > 0)
            {
                for (int i = 0; i < singles.Count; i++)
                {
                    NoteType nt = (NoteType)singles[i];
                    std = new NoteTagData(nt, Path(nt), GetNoteDescription(nt), false);
                    stds.Add(std);
                }
            }

            // The counter is a sequence of steps, not a loop over alike items. Each value selects
            // one source, so the output order follows the counter from 0 to 7, not the order of
            // the checks in the body.
            for (int i = 0; i < 8; i++)
            {
                NoteType nt = NoteType.None;
                string[] rs = null;
                
                if (i == 0)
                {
                    rs = FindPhotoNotes();
                    if (consolidatephotosandvideos && rs != null)
                    {
                        if (rs.Length > 0)
                            rs = new string[] { rs[0] };
                    }
                    nt = NoteType.Photos;
                }
                
                if (i == 1)
                {
                    rs = FindReportNotes();
                    nt = NoteType.Report;
                }

                if (i == 7)
                {
                    rs = FindXMLFormNotes();
                    nt = NoteType.XMLForm;
                }

                if (i == 2)
                {
                    rs = FindUserNotes();
                    nt = NoteType.User;
                }

                if (i == 6)
                {
                    rs = FindExperimentNotes();
                    nt = NoteType.ExpResults;
                }

                if (i == 3)
                {
                    rs = FindVideoNotes();
                    if (consolidatephotosandvideos && rs != null)
                    {
                        if (rs.Length > 0)
                            rs = new string[] { rs[0] };
                    }
                    nt = NoteType.Videos;
                }
              
                if (rs != null)
                {
                    string fname = "";
                    for (int j = 0; j < rs.Length; j++)
                    {
                        // n is the position in the listing, counted from one, not the number in
                        // the file name. If photo1 and photo3 exist, they are labelled "Photo(s)1"
                        // and "Photo(s)2".
                        int n = j + 1;
                        // Form entries use the form name taken from the file name. Every other
                        // kind uses its description plus the counter.
                        if (nt == NoteType.Report  || nt==NoteType.XMLForm)
                        {
                            fname = GetShortReportName(rs[j]);
                        }
                        else
                        {
                            fname = GetNoteDescription(nt) + n.ToString();
                        }

                        std = new NoteTagData(nt, rs[j], fname, false);
                        stds.Add(std);
                    }
                }

                if (i == 4)
                {
                    if (HasStats())
                    {
                        // The statistics entry points at the location file itself, since the
                        // statistics are computed from it.
                        std = new NoteTagData(NoteType.Stats, _locationname, GetNoteDescription(NoteType.Stats), false);
                        stds.Add(std);
                    }
                }

                if (i == 5)
                {
                    if (HasType(NoteType.Calibration))
                    {
                        std = new NoteTagData(NoteType.Calibration, Path(NoteType.Calibration), GetNoteDescription(NoteType.Calibration), false);
                        stds.Add(std);
                    }
                }
            }
            return stds;
        }

        /// <summary>
        /// Wraps each kind from GetSimpleAddableNotes with Path(nt) and its description. For Photos
        /// and Videos that path is "&lt;base&gt;.jpg" or "&lt;base&gt;.avi", because Path adds "*"
        /// only for forms and HTML.
        /// </summary>
        public System.Collections.ArrayList GetSimpleAddableNoteTagData()
        {
            System.Collections.ArrayList stds = new System.Collections.ArrayList();
            NoteTagData std;
            System.Collections.ArrayList singles = GetSimpleAddableNotes();
            if (singles.Count > 0)
            {
                for (int i = 0; i < singles.Count; i++)
                {
                    NoteType nt = (NoteType)singles[i];
                    std = new NoteTagData(nt, Path(nt), GetNoteDescription(nt), false);
                    stds.Add(std);
                }
            }
            return stds;
        }

        /// <summary>
        /// Covers the four kinds that keep at most one file per location. GetAllNoteTagData puts
        /// these first.
        /// </summary>
        public ArrayList GetAllSingleNotes()
        {
            ArrayList notes = new ArrayList();
            ArrayList notetypes = new ArrayList();
            notetypes.Add(NoteType.Text);
            notetypes.Add(NoteType.Drawing);
            notetypes.Add(NoteType.Event);
            notetypes.Add(NoteType.Sound);
            for (int i = 0; i < notetypes.Count; i++)
            {
                NoteType nt = (NoteType)notetypes[i];
                if (HasType(nt))
                {
                    notes.Add(nt);
                }
            }
            return notes;
        }

        /// <summary>
        /// A single-file kind is offered only while it is absent. Photos, videos, custom notes and
        /// both form kinds are always offered, because they can hold many files.
        /// </summary>
        public ArrayList GetAddableNotes()
        {
            ArrayList notes = new ArrayList();
            if (!HasType(Notes.NoteType.Sound))
                notes.Add(NoteType.Sound);

            if (!HasType(Notes.NoteType.Text))
                notes.Add(NoteType.Text);

            notes.Add(NoteType.Photos);

            notes.Add(NoteType.Videos);

            if (!HasType(Notes.NoteType.Event))
                notes.Add(NoteType.Event);

            if (!HasType(Notes.NoteType.Drawing))
                notes.Add(NoteType.Drawing);

            notes.Add(NoteType.User);
            notes.Add(NoteType.Report);
            notes.Add(NoteType.XMLForm);
            return notes;
        }

        /// <summary>
        /// Like GetAddableNotes, but each offer also depends on a platform capability flag. Drawing
        /// is offered only in the pro edition, and custom notes and forms are never offered.
        /// </summary>
        public ArrayList GetSimpleAddableNotes()
        {
            ArrayList notes = new ArrayList();
            if (PlatformCapabilities.AudioAllowed && !HasType(Notes.NoteType.Sound))
                notes.Add(NoteType.Sound);

            if (!HasType(Notes.NoteType.Text))
                notes.Add(NoteType.Text);

            if (PlatformCapabilities.CameraAllowed)
                notes.Add(NoteType.Photos);

            if (PlatformCapabilities.VideoAllowed)
                notes.Add(NoteType.Videos);

            if (!HasType(Notes.NoteType.Event))
                notes.Add(NoteType.Event);

            if (PlatformCapabilities.IsProEdition())
            {
                if (!HasType(Notes.NoteType.Drawing))
                    notes.Add(NoteType.Drawing);
            }

            return notes;
        }

        /// <summary>
        /// Kinds not listed with true, including None and every kind in the second enum list,
        /// return false. Aliases resolve to their target's case because they share its value.
        /// </summary>
        public static bool IsNoteDeletable(Notes.NoteType nt)
        {
            bool ret = false;
            switch (nt)
            {
                case Notes.NoteType.Text: ret = true; break;
                case Notes.NoteType.Calibration: break;
                case Notes.NoteType.Report: ret = true; break;
                case Notes.NoteType.XMLForm: ret = true; break;
                case Notes.NoteType.Sound: ret = true; break;
                case Notes.NoteType.Drawing: ret = true; break;
                case Notes.NoteType.HTML: break;
                case Notes.NoteType.Stats: break;
                case Notes.NoteType.Event: ret = true; break;
                case Notes.NoteType.User: ret = true; break;
                case Notes.NoteType.Photos: ret = true; break;
                case Notes.NoteType.Audit: break;
                case Notes.NoteType.Graph: ret = true; break;
                case Notes.NoteType.Videos: ret = true; break;
                case Notes.NoteType.ExpResults: ret = true; break;
            }
            return ret;
        }

        /// <summary>
        /// This table matches IsNoteDeletable except that ExpResults has no case, so experiment
        /// results count as deletable but not editable.
        /// </summary>
        public static bool IsNoteEditable(Notes.NoteType nt)
        {
            bool ret = false;
            switch (nt)
            {
                case Notes.NoteType.Text: ret = true; break;
                case Notes.NoteType.Calibration: break;
                case Notes.NoteType.Report: ret = true; break;
                case Notes.NoteType.XMLForm: ret = true; break;
                case Notes.NoteType.Sound: ret = true; break;
                case Notes.NoteType.Drawing: ret = true; break;
                case Notes.NoteType.HTML: break;
                case Notes.NoteType.Stats: break;
                case Notes.NoteType.Event: ret = true; break;
                case Notes.NoteType.User: ret = true; break;
                case Notes.NoteType.Photos: ret = true; break;
                case Notes.NoteType.Audit: break;
                case Notes.NoteType.Graph: ret = true; break;
                case Notes.NoteType.Videos: ret = true; break;
            }
            return ret;
        }

        /// <summary>
        /// Removes the text from the last "_photo" up to the next dot, so "C:\S\Pump1_photo3.jpg"
        /// becomes "C:\S\Pump1.jpg" and keeps the photo's extension. The search is case-sensitive.
        /// A path with no marker, or no dot after it, comes back unchanged.
        /// </summary>
        public static string PhotoNoteRootLocation(string pn)
        {
            try
            {
                int index = pn.LastIndexOf("_photo");
                if (index < 0) return pn;

                int photo_end = pn.IndexOf('.', index);
                if (photo_end < 0) return pn;

                return pn.Remove(index, photo_end - index);
            }
            catch 
            {
            }
            return pn;
        }

        /// <summary>
        /// Parses the digits between the last "_photo", which is six characters long, and the last
        /// dot. For example, "Pump1_photo12.jpg" gives 12. A marker missing or at the very start,
        /// or text that is not an integer, gives -1.
        /// </summary>
        public static int GetPhotoNumber(string pn)
        {
            int index = pn.LastIndexOf("_photo");
            if (index > 0)
            {
                try
                {
                    int index2 = pn.LastIndexOf(".");
                    return Int32.Parse(pn.Substring(index + 6, index2 - index - 6));
                }
                catch
                {
                }
            }
            return -1;
        }
      
        /// <summary>
        /// Numbers the new photo one above the highest number found. Names that do not parse are
        /// skipped, and gaps are not reused. With photo1 and photo4 present, the result is
        /// "&lt;folder&gt;&lt;base&gt;_photo5.&lt;ext&gt;", and with no photos it is photo1.
        /// </summary>
        public string GetNextPhotoPath(string ext)
        {
            string[] photos = FindPhotoNotes();

            int maxindex = 0;
            for (int i = 0; i < photos.Length; i++)
            {
                int index = photos[i].LastIndexOf("_photo");
                if (index > 0)
                {
                    int val = 0;
                    try
                    {
                        int index2 = photos[i].LastIndexOf(".");
                        val = Int32.Parse(photos[i].Substring(index + 6, index2 - index - 6));
                        if (val > maxindex) maxindex = val;
                    }
                    catch
                    {
                    }
                }
            }
            maxindex++;

            string path = DirectoryRelated.GetPath(_locationname);
            return (path + DirectoryRelated.GetLocationName(_locationname) + "_photo" + maxindex.ToString() + "." + ext);
        }

        /// <summary>
        /// Follows the same rule as GetNextPhotoPath. "_video" is also six characters, so the same
        /// offset isolates the number.
        /// </summary>
        public string GetNextVideoPath(string ext)
        {
            string[] videos = FindVideoNotes();

            int maxindex = 0;
            for (int i = 0; i < videos.Length; i++)
            {
                int index = videos[i].LastIndexOf("_video");
                if (index > 0)
                {
                    int val = 0;
                    try
                    {
                        int index2 = videos[i].LastIndexOf(".");
                        val = Int32.Parse(videos[i].Substring(index + 6, index2 - index - 6));
                        if (val > maxindex) maxindex = val;
                    }
                    catch
                    {
                    }
                }
            }
            maxindex++;

            string path = DirectoryRelated.GetPath(_locationname);
            return (path + DirectoryRelated.GetLocationName(_locationname) + "_video" + maxindex.ToString() + "." + ext);
        }

        public static string CaptionPathFromPhoto(string path)
        {
            // For example, "Pump1_photo3.jpg" maps to "Pump1_caption3.CAP". The replacement is
            // case-sensitive.
            return DirectoryRelated.ChangeExt(path, "CAP").Replace("_photo", "_caption");
        }

        public static string ThumbnailPathFromVideo(string path)
        {
            // For example, "Pump1_video3.avi" maps to "Pump1_thumbnail3.THM".
            return DirectoryRelated.ChangeExt(path, "THM").Replace("_video", "_thumbnail");
        }

        public static string CaptionPathFromVideo(string path)
        {
            // Video captions use the "VID" extension. This keeps "Pump1_caption3.VID" apart from
            // the caption of photo 3, "Pump1_caption3.CAP".
            return DirectoryRelated.ChangeExt(path, "VID").Replace("_video", "_caption");
        }

        /// <summary>
        /// Accepts either a photo path or a caption path. The file is UTF-16 text in the form
        /// written by WritePhotoCaption: the caption, then optionally a tab and a timestamp. The
        /// text before the first tab is returned and the second field is parsed. A missing file or
        /// any error gives "" with MinValue.
        /// </summary>
        public static string  GetPhotoCaption(string path, out DateTime timestamp)
        {
            timestamp = DateTime.MinValue;
            try
            {
                string cappath = path;
                if (!path.ToLower().Contains("_caption"))
                {
                    cappath = CaptionPathFromPhoto(path);
                }

                if (File.Exists(cappath))
                {
                    string cap = FileRelated.ReadTextFromFile(cappath, System.Text.Encoding.Unicode);
                    string[] s = cap.Split('\t');
                    if (s.Length > 1)
                    {
                        try
                        {
                            timestamp = DateTime.Parse(s[1]);
                        }
                        catch
                        {
                            timestamp = DateTime.MinValue;
                        }
                        return s[0];
                    }
                    else
                    {
                        return cap;
                    }
                }
            }
            catch 
            {
            }
            return "";
        }

        /// <summary>
        /// Uses the same caption format as GetPhotoCaption, but derives the path with the "VID"
        /// caption extension.
        /// </summary>
        public static string GetVideoCaption(string path, out DateTime timestamp)
        {
            timestamp = DateTime.MinValue;
            try
            {
                string cappath = path;
                if (!path.ToLower().Contains("_caption"))
                {
                    cappath = CaptionPathFromVideo(path);
                }

                if (File.Exists(cappath))
                {
                    string cap = FileRelated.ReadTextFromFile(cappath, System.Text.Encoding.Unicode);
                    string[] s = cap.Split('\t');
                    if (s.Length > 1)
                    {
                        try
                        {
                            timestamp = DateTime.Parse(s[1]);
                        }
                        catch
                        {
                            timestamp = DateTime.MinValue;
                        }
                        return s[0];
                    }
                    else
                    {
                        return cap;
                    }
                }
            }
            catch
            {
            }
            return "";
        }
        
        /// <summary>
        /// Loads the video's thumbnail. A thumbnail wider or taller than 200 pixels is scaled down
        /// with ScaleToMax to at most 150 by 150, saved back as JPEG in its place, and the scaled
        /// copy is returned. Later calls then load the small file. A missing thumbnail or any error
        /// gives null, and the caller owns the returned image.
        /// </summary>
        public static Image GetVideoThumbnail(string vpath)
        {
            try
            {   
                string thumbpath = ThumbnailPathFromVideo(vpath);
                if (File.Exists(thumbpath))
                {
                    Bitmap bm = ImageRelated.Load(thumbpath);
                    if (bm.Width > 200 || bm.Height > 200)
                    {
                        Image ti = ImageRelated.ScaleToMax(bm, 150, 150, 4);
                       
                        // The loaded bitmap is released before its file is deleted and rewritten.
                        bm.Dispose();

                        FileInfo fi = new FileInfo(thumbpath);
                        // Clears attributes such as read-only so that the following Delete can
                        // succeed.
                        fi.Attributes = FileAttributes.Normal;
                        if (fi.Exists)
                        {
                            fi.Delete();
                        }

                        ti.Save(thumbpath, ImageFormat.Jpeg);
                        return ti;
                    }
                    else
                    {
                        return bm;
                    }
                }
            }
            catch 
            {
            }
            return null;
        }

        /// <summary>
        /// The given path is used as the caption file only when it contains "_caption" and its
        /// extension contains "cap". Anything else is treated as a photo path and mapped to its
        /// caption. Any old file is deleted, then the text is written as UTF-16. The method returns
        /// the writer's result, or false on an exception.
        /// </summary>
        public static bool WritePhotoCaption(string path, string data, DateTime timestamp)
        {
            try
            {
                string cappath = path;
                string ext = DirectoryRelated.GetExt(cappath);
                if (ext.Length == 0 || 
                    !ext.ToLower().Contains("cap") || 
                    !path.ToLower().Contains("_caption"))
                {
                    cappath = CaptionPathFromPhoto(path);
                }
                
                FileInfo fi = new FileInfo(cappath);
                if (fi.Exists)
                {
                    fi.Delete();
                }

                // MinValue means no timestamp, so no tab is written. GetPhotoCaption then returns
                // the whole text and MinValue. A round trip needs FormatDateTime's output to parse
                // with DateTime.Parse.
                if (timestamp != DateTime.MinValue)
                {
                    data += "\t";
                    data += StringRelated.FormatDateTime(timestamp);
                }
                return FileRelated.WriteTextFile(cappath, data, false, System.Text.Encoding.Unicode);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Works like WritePhotoCaption, but the path is kept only when its extension contains
        /// "vid" and it contains "_caption".
        /// </summary>
        public static bool WriteVideoCaption(string path, string data, DateTime timestamp)
        {
            try
            {
                string cappath = path;
                string ext = DirectoryRelated.GetExt(cappath);
                if (ext.Length == 0 ||
                    !ext.ToLower().Contains("vid") ||
                    !path.ToLower().Contains("_caption"))
                {
                    cappath = CaptionPathFromVideo(path);
                }

                FileInfo fi = new FileInfo(cappath);
                if (fi.Exists)
                {
                    fi.Delete();
                }

                if (timestamp != DateTime.MinValue)
                {
                    data += "\t";
                    data += StringRelated.FormatDateTime(timestamp);
                }

                return FileRelated.WriteTextFile(cappath, data, false, System.Text.Encoding.Unicode);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Always writes JPEG data to the ".THM" thumbnail path, replacing any earlier file. The
        /// caller keeps ownership of the image.
        /// </summary>
        public static bool WriteVideoThumbnail(string path, Image data)
        {
            try
            {
                string cappath = ThumbnailPathFromVideo(path);
                
                FileInfo fi = new FileInfo(cappath);
                if (fi.Exists)
                {
                    fi.Delete();
                }

                data.Save(cappath, ImageFormat.Jpeg);
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Numbers the new experiment one above the highest found. The marker "_exp" is four
        /// characters, so "Pump1_exp2.exp" yields 2 and the next path is
        /// "&lt;folder&gt;Pump1_exp3.exp".
        /// </summary>
        public string GetNextExperimentPath()
        {
            string ext = GetExtension(NoteType.ExpResults);
            string[] exps = FindExperimentNotes();

            int maxindex = 0;
            for (int i = 0; i < exps.Length; i++)
            {
                int index = exps[i].LastIndexOf("_exp");
                if (index > 0)
                {
                    int val = 0;
                    try
                    {
                        int index2 = exps[i].LastIndexOf(".");
                        val = Int32.Parse(exps[i].Substring(index + 4, index2 - index - 4));
                        if (val > maxindex) maxindex = val;
                    }
                    catch
                    {
                    }
                }
            }
            maxindex++;

            string path = DirectoryRelated.GetPath(_locationname);
            return (path + DirectoryRelated.GetLocationName(_locationname) + "_exp" + maxindex.ToString() + "." + ext);
        }

        /// <summary>
        /// Any path containing "site_note" is labelled "Site: " plus the last folder name of
        /// GetParentPath(path), and any failure there gives "Site: Error". Other paths are named by
        /// StringRelated.SensibleSiteAndLocationName.
        /// </summary>
        public static string GetSensibleNoteNameFromPath(string path)
        {
            if (path.ToLower().IndexOf("site_note") >= 0)
            {
                try
                {
                    // site note
                    string profilepath = DirectoryRelated.GetParentPath(path);
                    profilepath = "Site: " + DirectoryRelated.GetLastPath(profilepath);
                    return profilepath;
                }
                catch 
                {
                }
                return "Site: Error";
            }
            else
            {
                return StringRelated.SensibleSiteAndLocationName(path);
            }
        }

        /// <summary>
        /// Returns candidate site note paths, nearest folder first, without checking whether any of
        /// them exist. If GetParentPath returns the containing folder, "C:\Data\North\Pump1.loc"
        /// gives "C:\Data\North\site_note.loc" and then "C:\Data\site_note.loc", and the walk stops
        /// at "C:\".
        /// </summary>
        public static string[] GetSiteNotePaths(string locname)
        {
            ArrayList paths = new ArrayList();
            string sitepath = DirectoryRelated.GetPath(locname);
            // The location's own folder is included only when its parent folder is not named
            // "garrelio".
            if (DirectoryRelated.GetLastPath(DirectoryRelated.GetParentPath(locname)).ToLower().IndexOf("garrelio") < 0)
            {
                paths.Add(sitepath + "site_note.loc");
            }

            // Up to five parent folders are checked. The walk stops at a "my documents" or
            // "garrelio" folder, or at a root of three characters or fewer such as "C:\", and
            // that stopping folder is not added.
            int maxup = 6;
            // maxup starts at 6 and is decremented before each test, so the body runs at most six
            // times. The walk can therefore add up to six parent folders.
            do
            {
                sitepath = DirectoryRelated.GetParentPath(sitepath);
                string lastpath = DirectoryRelated.GetLastPath(sitepath);
                if (lastpath.ToLower().IndexOf("my documents") >= 0)
                {
                    sitepath = null;
                }
                else if (lastpath.ToLower().IndexOf("garrelio") >= 0)
                {
                    sitepath = null;
                }
                else if (sitepath.Length <= 3)
                {
                    sitepath = null;
                }

                if (sitepath != null)
                {
                    // GetParentPath may return a folder without a trailing backslash. Adding one
                    // keeps "site_note.loc" from being joined onto the folder name.
                    if (!sitepath.EndsWith("\\")) sitepath += "\\";
                    paths.Add(sitepath + "site_note.loc");
                }

            } while (--maxup > 0 && sitepath != null);

            string[] p = new string[paths.Count];
            for (int i = 0; i < paths.Count; i++)
            {
                p[i] = (string)paths[i];
            }

            return p;
        }

        /// <summary>
        /// Wraps each candidate path in a Notes instance through the one-argument constructor,
        /// whether or not the file exists. Any exception gives null instead of a partial array.
        /// </summary>
        public static Notes[] GetSiteNotes(string locname)
        {
            try
            {
                string[] paths = GetSiteNotePaths(locname);
                Notes[] notes = new Notes[paths.Length];
                int n = 0;

                foreach (string path in paths)
                {
                    notes[n++] = new Notes(path);
                }

                return notes;
            }
            catch 
            {
            }
            return null;
        }

// Privates
        private bool _issite=false;
        /// <summary>
        /// Holds the full path of the location file. It stays empty until a constructor sets it,
        /// and several methods treat the empty value as having no notes.
        /// </summary>
        private string _locationname="";
		
        /// <summary>
        /// Normalises to a ".loc" path. A name with no dot gets ".loc" added ("Pump1" becomes
        /// "Pump1.loc"). A name that has a dot but contains no ".loc" has its extension replaced
        /// ("Pump1.txt" becomes "Pump1.loc"). The ".loc" test is case-sensitive.
        /// </summary>
        private void Construct(string filename)
        {
            if (filename.IndexOf('.') < 0)
                filename += ".loc";
            
            if (filename.IndexOf(".loc") < 0)
            {
                filename = DirectoryRelated.RemoveExt(filename);
                filename += ".loc";
            }
            _locationname = filename;
        }

	}

}
