/*
 * Turns a location path string into lists of location files (.loc, .lxx and .lcz), and summarizes
 * those files as a DataTable with one row for each location that yields statistics and one numeric
 * column for each sensor. The static helpers classify a path with SourceType, expand it through
 * SiteList and LocationList, and search folders for an outdoor-air location whose name starts with
 * "out". An instance is built for one folder, and DateFormat should be set before CreateTable or
 * CreateRecursiveSiteTable. Those methods read each file through Location.SafeReadSingleDataTable
 * and DataRelated.TableStatistics, key columns by sensor code, then rename them to sensor names.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.IO;

using com.PrineRex.Shared.Location;
using com.PrineRex.Shared.Sensors;

using com.PrineRex.Utilities;
namespace com.PrineRex.FileLocation
{
	public class Site
	{
		#region Typedefs
		
		/// <summary>
		/// SourceType returns these values, and LocationList(string) gives null for Unknown, so a
		/// caller passing an unrecognised path gets no list.
		/// </summary>
		public enum DataSourceType {SingleLocation=0,MultiLocation,Site,Unknown};
		/// <summary>
		/// Initial_Final is the same value as SingleLine. None, like any value other than the four
		/// date layouts, leaves the date cell empty for a multi-row file in the table builders,
		/// while a single-row file still gets its first time stamp.
		/// </summary>
		public enum DateSpanFormats{DMYSingle=0,MultiLine,SingleLine,DMYMulti, Initial_Final=SingleLine, None=-1};
		
		#endregion
		#region static

		/// <summary>
		/// The tests run in order: any '|' makes a multi-location list, then an extension
		/// containing loc, lcz or lxx marks one location file, then any non-empty path holding a
		/// slash or backslash is taken as a site folder. For example "a.loc|b.loc" is
		/// MultiLocation, "C:\Data\North" is Site, and "North" or an empty string is Unknown.
		/// </summary>
		public static DataSourceType SourceType(string path)
		{
			if (path.Contains("|"))
				return DataSourceType.MultiLocation;
			
			string ext=DirectoryRelated.GetExt(path);	
			ext=ext.ToLower();
			
			if (ext.LastIndexOf("loc")>=0 && !path.Contains("|") )
				return DataSourceType.SingleLocation;
			if (ext.LastIndexOf("lcz")>=0 && !path.Contains("|") )
				return DataSourceType.SingleLocation;		
			if (ext.LastIndexOf("lxx")>=0 && !path.Contains("|") )
				return DataSourceType.SingleLocation;		
			
			if (path.Length>0)
			{
				if (path.Contains("\\") || path.Contains("/"))
					return DataSourceType.Site;
				
			}
			return DataSourceType.Unknown;
		}
		
		/// <summary>
		/// Collects the distinct parent folders of the given location paths in order of first
		/// appearance. The duplicate test is case-sensitive, so folders differing only in case are
		/// both kept.
		/// </summary>
		public static StringCollection SiteListFromLocations(StringCollection loclist)
		{
			StringCollection sites=new StringCollection();
			
			foreach(string loc in loclist)
			{
				string site=Path.GetDirectoryName(loc);
				if (!sites.Contains(site))
					sites.Add(site);
			}
			
			return sites;
		}
	
		/// <summary>
		/// Walks the folder tree depth first, adding each folder that directly holds at least one
		/// location file before visiting its subfolders. The caller's list is appended to, not
		/// cleared, and a missing or unreadable folder throws from Directory.GetFiles.
		/// </summary>
		public static void SiteList(string path, ref StringCollection sitelist)
		{
			
				string[] files;
				
				
				// A three-letter extension pattern in Directory.GetFiles also matches longer
				// extensions that begin with it, so "*.loc" can catch more than .loc files.
				files=Directory.GetFiles(path,"*.loc");
				string[] files2=Directory.GetFiles(path,"*.lxx");
				string[] files3=Directory.GetFiles(path,"*.lcz");
			
				if (files.Length>0 || files3.Length>0 || files2.Length>0)
					sitelist.Add(path);
			
			
				string[] paths=Directory.GetDirectories(path);
						
				foreach(string s in paths)
				{
					Site.SiteList(s,ref sitelist);
				}
				
				
		}
		/// <summary>
		/// This is the same depth-first walk as SiteList, but a folder qualifies when it holds any
		/// file whose name starts with site_note.
		/// </summary>
		public static void SitesWithNotesList(string path, ref StringCollection sitelist)
		{
			
			string[] files=Directory.GetFiles(path,"site_note*.*");
			
			if (files.Length>0)
				sitelist.Add(path);
			
			
			string[] paths=Directory.GetDirectories(path);
						
			foreach(string s in paths)
			{
				Site.SitesWithNotesList(s,ref sitelist);
			}
				
				
		}
		/// <summary>
		/// For each site folder, adds its .loc files, then .lxx, then .lcz. Subfolders are not
		/// searched and no duplicate check is made.
		/// </summary>
		public static StringCollection LocationList(StringCollection sitelist)
		{
			StringCollection locs=new StringCollection();
			
			foreach(string sitename in sitelist)
			{
				
				string[] files;
				files=Directory.GetFiles(sitename,"*.loc");
				foreach(string xfile in files)
				{
					locs.Add(xfile);
				}
				
				files=Directory.GetFiles(sitename,"*.lxx");
				foreach(string xfile in files)
				{
					locs.Add(xfile);
				}
					
				files=Directory.GetFiles(sitename,"*.lcz");
				foreach(string xfile in files)
				{
					locs.Add(xfile);
				}
			}
			
			return locs;
		}
		
		/// <summary>
		/// This static function returns the path  to the actual disk file containing the sample data.
		/// For most samples the file is put in. Packed files get there name if they are a valid wolfcore
		/// packed location file. Archives of the data only are also supported.
		/// </summary>
		/// <param name="path">The input path</param>
		/// <returns>A care and protection needy string</returns>
		public static string TruePath(string path)
		{
			// Only paths containing ".lcz", in any case, are unpacked; every other path comes back
			// unchanged.
			string tpath=path;
			if (path.ToLower().Contains(".lcz"))
			{
				ZipLocManager mgr=new ZipLocManager(path);
			
				string temppath;
				string subfilename;
				
				bool called;
				
				// UnPack is tried first and UnPackADVXM only when it fails. The extracted sub-file
				// path is returned, or null when neither succeeds. The temporary path and the
				// called flag are not used here.
				if (mgr.UnPack(out temppath,out subfilename,out called))
				{
					tpath=subfilename;	
				}
				else
				{	
					if (mgr.UnPackADVXM(out temppath,out subfilename))
						tpath=subfilename;	
					else
						tpath=null;
				}
			}
			return tpath;
		}

		/// <summary>
		/// Dispatches on SourceType: a single file becomes a one-item list, a '|' list is split,
		/// and a folder is expanded to every location file in its whole tree. Unknown paths return
		/// null.
		/// </summary>
		public static StringCollection LocationList(string path)
		{
			DataSourceType type;
			type=Site.SourceType(path);
			if (type==DataSourceType.SingleLocation)
				return new StringCollection(){path};
			
			if (type==DataSourceType.MultiLocation)
			{
				StringCollection locs=new StringCollection();
				// Split keeps empty pieces, so "a.loc||b.loc" yields three entries, the middle one
				// empty.
				foreach(string s in path.Split(new char[]{'|'}))
				{
					locs.Add(s);
				}
				return locs;
			}
			
			if (type==DataSourceType.Site)
			{
				StringCollection sites=new StringCollection();
				SiteList(path,ref sites);
				
				return LocationList(sites);
			}
				
			return null;
		}
		
		/// <summary>
		/// Builds a table from normalized sensor code to the first column name seen for it across
		/// all locations. A location that Location.Read can open is scanned through its column
		/// metadata. Otherwise its single data table is read, and each column's Sensor_ extended
		/// property supplies the code.
		/// </summary>
		public static Hashtable Sensors(StringCollection locations)
		{
			Hashtable hasht=new Hashtable();
			foreach(string path in locations)
			{
				Location loc=new Location();
				
				if (loc.Read(path))
				{
					int wolfsensorcount=0;
					for(int column=0;column<loc.NumColumns;++column)
					{	
						{
							int sensornum=loc.NormalizedSensor[column];
							// Unknown sensors get distinct keys by adding a running count, so
							// three unknown columns become UNKNOWNSENSOR, +1 and +2. The count
							// restarts for every location, so another file's first unknown column
							// lands on an existing key and is ignored.
							if (sensornum==Shared.Sensors.Sensors.UNKNOWNSENSOR)
								sensornum+=wolfsensorcount++;
							
							string sname=loc.ColumnNames[column];
							if (hasht[sensornum]==null)
							{
								hasht.Add(sensornum,sname);
							}
							
						}
					}
				}
				else
				{
					DataTable data=loc.SafeReadSingleDataTable(path);
					// An unreadable location is skipped, and the scan goes on with the next one.
					if (data==null)
						continue;
				
					int wolfunknowncount=0;
					for(int column=1;column<data.Columns.Count;++column)
					{
						string name=data.Columns[column].ColumnName;
						
						// Column 0 is skipped. If the Sensor_ property for a column is absent or
						// not an integer, the exception is not caught here and leaves the method.
						int sensornum=Shared.Sensors.Sensors.NormalizeSensorCode(int.Parse(data.ExtendedProperties["Sensor_"+name].ToString()));
						if (sensornum==Shared.Sensors.Sensors.UNKNOWNSENSOR)
							sensornum+=wolfunknowncount++;
						
						if (hasht[sensornum]==null)
						{
							hasht.Add(sensornum,name);
						}
					}//next column
				}
			}
			return hasht;
		}
		
		/// <summary>
		/// Returns the part of site that follows the last backslash of parent, after trailing
		/// backslashes are trimmed from both, so the parent's own last folder name stays in the
		/// result. For parent "C:\Data\Sites\", the trimmed text's last backslash is at index 7,
		/// and site "C:\Data\Sites\North\" gives "Sites\North". If parent has no backslash past
		/// index 0, site is returned untrimmed.
		/// </summary>
		public static string SiteName(string parent, string site)
		{
			string result=site;
			
			if (parent.EndsWith("\\"))
				parent=parent.Substring(0,parent.Length-1);
			
			if (site.EndsWith("\\"))
				site=site.Substring(0,site.Length-1);
			
			int offset=parent.LastIndexOf("\\");
			
			if (offset>0)
				result=site.Substring(offset+1);
			
			return result;
		}
		#endregion
		#region instance
		/// <summary>
		/// The constructor normalizes this to end with a backslash. GetFiles searches only this
		/// folder, and GetFilesRecursive starts from it.
		/// </summary>
		string _sitepath="";
		
		/// <summary>
		/// The table builders share this table. CreateTable adds columns and rows to whatever it
		/// already holds, so a second call on the same instance extends the first result, while
		/// CreateRecursiveSiteTable replaces it with a fresh table.
		/// </summary>
		DataTable _sitetable;
		
		public Site(string path, string name)
		{
			_sitepath=path;
			if (!_sitepath.EndsWith("\\"))
				_sitepath=_sitepath+"\\";
			
			_sitetable=new DataTable(name);
			
			// Location and Date/Time must stay at indexes 0 and 1, because CreateTable writes the
			// name and date span into those positions of every row.
			_sitetable.Columns.Add("Location",Type.GetType("System.String"));
			_sitetable.Columns.Add("Date/Time",Type.GetType("System.String"));
		}

		/// <summary>
		/// Moves every file whose location name starts with "OUT", in any case, to the front by
		/// swapping, and returns how many were moved. For [A, OutX, B, OutY] the swaps give [OutX,
		/// OutY, B, A] and return 2; other files can change order. Any exception, such as a null
		/// array, is swallowed and the count so far is returned.
		/// </summary>
		public int MoveOutdoorAirToTop(ref string[] files)
		{
			int c=0;
			try
			{
				if (files.Length!=0)
				{
				
					for(int i=0;i<files.Length;++i)
					{
						if (DirectoryRelated.GetLocationName(files[i]).ToUpper().IndexOf("OUT")==0)
						{
							string s=files[i];
							files[i]=files[c];
							files[c]=s;
							
							++c;
						}
					}
				}
			}
			catch{}
			
			return c;
		}	
		
		/// <summary>
		/// Uses only the location files directly in this site folder.
		/// </summary>
		public DataTable CreateTable(int match, string[] extracols)
		{
			string[] files;// files in this site....
			
			files=GetFiles();
			return this.CreateTable(match,files,extracols);
		}
		/// <summary>
		/// Joins this folder's .loc, .lxx and .lcz files into one array in that order. Subfolders
		/// are not included.
		/// </summary>
		public string[] GetFiles()
		{
			int count=0;
			string[] files;
			string[] files2;
			string[] files3;
				
			files=Directory.GetFiles(_sitepath,"*.loc");
			
			files2=Directory.GetFiles(_sitepath,"*.lxx");
			
			files3=Directory.GetFiles(_sitepath,"*.lcz");
			
			string[] all=new string[files.Length+files2.Length+files3.Length];
			
			if (files!=null && files.Length!=0)
			{
				Array.Copy(files,0,all,count,files.Length);
				count=files.Length;
			}
			if (files2!=null && files2.Length!=0)
			{
				Array.Copy(files2,0,all,count,files2.Length);
				count+=files2.Length;
			}
			if (files3!=null && files3.Length!=0)
			{
				Array.Copy(files3,0,all,count,files3.Length);
			}
			return all;
		}
		
		/// <summary>
		/// Lists location files from this folder and all its subfolders, with each folder's own
		/// files before its children's.
		/// </summary>
		public string[] GetFilesRecursive()
		{
			ArrayList f=new ArrayList();
			this.AddFilesRecursive(ref f,_sitepath);	
			
			string[] files=new string[f.Count];
			for(int i=0;i<f.Count;++i)
			{
				files[i]=(string)f[i];
			}
			return files;
		}
		private void AddFilesRecursive(ref ArrayList files,string path)
		{
			
			string[] f=Directory.GetFiles(path,"*.loc");
			
			for(int i=0;i<f.Length;++i)
			{
				files.Add(f[i]);
			}
			f=Directory.GetFiles(path,"*.lxx");
			
			for(int i=0;i<f.Length;++i)
			{
				files.Add(f[i]);
			}
			f=Directory.GetFiles(path,"*.lcz");
			
			for(int i=0;i<f.Length;++i)
			{
				files.Add(f[i]);
			}
			
			string[] dirs=Directory.GetDirectories(path);
			foreach(string dir in dirs)
			{
				this.AddFilesRecursive(ref files,dir);
			}
			
		}
	
		/// <summary>
		/// Appends exfile after the folder's own files when it is not null. It is then treated like
		/// any other location and is moved to the front if its name starts with OUT.
		/// </summary>
		public DataTable CreateTable_withExtraFile(int match, string[] extracols, string exfile)
		{
			string[] files;// files in this site....
			
			files=GetFiles();
			if (exfile!=null)
			{
				int count=files.Length;
				string[] f2=new string[count+1];
				for(int i=0;i<count;++i)
				{
					f2[i]=files[i];
					
				}
				f2[count]=exfile;
				files=f2;
			
			}
			
			return this.CreateTable(match,files,extracols);
		}
		
		/// <summary>
		/// If never set, this stays at the enum's zero value, DMYSingle. There is no getter; only
		/// the table builders read it.
		/// </summary>
		private Site.DateSpanFormats _dateformat;
		public Site.DateSpanFormats DateFormat
		{
			set
			{
				
				_dateformat=value;
			}
		}
		/// <summary>
		/// Builds the site table in two passes. The first pass reads each file and records its
		/// name, date span, note text and one-row statistics table. It adds a Double column, named
		/// by sensor code, for each sensor it meets. The second pass writes one row per file that
		/// produced statistics. Afterwards code-named columns are renamed to sensor names and the
		/// rows are sorted. A negative match keeps every sensor; otherwise only sensors with that
		/// code, plus columns whose code cannot be read, get columns.
		/// </summary>
		public DataTable CreateTable(int match, string[] files, string[] extracols)
		{
			Hashtable h=new Hashtable();
			
			int oatop=0;
			// oatop is the number of outdoor-air files now at the front. It is passed to the sort
			// at the end.
			oatop=this.MoveOutdoorAirToTop(ref files);
			
			
			
			string[] locs=new string[files.Length];
			string[] datespans=new string[files.Length];
			string[] texts=new string[files.Length];
			
			DataTable[] stats=new DataTable[files.Length];
			
			
			int units=-1;
			
			for(int i=0;i<files.Length;++i)
			{
				string file=files[i];
				Location loc=new Location();
				DataTable d=loc.SafeReadSingleDataTable(file);
				
				locs[i]=DirectoryRelated.GetLocationName(file);
				texts[i]="";
				stats[i]=null;
				
				
				if (d!=null)
				{
					// More than one reading means the statistics are averages, so the location
					// name gets a "*" and the note text says so.
					if (d.Rows.Count>1)
					{
						locs[i]=locs[i]+"*";
						texts[i]=texts[i]+"*average reading";
					}
					
					if (d.Rows.Count>0)
					{
						stats[i]=DataRelated.TableStatistics(d);
						
						DateTime min;
						DateTime max;
						TimeSpan span;
						// The span text is only set when TableDateAndSpan succeeds. A single row
						// shows just its time stamp, and several rows use the layout chosen by
						// DateFormat.
						if (DataRelated.TableDateAndSpan(d,out min,out max,out span))
						{
							if (d.Rows.Count>1)
							{
								if (_dateformat==DateSpanFormats.SingleLine)
									datespans[i]=StringRelated.FormatDateTime(min)+" to "+StringRelated.FormatDateTime(max);
								
								if (_dateformat==DateSpanFormats.MultiLine)
									datespans[i]=StringRelated.FormatDateTime(min)+"\n to "+StringRelated.FormatDateTime(max);
								
								if (_dateformat==DateSpanFormats.DMYSingle)
									datespans[i]=StringRelated.FormatDate(min)+" to "+StringRelated.FormatDate(max);
								
								if (_dateformat==DateSpanFormats.DMYMulti)
									datespans[i]=StringRelated.FormatDate(min)+"\n to "+StringRelated.FormatDate(max);
							}
							else
							{
								datespans[i]=StringRelated.FormatDateTime(min);
							}
						}

						// Statistics column 0 is skipped. Each later column carries Format_,
						// Sensor_ and Unit_ extended properties keyed by its name, and unreadable
						// unit or sensor values fall back to -1.
						for(int k=1;k<stats[i].Columns.Count;++k)
						{
							string name=stats[i].Columns[k].ColumnName;
							
							string format=(string)stats[i].ExtendedProperties["Format_"+name];
							string sensor=(string)stats[i].ExtendedProperties["Sensor_"+name];
							
							string unit=(string)stats[i].ExtendedProperties["Unit_"+name];
							int un=-1;
							try
							{
								un=int.Parse(unit);
							}
							catch{}
							
							int s=-1;
							try
							{
								s=int.Parse(sensor);
							}
							catch{}
							// A column with no usable sensor code gets a table column under its
							// own name and is always kept. Otherwise the column is named by the
							// code text, such as "12", and h remembers the first column name seen
							// for code 12 so the final pass can rename it. The extended-property
							// adds throw on a repeated key, and that exception is swallowed.
							if (s==-1)
							{
							
								sensor=name;
								if (!_sitetable.Columns.Contains(sensor))
								{
									_sitetable.Columns.Add(sensor,System.Type.GetType("System.Double"));
								}
							}
							else if (match < 0 || s==match)
							{
								if (!_sitetable.Columns.Contains(sensor))
								{
									h.Add(s,name);
									_sitetable.Columns.Add(sensor,System.Type.GetType("System.Double"));
									
									try
									{
										string propname="Format_"+name;
										_sitetable.ExtendedProperties.Add(propname,format);
										propname="Sensor_"+name;
										_sitetable.ExtendedProperties.Add(propname,sensor);
									}
									catch{}
								}
								
								// The first non-negative unit code seen anywhere in the table
								// becomes the reference unit for all later files.
								if (units<0 && un>=0)
								{
									units=un;
								}
								
								// A file whose unit differs from the reference gets the warning
								// once; the "mismatch" check stops it being appended again for
								// each further column.
								if (units>=0 && un>=0 && un!=units && texts[i].IndexOf("mismatch")<0)
								{
									texts[i]=texts[i]+" WARNING: Units mismatch!";
								}
							}
						}
					}
				}
			}
			
			// Extra text columns go after all sensor columns. textcol ends up at the last one, and
			// only that column receives the note text.
			int textcol=-1;
			if (extracols!=null)
			foreach(string s in extracols)
			{
				_sitetable.Columns.Add(s,Type.GetType("System.String"));
				textcol=_sitetable.Columns.Count-1;
			}
			
			for(int i=0;i<files.Length;++i)
			{
				// Cells for sensors this file lacks, or that match filtered out, are left null.
				object[] values=new object[_sitetable.Columns.Count];
				
				values[0]=locs[i];
				values[1]=datespans[i];
				
				if (stats[i]!=null)
				{
				
					for(int col=1;col<stats[i].Columns.Count;++col)
					{
						string name=stats[i].Columns[col].ColumnName;
						string format=(string)stats[i].ExtendedProperties["Format_"+name];
						string sensor=(string)stats[i].ExtendedProperties["Sensor_"+name];
											
						int sn;
						// The column lookup must mirror the first pass: a sensor value that does
						// not parse, or is -1, means the column was named after the statistics
						// column itself.
						if (!int.TryParse(sensor,out sn) || sn==-1)
							sensor=name;
						int position=_sitetable.Columns.IndexOf(sensor);
						if (position>=0)
						{
							double data=(double)stats[i].Rows[0][col];
							
							// The mean is formatted with its stored format and parsed back, so the
							// cell holds the displayed precision. With format "0.0", 21.37 becomes
							// the text "21.4".
							string s=data.ToString(format);
							values[position]=Parser.AutoSenseDouble(s);
						}
					}
					
					if (textcol>=0)
					{
						values[textcol]=texts[i];
					}
					
					// Files whose data could not be read, or had no rows, add no row.
					_sitetable.Rows.Add(values);
				}
			}
			
			// Columns whose name parses as a non-negative integer are sensor-code columns and get
			// the name stored in h. Location, Date/Time and other names fail to parse and are
			// skipped by the empty catch.
			for(int i=0;i<_sitetable.Columns.Count;++i)
			{
				string name=_sitetable.Columns[i].ColumnName;
				try
				{
					int p=int.Parse(name);
					if (p>=0)
					{
						name=(string)h[p];
						// Repeated names get apostrophes appended, so a second "Temp" becomes
						// "Temp'", because a DataTable cannot hold two columns with the same name.
						while(_sitetable.Columns.Contains(name))
							name+="'";
						
						_sitetable.Columns[i].ColumnName=name;
					}
				}
				catch{}
			}
			
			// The sort is given column 0, the location name, and the count of outdoor-air files
			// moved to the front.
			DataRelated.SortTableExt(ref _sitetable,0,oatop);
			
			return _sitetable;
		}
		
		
		
		
		
		/// <summary>
		/// This method expects a recursive list of files for the whole site.
		/// </summary>
		/// <param name="files"> The file or location list</param>
		/// <param name="rootsite"> A string used to generate the short name in the site column</param>
		/// <param name="sitename"> The sitename</param>
		/// <param name="inctextnotes">Boolean field to say if we and to include a text note column for mutli level sites</param>
		public DataTable CreateRecursiveSiteTable( string[] files,string rootsite, string sitename, bool inctextnotes)
		{
			// Builds a fresh table for files from a whole site tree, with Site, Location and
			// Date/Time columns first. Unlike CreateTable, there is no sensor filter, no units
			// check and no final sort, and columns are keyed by the raw Sensor_ text. The Site
			// cell is sitename, a backslash, and the file path with rootsite subtracted by
			// DirectoryRelated.SubtractPath.
			Hashtable h=new Hashtable();
			
			
			this.MoveOutdoorAirToTop(ref files);
			
			// Replacing the field discards anything an earlier call built on this instance.
			_sitetable=new DataTable("Site Table "+sitename);
			_sitetable.Columns.Add("Site",Type.GetType("System.String"));
			_sitetable.Columns.Add("Location",Type.GetType("System.String"));
			_sitetable.Columns.Add("Date/Time",Type.GetType("System.String"));
			
			string[] locs=new string[files.Length];
			string[] datespans=new string[files.Length];
			string[] textnotes=new string[files.Length];
			string[] short_sites=new string[files.Length];
			
			
			int textnotecolindex=-1;
			
			
			DataTable[] stats=new DataTable[files.Length];
			
			
			
			for(int i=0;i<files.Length;++i)
			{
				string file=files[i];
				Location loc=new Location();
				DataTable d=loc.SafeReadSingleDataTable(file);
				
				
				if (inctextnotes)
				{
					// When text notes are wanted, each location's text note is read through Notes;
					// a missing note becomes an empty cell in the second pass.
					Notes n=new Notes(file);
					string txtnote=n.GetNoteAsString(Notes.NoteType.Text,true);
							
					if (txtnote==null || txtnote.Length<0)
						txtnote=null;
					
					textnotes[i]=txtnote;
				}
				else
				{
					textnotes[i]=null;
				}
			
				locs[i]=DirectoryRelated.GetLocationName(file);
				stats[i]=null;
				
					
				short_sites[i]=sitename+"\\"+DirectoryRelated.SubtractPath(file,rootsite);
				
				if (d!=null)
				{
					if (d.Rows.Count>1)
					{
						// More than one reading means averaged statistics, marked with "(avg)" on
						// the location name.
						locs[i]=locs[i]+"(avg)";
					}
					
					if (d.Rows.Count>0)
					{
						stats[i]=DataRelated.TableStatistics(d);
						
						DateTime min;
						DateTime max;
						TimeSpan span;
						if (DataRelated.TableDateAndSpan(d,out min,out max,out span))
						{
							if (d.Rows.Count>1)
							{
								if (_dateformat==DateSpanFormats.SingleLine)
									datespans[i]=StringRelated.FormatDateTime(min)+" to "+StringRelated.FormatDateTime(max);
								
								if (_dateformat==DateSpanFormats.MultiLine)
									datespans[i]=StringRelated.FormatDateTime(min)+"\n to "+StringRelated.FormatDateTime(max);
								
								if (_dateformat==DateSpanFormats.DMYSingle)
									datespans[i]=StringRelated.FormatDate(min)+" to "+StringRelated.FormatDate(max);
								
								if (_dateformat==DateSpanFormats.DMYMulti)
									datespans[i]=StringRelated.FormatDate(min)+"\n to "+StringRelated.FormatDate(max);
							}
							else
							{
								datespans[i]=StringRelated.FormatDateTime(min);
							}
						}
						
						

						for(int k=1;k<stats[i].Columns.Count;++k)
						{
							string name=stats[i].Columns[k].ColumnName;
							
							string format=(string)stats[i].ExtendedProperties["Format_"+name];
							string sensor=(string)stats[i].ExtendedProperties["Sensor_"+name];
							
							int s=-1;
							try
							{
								s=int.Parse(sensor);
							}
							catch{}
							
							// Keys are the raw sensor text, so an unparsed code keeps its own
							// text. A code of -1 stays as "-1", which the rename pass ignores
							// because it is negative.
							if (!_sitetable.Columns.Contains(sensor))
							{
								if (!h.ContainsKey(s))
									h.Add(s,name);
								_sitetable.Columns.Add(sensor,System.Type.GetType("System.Double"));
								
								try
								{
									string propname="Format_"+name;
									_sitetable.ExtendedProperties.Add(propname,format);
									propname="Sensor_"+name;
									_sitetable.ExtendedProperties.Add(propname,sensor);
								}
								catch{}
								
							}
							
							
						}
					}
				}
			}
			
			
			
			if (inctextnotes)
			{
				_sitetable.Columns.Add("Text Note",Type.GetType("System.String"));
				textnotecolindex=_sitetable.Columns.Count-1;
			}
		
			
			for(int i=0;i<files.Length;++i)
			{
				object[] values=new object[_sitetable.Columns.Count];
				
				values[0]=short_sites[i];
				values[1]=locs[i];
				values[2]=datespans[i];
			
				if (inctextnotes && textnotecolindex>=0)
				{
					string t=textnotes[i];
					if (t==null)
						t="";
					values[textnotecolindex]=t;
				}
				
				
				if (stats[i]!=null)
				{
				
					for(int col=1;col<stats[i].Columns.Count;++col)
					{
						string name=stats[i].Columns[col].ColumnName;
						string format=(string)stats[i].ExtendedProperties["Format_"+name];
						string sensor=(string)stats[i].ExtendedProperties["Sensor_"+name];
											
						int position=_sitetable.Columns.IndexOf(sensor);
						if (position>=0)
						{
							double data=(double)stats[i].Rows[0][col];
							
							string s=data.ToString(format);
							values[position]=Parser.AutoSenseDouble(s);
						}
					}
					
					_sitetable.Rows.Add(values);
				}
			}
			
			
			
			
			
			for(int i=0;i<_sitetable.Columns.Count;++i)
			{
				
				string name=_sitetable.Columns[i].ColumnName;
				try
				{
					int p=int.Parse(name);
					if (p>=0)
					{
						name=(string)h[p];
						while(_sitetable.Columns.Contains(name))
							name+="'";
						
						_sitetable.Columns[i].ColumnName=name;
					}
				}
				catch{}
				
			}
			
			return _sitetable;
		}
		

		/// <summary>
		/// Looks only in this folder for a location whose file name starts with "out" (any case). The .loc
		/// files are checked first, then .lxx, then .lcz.
		/// </summary>
		public static string FindOutdoorAirInSite(string site)
		{
			string [] matches=Array.FindAll(Directory.GetFiles(site,"*.loc"),f=>DirectoryRelated.RemovePath(f).ToLower().StartsWith("out"));
			
			if (matches.Length!=0)
				return matches[0];
			
			
			matches=Array.FindAll(Directory.GetFiles(site,"*.lxx"),f=>DirectoryRelated.RemovePath(f).ToLower().StartsWith("out"));
			
			if (matches.Length!=0)
				return matches[0];
			
			matches=Array.FindAll(Directory.GetFiles(site,"*.lcz"),f=>DirectoryRelated.RemovePath(f).ToLower().StartsWith("out"));
			
			if (matches.Length!=0)
				return matches[0];
			
			return null;
		}
		/// <summary>
		/// Searches the folder itself, then each subfolder depth first, and returns the first
		/// outdoor-air file found.
		/// </summary>
		protected static string FindOutdoorAirBelow(string site)
		{
			string result;
			
			result=FindOutdoorAirInSite(site);
			if (result!=null)
				return result;
			
			string [] subdirs=Directory.GetDirectories(site);
			foreach(string path in subdirs)
			{
				string temp=path;
				if (!temp.EndsWith("\\"))
					temp+="\\";
				result=FindOutdoorAirBelow(temp);
				if (result!=null)
					return result;
			}
			return null;
		}
		protected static string FindOutdoorAirAbove(string site)
		{
			// you need to stop folding this thing down at a reasonable point.
			string result;
			
			result=FindOutdoorAirInSite(site);
			if (result!=null)
				return result;
			
			// The climb stops once the path is shorter than ten characters, such as "C:\Data\"
			// with eight; that folder has still been searched just above.
			if (site.Length<10)
				return null;
				
			string parent=DirectoryRelated.GetParentPath(site);
			if (!parent.EndsWith("\\"))
				parent+="\\";
			result=FindOutdoorAirAbove(parent);
			
			return result;
		}
		
		public static void AddOutdoorListDedup(string oa,ref StringCollection locs)
		{
			// Adds oa unless the list already holds the same path ignoring case. The original
			// casing of oa is what gets stored.
			string lower=oa.ToLower();
			foreach(string o in locs)
			{
				if (o.ToLower().CompareTo(lower)==0)
					return;
			}	
			locs.Add(oa);
		}
		public static string FindOutdoorAir(string site)
		{
			// Only the first location found is used: its folder is searched, then the folders
			// below it, then the folders above it, and the loop returns after that one entry. An
			// empty list gives null.
			StringCollection locs=Site.LocationList(site);
			
			foreach(string loc in locs)
			{
				
				string temp=Path.GetDirectoryName(loc);
				
				string result;
				
				result=FindOutdoorAirInSite(temp);
				if (result!=null)
					return result;
				
				result=FindOutdoorAirBelow(temp);
				if (result!=null)
					return result;
				
				result=FindOutdoorAirAbove(temp);
				return result;
			}
			return null;
		}
		
		public static bool GetOutdoorAirForParameter(string datafile, string param, out double data)
		{
			// Resolves a sensor name to a code by exact lookup, then by the text before the last
			// space ("Temperature C" is retried as "Temperature"), then by alias. A new
			// SensorsList is loaded from SensorListPath.GetPath() on each call. Any failure
			// returns false with data at -1.
			param=Shared.Sensors.Sensors.NormalizeSensorName(param);
			data=-1;
			try
			{
				SensorsList list=new SensorsList(SensorListPath.GetPath());
				Sensors sensors=new Sensors(list);
				
				int sensornum=sensors.LookupSensorCode(param);
				if (sensornum<0)
				{
					try
					{
						int sp=param.LastIndexOf(' ');
						if (sp>0)
						{
							string part1=param.Substring(0,sp).Trim();
							sensornum=sensors.LookupSensorCode(part1);
						}
					}
					catch{}
				}
				if (sensornum<0)
				{
				
					sensornum=sensors.LookupSensorAlias(param);
				}
				if (sensornum>=0)
				{
					return Site.GetOutdoorAirForParameter(datafile,sensornum,out data);
				}
			}
			catch{}
			
			return false;
		}
		
		public static bool GetOutdoorAirForParameter(string datafile, int sensornum, out double data)
		{
			data=-1;
			try
			{
				int col=-1;
				
				string path=datafile;
				
				// A path containing a dot is taken as a file and reduced to its folder; otherwise
				// it is used as the folder itself.
				if (path.Contains("."))
				{
					path=DirectoryRelated.GetPath(datafile);
				}
				string site=Site.FindOutdoorAir(path);
				
				if (site!=null)
				{
					Location l=new Location();
					DataTable d=l.SafeReadSingleDataTable(site);
					if (d!=null)
					{
						int c=d.Rows.Count;
						int columns=d.Columns.Count;
						
						for(int i=0;i<columns;++i)
						{
							// l.NormalizedSensor[i] is matched to table column i+1, so the first
							// sensor with this code picks the column.
							if (l.NormalizedSensor[i]==sensornum)
							{
								col=i+1;
								break;
							}
						}
						if (col>=0)
						{
							double acc=0;
							for(int row=0;row<c;++row)
							{
								acc+=(double)d.Rows[row][col];
							}
							// Returns the mean over all rows, so readings 10, 12 and 14 give 12.
							// With zero rows the division yields NaN, which is still returned as
							// success. A cell that is not a boxed double throws, and the method
							// ends in false with data at -1.
							data=acc/c;
							return true;
						}
					}
				}
			}
			catch(Exception)
			{
				data=-1;
			}
			return false;
		}
		#endregion
		
	}
}
