using System;
using System.Data;
using System.IO;
using System.Collections;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Xml;
using System.Runtime.InteropServices;
using com.PrineRex.Shared.Location;

namespace com.PrineRex.Utilities
{
	public class MenuManager
	{
		protected Menu _themenu;
		protected MenuStrip _themenustrip;

        EventHandler _viewreadinghandler;
        EventHandler _viewallhandler;
        public EventHandler ViewReadingHandler
        {
            set { _viewreadinghandler = value; }
        }
        public EventHandler ViewAllHandler
        {
            set { _viewallhandler = value; }
        }


		private ArrayList _ids = new ArrayList();
		private ArrayList _chans = new ArrayList();
		private ArrayList _names = new ArrayList();
		private ArrayList _types = new ArrayList();
		private ArrayList _enabled = new ArrayList();
		public MenuManager(MenuStrip themenu)
		{
		    _themenustrip = themenu;
		}
        public MenuManager(Menu themenu)
        {
		    _themenu = themenu;
		}
		/// <summary>
		/// A depth-first search by case-insensitive prefix, returning the first match, so "View"
		/// also matches a later item such as "Viewer" if no earlier one matches.
		/// </summary>
		public MenuItem FindMenu(string search, Menu.MenuItemCollection items)
		{
			foreach (MenuItem m in items)
			{
				if (m.Text.ToLower().StartsWith(search.ToLower()))
					return m;
				if (m.MenuItems != null)
				{
					if (m.MenuItems.Count > 0)
					{
						MenuItem ans = FindMenu(search, m.MenuItems);
						if (ans != null)
							return ans;
					}
				}
			}
			return null;
		}
		/// <summary>
		/// The clicked text is compared exactly with the labels built in UpdateViewParameters. The
		/// command toggles the channel, disabling it when it is enabled, and an unknown label or a
		/// bad number gives an empty string.
		/// </summary>
		public string InterpretMenuAction(string menutext)
		{
			try
			{

				for (int i=0; i < _names.Count; i++)
				{
					if (((string)_names[i]).CompareTo(menutext) == 0)
					{
						String probeid = (string)_ids[i];
						String channel = (string)_chans[i];
						String en = (string)_enabled[i];
						int pid = Int32.Parse(probeid);
						int chn = Int32.Parse(channel);
						Parameters p = new Parameters();
						p.Add("channel", chn);
						p.Add("probeid", pid);
						
						String c = "";
						if (en.ToLower().CompareTo("true") == 0)
							c = Function.Encode("Probe", "DisableChannel", p);
						else
							c = Function.Encode("Probe", "EnableChannel", p);

						return c;
					}
				}
				return "";
			}
			catch
			{
				return "";
			}
		}
		
		public void UpdateViewParameters(string xml)
		{
			try
			{
				_ids.Clear();
				_chans.Clear();
				_names.Clear();
				_enabled.Clear();
				_types.Clear();

				XmlDocument XMLResponse = new XmlDocument();
				XMLResponse.LoadXml(xml);
				foreach (XmlNode xvalue in XMLResponse.DocumentElement.ChildNodes)
				{
					// Each child node must carry the parameter, channel, probeid and enabled
					// attributes; a missing one throws, and the empty catch below leaves the lists
					// half filled and the menu unchanged.
					string name = xvalue.Attributes["parameter"].Value;
					string chan = xvalue.Attributes["channel"].Value;
					_chans.Add(chan);
					string probeid = xvalue.Attributes["probeid"].Value;
					_ids.Add(probeid);
					string enabled = xvalue.Attributes["enabled"].Value;
					_enabled.Add(enabled);
					// Every channel gets the same type, so a menu label looks like "Temp
					// (IQ410.3)" for parameter Temp on probe 3.
					string ctype = "IQ410";
					_types.Add(ctype);
					string rname = name;
					rname = rname + " (" + ctype + "." + probeid  + ")"; 
					// The five lists are filled in step, so index i refers to the same channel in
					// each; InterpretMenuAction depends on that alignment.
					_names.Add(rname);

				}
				// With the MenuStrip constructor _themenu is null, and the strip is updated
				// instead.
				if (_themenu == null)
				{
					UpdateStripView();
					return;
				}
				MenuItem view = FindMenu("View", _themenu.MenuItems);
				view.MenuItems.Clear();

				MenuItem viewall = new MenuItem();
				viewall.Text = "View All";
				// Both handlers must be set before this runs; binding a null delegate's Invoke
				// throws, and the view menu is then left cleared.
				viewall.Click += new EventHandler(_viewallhandler.Invoke);
				view.MenuItems.Add(viewall);

				// Add separator
				MenuItem m = new MenuItem();
				m.Text = "-";
				view.MenuItems.Add(m);

				for(int i=0; i < _names.Count; i++)
				{
					String s = (string)_names[i];
					m = new MenuItem();
					m.Text = s;
					// Boolean.Parse accepts only "true" or "false" in any case, so any other
					// enabled value stops the menu build partway.
					m.Checked = Boolean.Parse((string)_enabled[i]);
					m.Click += new EventHandler(_viewreadinghandler.Invoke);
					view.MenuItems.Add(m);
				}

			}
			catch
			{
			}

		}

        private void UpdateStripView()
        {
            ToolStripMenuItem view = FindStripMenu("View", _themenustrip.Items);
            view.DropDownItems.Clear();
            ToolStripMenuItem viewall = new ToolStripMenuItem("View All");
            viewall.Click += new EventHandler(_viewallhandler.Invoke);
            view.DropDownItems.Add(viewall);
            view.DropDownItems.Add(new ToolStripSeparator());
            for (int i = 0; i < _names.Count; i++)
            {
                ToolStripMenuItem m = new ToolStripMenuItem((string)_names[i]);
                m.Checked = Boolean.Parse((string)_enabled[i]);
                m.Click += new EventHandler(_viewreadinghandler.Invoke);
                view.DropDownItems.Add(m);
            }
        }

        private ToolStripMenuItem FindStripMenu(string search, ToolStripItemCollection items)
        {
            foreach (ToolStripItem t in items)
            {
                ToolStripMenuItem m = t as ToolStripMenuItem;
                if (m == null)
                    continue;
                if (m.Text.ToLower().StartsWith(search.ToLower()))
                    return m;
                ToolStripMenuItem ans = FindStripMenu(search, m.DropDownItems);
                if (ans != null)
                    return ans;
            }
            return null;
        }

        public void CustomizeMenus(string xml)
        {
        }
 

	}

    public class DocumentsManager
    {
        string _path = "";

        public DocumentsManager()
        {
            WolfPaths wp = new WolfPaths();
            _path = wp.DocumentsFolder;
            try
            {
                if (!Directory.Exists(_path))
                {
                    Directory.CreateDirectory(_path);
                }
            }
            catch
            {
            }
        }

        public string Path
        {
            get
            {
                return _path;
            }
        }
        public void DeleteFile(string path)
        {
            try
            {
                File.Delete(path);
            }
            catch
            {
            }
        }
        public bool AddToDocuments(string path, string sub)
        {
            try
            {
                // The sub argument must start with a separator because none is added between _path
                // and sub; _path itself is expected to end with one.
                string deskpath = _path + sub +  "\\" + DirectoryRelated.RemovePath(path);
                File.Copy(path, deskpath, true);

                return true;
            }
            catch
            {
                return false;
            }

        }
    }
    public class WolfErrorLog
    {
        public enum ErrorMessageLevel
        {
            Debug,
            Warn,
            Fatal,
            Error,
            Info = Debug
        }
        public enum LogMessageLevel
        {
            ErrorsOnly,
            Debug,
            Diagnostic = Debug
        }
        LogMessageLevel _loglevel;
        string _filename = "ws.txt";
        string _system = "Unknown";
        int _cleaner = 1000;
        System.Collections.Hashtable _timinghash = new System.Collections.Hashtable();

        public WolfErrorLog(LogMessageLevel level, string filename, string system)
        {
            _loglevel = level;
            _filename = filename;
            _system = system;
        }
        public void CleanUp()
        {
            try
            {
                // The backup name assumes the name ends in ".txt"; without it Replace changes
                // nothing and the move onto the same name fails.
                string bkpath = _filename.Replace(".txt", "_bk.txt");
                if (bkpath != _filename && File.Exists(bkpath))
                    File.Delete(bkpath);
                File.Move(_filename, bkpath);
            }
            catch
            {
            }
        }
        public void AutoCleanUp()
        {
            try
            {
                FileInfo f = new FileInfo(_filename);
                // At more than 20000 bytes the log is moved aside, replacing any earlier backup.
                if (f.Length > 20000)
                    CleanUp();
             }
            catch
            {
            }

        }
        public LogMessageLevel LogLevel
        {
            set
            {
                _loglevel = value;
            }
        }

        public void Log(ErrorMessageLevel level, string message, Exception ex)
        {
            string result = message;
            if (ex != null)
            {
                result = result + ex.Message;
            }
            if (_loglevel == LogMessageLevel.Debug)
            {
                result = result + ":";
                if (ex != null)
                {
                    result = result + ex.StackTrace;
                }
            }
            if (ex != null)
            {
                if (ex.InnerException != null)
                {
                    result = result + ex.InnerException.ToString();
                }
            }
            Log(level, result);
        }
        public void Log(ErrorMessageLevel level, string message, int data)
        {
            string newmessage = message + " Data= [" + data.ToString() + "]";
            // A message with braces is used as a format string with data as {0}; otherwise the
            // value is appended, for example "Count Data= [5]".
            if (message.Contains("{") && message.Contains("}"))
            {
                newmessage = String.Format(message, data);
            }
            Log(level, newmessage);
        }
        public void Log(ErrorMessageLevel level, string message, double data)
        {
            // Unlike the int overload, this always formats, so unbalanced braces throw a
            // FormatException here, outside any catch.
            string newmessage = String.Format(message, data);
            Log(level, newmessage);
        }
        public void Log(ErrorMessageLevel level, string message)
        {
            try
            {
                if ((level == ErrorMessageLevel.Debug) && (_loglevel == LogMessageLevel.ErrorsOnly))
                {
                    return;
                }

                // Roughly every 1000 written lines the file size is checked; a debug line dropped
                // by the level check above does not count.
                if (--_cleaner < 0)
                {
                    AutoCleanUp();
                    _cleaner = 1000;
                }
                string text = StringRelated.EnumName(level);
                text = text + ": @" + DateTime.Now.ToString("dd-MMM HH:mm:ss");
                text = text + " (" + _system + ") ";
                text = text + message;
                text = text + "\r\n";
                FileRelated.WriteTextFile(_filename, text, true);
            }
            catch
            {
            }
        }
        public void StartTimingEvent(string name)
        {
            if (_loglevel != LogMessageLevel.Debug)
            {
                return;
            }
            int tickCount = Environment.TickCount;
            if (_timinghash.Contains(name))
            {
                _timinghash[name] = tickCount;
                return;
            }
            _timinghash.Add(name, tickCount);
        }
        public void FinishTimingEvent(string label)
        {
            if (_loglevel != LogMessageLevel.Debug)
            {
                return;
            }
            int tdif = 0;
            try
            {
                if (_timinghash.Contains(label) == true)
                {
                    int stime = (int)_timinghash[label];
                    int endtime = Environment.TickCount;
                    // TickCount wraps about every 24.9 days, and int subtraction still gives the
                    // right difference across one wrap. An unknown label gives 0.
                    tdif = endtime - stime;
                }
            }
            catch
            {
            }
            if (_loglevel == LogMessageLevel.Debug)
            {
                string warn = " (TIMING!)";
                // Times above 2000 ms get the OVER marker; the conditional variant logs only
                // those.
                if (tdif > 2000)
                {
                    warn = warn + " >> OVER! ";
                }
                Log(ErrorMessageLevel.Debug, label + " : " + tdif.ToString() + warn);
            }
        }

        public void FinishConditionalTimingEvent(string label)
        {
            if (_loglevel != LogMessageLevel.Debug)
            {
                return;
            }
            int tdif = 0;
            try
            {
                if (_timinghash.Contains(label) == true)
                {
                    int stime = (int)_timinghash[label];
                    int endtime = Environment.TickCount;
                    tdif = endtime - stime;
                }
            }
            catch
            {
            }
            if (_loglevel == LogMessageLevel.Debug)
            {
                string warn = " (TIMING!)";
                if (tdif > 2000)
                {
                    warn = warn + " >> OVER! ";
                    Log(ErrorMessageLevel.Debug, label + " : " + tdif.ToString() + warn);
                }
            }
        }

    }

#if UTILITIES_EVENTS // com.PrineRex.FileLocation.Events is used instead
	public class Events
	{
		private string[] _textlines;
		public string[] Lines 
		{
			get { return _textlines;}
		}
		private string _filename = "";
		private DataTable _table = new DataTable("Events");
		 
		public Events(string filename)
		{
			_filename = filename;
			if (filename == null || filename.Length == 0 || !File.Exists(filename))
			{
				Load(null);
				return;
			}
			FileStream fs = File.OpenRead(_filename);
			Load(fs);
		}
		public Events(Stream fs)
		{
			_filename = "";
			Load(fs);
		}

		public void AddItem(DateTime tm, string s)
		{
			try
			{
				object[] values = new object[2];
				values[0] = tm;
				values[1] = s;
				Table.Rows.Add(values);
			}
			catch
			{
			}
		
		}
		
		public DataTable Table
		{
			get { return _table; }
			set { _table = value; }
		}

		public bool Save()
		{
			try
			{
				if (_filename == null || _filename.Length == 0)
					return false;
				// The old file is set to Normal before deletion so that a read-only file can still
				// be replaced; OpenWrite then starts from an empty file.
				if (File.Exists(_filename))
				{
					FileInfo fi = new FileInfo(_filename);
					fi.Attributes = FileAttributes.Normal;
					fi.Delete();
				}
				FileStream fs = File.OpenWrite(_filename);
				BinaryWriter bw = new BinaryWriter(fs);
				// Foreach event
				foreach(DataRow dr in _table.Rows)
				{
                    byte tag = 100;
                    bw.Write(tag);

                    // The first column holds whatever AddItem or Load stored, so it goes through
                    // text and is parsed back to a date before being written.
                    DateTime dt = Parser.AutoDate(dr[0].ToString());
                    FileUtils.WriteTime(bw, dt);

                    char[] txt = ((string)dr[1]).ToCharArray();
                    // The length is cast to short, so text longer than 32767 characters overflows
                    // into a wrong or negative length, and Load cannot read that file back.
                    short txtlen = (short)txt.Length;
                    bw.Write(txtlen);
                    bw.Write(txt, 0, txt.Length);
				}
				// Only the stream is closed, and only on success; if a row throws, the file is
				// left open and partly written.
				fs.Close();
				return true;
			}
			catch
			{
				return false;
			}

		}

		// Should load in the data so that it can be used in the datagrid
		public bool Load(Stream fs)
		{
			// Load adds the two columns every time it runs, so it is meant to run once per
			// instance; a second call on the same table throws a duplicate column error.
			_table.TableName = "Events: " + StringRelated.SensibleLocationName(_filename);
			_table.Columns.Add("Date/Time");
			_table.Columns.Add("Event");
			// A null stream leaves an empty table with its columns set up, and Lines stays null
			// rather than becoming an empty array.
			if (fs == null)
				return true;

            ArrayList al = new ArrayList();

			try
			{
				BinaryReader br = new BinaryReader(fs);
				// One values array is reused for every row; DataRowCollection.Add copies the items
				// into the new row, so reusing it does not alias earlier rows.
				object[] values = new object[2];
				// Events are stored back to back as a one-byte tag, a time, then text; reading
				// stops only when the stream position reaches its length, so any short record
				// throws and Load returns false.
				while(fs.Position < fs.Length)
				{
                    byte tag = br.ReadByte();
                    if( tag != 100 && tag != 101)
                    {
                        throw( new Exception("Unknown tag"));
                    }
                    // Tag 100 is the format Save writes; tag 101 is read but never written here,
                    // and it also changes how the time is read.
                    bool istm = tag == 101;
                    DateTime t = FileUtils.ReadTime(br, istm);
                    int txtlen=0;
					string s = "";
                    if (istm)
                    {
                        // It is a sensible time
                        byte b1 = br.ReadByte();
                        byte b2 = br.ReadByte();
                        // For tag 101 the length is two bytes, high byte first, so bytes 0x01 0x2C
                        // give 1*256 + 44 = 300 characters, each read as one byte.
                        txtlen = b1*256 + b2;
                        for (int i = 0; i < txtlen; i++)
                        {
                            byte c = br.ReadByte();
                            s = s + ((char)c).ToString();
                        }
                    }
                    else
                    {
                        // For tag 100 the length is a little-endian Int16 counted in characters,
                        // matching the short that Save writes ahead of the text.
                        txtlen = br.ReadInt16();
					    s = new string(br.ReadChars(txtlen));
                    }
					
					values[0] = t;
					values[1] = s; 
                    /// Form this into the thing we shall use
                    string extext = StringRelated.FormatDateTime(t) + " " + s;
                    al.Add(extext);
					
					_table.Rows.Add(values);
				}
				br.Close();

                // Lines is filled only after every record has been read, so a failed read leaves
                // it null even though rows before the error are already in the table.
                _textlines = new string[al.Count];
                for (int i = 0; i < al.Count; i++)
                {
                    _textlines[i] = (string)al[i];
                }
				return true;
			}
			catch
			{
				return	false;
			}
		}
		
	}
#endif
    public class ExternalPhotoVideoManager
    {
        public enum ImageMode
        {
            Photo,
            Video
        }
        public struct WolfPictureInfo
        {
            public string path;
            public DateTime date;
            public string sizeinfo;
        }
        public class WolfPictureSort : IComparer
        {
            int IComparer.Compare(object x, object y)
            {
                WolfPictureInfo xi = (WolfPictureInfo)x;
                WolfPictureInfo yi = (WolfPictureInfo)y;
                // The comparison is reversed so that Sort puts the newest files first.
                if (xi.date < yi.date)
                {
                    return 1;
                }
                if (xi.date > yi.date)
                {
                    return -1;
                }
                return 0;
            }
        }
        public ExternalPhotoVideoManager()
        {
        }

        /// <summary>
        /// Subfolders are searched before the files in this folder, and an unreadable folder throws
        /// to the caller, ending the whole search.
        /// </summary>
        public static void Find(DirectoryInfo di, ref ArrayList photolist, ImageMode mode)
        {
            // Find all subdirectories
            foreach (DirectoryInfo subDirectory in di.GetDirectories())
            {
                if ((subDirectory.Attributes & FileAttributes.Directory) == FileAttributes.Directory)
                {
                    Find(subDirectory, ref photolist, mode);
                }
            }
            if (mode == ImageMode.Photo)
            {
                var files = di.GetFiles("*.jpg");
                foreach (var file in files)
                {
                    WolfPictureInfo wpi =  new WolfPictureInfo();
                    wpi.path = file.FullName;
                    wpi.date = file.LastWriteTime;
                    // The size is shown in mebibytes to two places, so 3145728 bytes shows as
                    // "3.00".
                    double fsize = file.Length/ 1048576.0;
                    wpi.sizeinfo = fsize.ToString("N2");
                    photolist.Add(wpi);
                }
            }
            if (mode == ImageMode.Video)
            {
                var files = di.GetFiles("*.wmv");
                foreach (var file in files)
                {
                    WolfPictureInfo wpi = new WolfPictureInfo();
                    wpi.path = file.FullName;
                    wpi.date = file.LastWriteTime;
                    double fsize = file.Length / 1048576.0;
                    wpi.sizeinfo = fsize.ToString("N2");
                    photolist.Add(wpi);
                }
                files = di.GetFiles("*.mov");
                foreach (var file in files)
                {
                    WolfPictureInfo wpi =  new WolfPictureInfo();
                    wpi.path = file.FullName;
                    double fsize = file.Length / 1048576.0;
                    wpi.sizeinfo = fsize.ToString("N2");
                    wpi.date = file.LastWriteTime;
                    photolist.Add(wpi);
                }
            }
        }
        public static ArrayList GetCameraCardImageFiles(ImageMode mode)
        {
            ArrayList photolist = new ArrayList();
     
            DriveInfo[] allDrives = DriveInfo.GetDrives();
            foreach (DriveInfo d in allDrives)
            {
                if (d.DriveType == DriveType.Removable && d.IsReady)
                {
                    Find(d.RootDirectory, ref photolist, mode);
                }
            }
            photolist.Sort(new WolfPictureSort());
            return (photolist);

        }

    }
    public class FieldFormManager
    {
        string _path = "";
        string _formextension = ".rtf";
        string _xmlformextension = ".xml";
        string _tmpformextension = ".tmp";

        public FieldFormManager()
        {
            WolfPaths wp = new WolfPaths();
            _path = wp.FieldFormsFolder;
        }
        public string TempForm(string name)
        {
            return (_path + name + _tmpformextension);
        }
        public void HideForm(string path)
        {
            string dirpath = DirectoryRelated.GetPath(path);
            string sname = DirectoryRelated.RemovePath(path);
            // A hidden form has "_" put in front of its file name in the same folder; this assumes
            // GetPath keeps the trailing separator.
            string newsname = dirpath + "_" + sname;
            try
            {
                FileInfo dest = new FileInfo(path);
                dest.Attributes = FileAttributes.Normal;
                File.Move(path, newsname);
            }
            catch
            {
            }
        }
        public void ShowForm(string path)
        {
            string dirpath = DirectoryRelated.GetPath(path);
            string sname = DirectoryRelated.RemovePath(path);
            // An empty file name throws here, outside the try.
            if (sname[0] == '_')
                sname = sname.Substring(1);
            string newsname = dirpath + sname;
            try
            {
                FileInfo dest = new FileInfo(path);
                dest.Attributes = FileAttributes.Normal;
                File.Move(path, newsname);
                FileInfo finfo = new FileInfo(newsname);
                // Shown and added forms are marked read-only, which is why delete, hide and show
                // first reset the attributes to Normal.
                finfo.Attributes = FileAttributes.ReadOnly;
            }
            catch
            {
            }
        }

        public bool AddForm(string path)
        {
            string formname = DirectoryRelated.RemoveExt(DirectoryRelated.RemovePath(path));
            string destpath = _path + formname + _formextension;
            try
            {
                File.Copy(path, destpath, true);
                FileInfo dest = new FileInfo(destpath);
                dest.Attributes = FileAttributes.ReadOnly;
                return true;
            }
            catch
            {
                return false;
            }
        }
        public static bool IsHidden(string path)
        {
            string hpath = DirectoryRelated.RemovePath(path);
            if (hpath[0] == '_')
                return (true);
            return (false);
        }
        /// <summary>
        /// XML forms come before RTF forms in the result. With hideforms, names that start with "_"
        /// are left out, and any IO error gives null.
        /// </summary>
        public string[] GetPaths(bool hideforms, bool includexml)
        {
            string[] rtfpaths;
            string[] xmlpaths;

            try
            {
                rtfpaths = System.IO.Directory.GetFiles(_path, "*" + _formextension);
                xmlpaths = System.IO.Directory.GetFiles(_path, "*" + _xmlformextension);
                ArrayList al = new ArrayList();
                if (includexml)
                {
                    foreach (string s in xmlpaths)
                    {
                        string localname = DirectoryRelated.RemovePath(s);
                        if ((!hideforms) || (localname[0] != '_'))
                            al.Add(s);
                    }
                }
                foreach (string s in rtfpaths)
                {
                    string localname = DirectoryRelated.RemovePath(s);
                    if ((!hideforms) || (localname[0] != '_'))
                        al.Add(s);
                }
                return (StringRelated.ArrayListToStringArray(al));
            }
            catch
            {
                return null;
            }

        }
        // Get just the names without the prepended path or extension
        public string[] GetNames(bool hideforms, bool includexml)
        {
            try
            {
                string[] fullpaths = GetPaths(hideforms, includexml);
                string[] names = new string[fullpaths.Length];
                for (int i = 0; i < fullpaths.Length; i++)
                {
                    names[i] = DirectoryRelated.RemovePath(fullpaths[i]);
                    names[i] = DirectoryRelated.RemoveExt(names[i]);
                }

                return names;

            }
            catch
            {
                return null;
            }
        }
        public void DeleteFile(string path)
        {
            try
            {
                FileInfo fi = new FileInfo(path);
                fi.Attributes = FileAttributes.Normal;
                fi.Delete();
            }
            catch
            {
            }
        }

        // The path of the output reports from the Templates
        public static string MakeReportName(string loc, string shortname, string reportext)
        {
            string m = DirectoryRelated.RemoveExt(loc);
            if (shortname.IndexOf(".") >= 0)
            {
                shortname = DirectoryRelated.RemoveExt(shortname);
            }
            return (m + " " + shortname + reportext);
        }
        public string LocateSource(string path)
        {
            try
            {
                // Paths and names are read in two separate directory scans with the same flags, so
                // index i matches only while the folder does not change between them.
                string[] p = GetPaths(false, true);
                string[] n = GetNames(false, true);
                for (int i = 0; i < n.Length; i++)
                {
                    // The first form whose name appears anywhere in the path wins, so a short name
                    // can match inside a longer one.
                    if (path.ToLower().IndexOf(n[i].ToLower()) >= 0)
                    {
                        return (p[i]);
                    }
                }
            }
            catch
            {
            }
            return null;
        }
        public string ExtractLocationName(string path)
        {
            try
            {
                GetPaths(true, true);
                string[] n = GetNames(true, true);
                for (int i = 0; i < n.Length; i++)
                {
                    int ind = path.ToLower().IndexOf(n[i].ToLower());
                    if (ind >= 0)
                    {
                        // The text before the form name becomes the location, so "Site A
                        // Daily.rtf" with form Daily gives "Site A.loc".
                        string loc = path.Substring(0, ind).Trim();
                        loc = loc + ".loc";
                        return (loc);
                    }
                }
            }
            catch
            {
            }
            return null;
        }

    }
    public class Parameters
    {
        private string _list = "";
        public string List
        {
            get { return _list; }
        }
        public Parameters()
        {
        }
        public void Add(string name, int d)
        {
            // Values are inserted without XML escaping, so a string holding "<" or "&" makes the
            // command invalid.
            _list = _list + "<parameter name = \"";
            _list = _list + name;
            _list = _list + "\">";
            _list = _list + d.ToString();
            _list = _list + "</parameter>";

        }
        public void Add(string name, double d)
        {
            _list = _list + "<parameter name = \"";
            _list = _list + name;
            _list = _list + "\">";
            // double.ToString follows the current culture and may use a comma as the decimal
            // point.
            _list = _list + d.ToString();
            _list = _list + "</parameter>";

        }
        public void Add(string name, string d)
        {
            _list = _list + "<parameter name = \"";
            _list = _list + name;
            _list = _list + "\">";
            _list = _list + d;
            _list = _list + "</parameter>";

        }
        public void Add(string name, bool d)
        {
            _list = _list + "<parameter name = \"";
            _list = _list + name;
            _list = _list + "\">";
            _list = _list + d;
            _list = _list + "</parameter>";

        }
    }
    public class Function
    {
		public Function()
		{
		}
		public static string Encode(string classname, string functionname, Parameters p)
		{
			string cmd = "<command function=\"";
			cmd = cmd + classname;
			cmd = cmd + ".";
			cmd = cmd + functionname;
			cmd = cmd + "\">";
			if(p != null)
				cmd = cmd + p.List;
			cmd = cmd + "</command>";
			return(cmd);
		}

	}

    public class Response
    {
        private bool _iserror = false;
        private bool _isok = false;
        private System.Collections.Specialized.NameValueCollection _nvc = null;
        private string _structdatatext = null;
        private System.Xml.XmlNode _structdata = null;
        private string[] _csvdata = null;
        public static Response GenericOKResponse(string sub)
        {
            return(new Response("<RESPONSE from=\"" + sub + "\" status=\"OK\"></RESPONSE>"));
        }

        string _errormsg = "";
        public Response()
        {
            _errormsg = "No reponse from system.";
            _iserror = true;
        }
        public Response(string message, bool iserror)
        {
            _errormsg = message;
            _iserror = iserror;
        }

        public Response(string x)
        {
            try
            {

                XmlDocument XMLResponse = new XmlDocument();
                XMLResponse.LoadXml(x);
                XmlElement el = XMLResponse.DocumentElement;
                // Only a root named response in any case is accepted; a missing status attribute
                // throws, and the catch below records a parsing error.
                if (el.Name.ToLower().CompareTo("response") == 0)
                {
                    XmlAttribute r = el.Attributes["status"];
                    //r.Value is the 'Ok' or whatever
                    if (r.Value.ToLower().CompareTo("ok") == 0)
                    {
                        _isok = true;
                    }
                    if (r.Value.ToLower().CompareTo("error") == 0)
                    {
                        // An error reply must have a child node; when it does not, this throws,
                        // and the result becomes a parsing error.
                        XmlNode n = el.ChildNodes[0];
                        _iserror = true;
                        _errormsg = n.InnerText;
                    }
                    else
                    {
                        // Only the first child is read, as a datalist, a structdata or a csvdata
                        // block; anything else leaves all data null.
                        XmlNode n = el.ChildNodes[0];
                        if (n != null)
                        {
                            if (n.Name.ToUpper().CompareTo("DATALIST") == 0)
                            {
                                _nvc = new NameValueCollection();
                                foreach (XmlNode xvalue in n.ChildNodes)
                                {
                                    string name = xvalue.Attributes["name"].Value;

                                    _nvc.Add(name, xvalue.InnerText);
                                }
                            }
                            if (n.Name.ToUpper().CompareTo("STRUCTDATA") == 0)
                            {
                                _structdatatext = n.InnerXml;
                                _structdata = n;
                            }
                            if (n.Name.ToUpper().CompareTo("CSVDATA") == 0)
                            {
                                string s = n.InnerText;
                                char[] c = ",".ToCharArray();
                                // CSV is split on every comma without quoting rules, so "a,,b"
                                // gives three items with an empty middle one.
                                _csvdata = s.Split(c);
                            }
                        }
                    }
                }
                else
                {
                    _iserror = true;
                    _errormsg = "Unexpected reply";
                }
            }
            catch( Exception ex)
            {
                _iserror = true;
                _errormsg = "Parsing error: " + ex.Message;
            }
        }
        public NameValueCollection DataList
        {
            get { return _nvc; }
        }
        public string StructuredDataText
        {
            get { return _structdatatext; }
        }
        public XmlNode StructuredData
        {
            get { return _structdata; }
        }
        public string[] CSVData
        {
            get { return _csvdata; }
        }
        public bool IsError
        {
            get { return _iserror; }
        }
        public bool IsOK
        {
            get { return _isok; }
        }
        public string ErrorMessage
        {
            get { return (_errormsg); }
        }
        // <response from="Player" status="OK"><datalist><data name="x">30</data></datalist></response>
        public string GetData(string name)
        {
            try
            {
                if (_nvc == null)
                {
                    return ("");
                }
                // A name that is not present gives null, not the empty string returned when there
                // is no data list.
                return (_nvc[name]);
            }
            catch
            {
                return ("");
            }
        }
        
	}

    public class ActionCommand
    {
        string _command = "";
        public ActionCommand(string system, string verb, string param1, string param2)
        {
            // The ordering of the parameters (most general first) is important for the switching
            _command = system + "." + verb;
            if (param1 != null)
                _command = _command + "." + param1;
            if (param2 != null)
                _command = _command + "." + param2;
        }

        public string Command
        {
            get
            {
                return _command;
            }
        }

    }


}
