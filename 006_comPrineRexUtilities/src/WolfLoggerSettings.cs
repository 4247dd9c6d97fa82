/*
 * Logger preferences are kept as values in a WolfRegistry subsystem key and read or written
 * through typed properties on every access, with no caching; two more fields are held only in
 * memory. Booleans are stored as DWORD 1 or 0 and read back as true when greater than zero, and
 * each getter creates its value with the default when it is missing. Save flattens the settings to
 * strings in a name/value collection, which the base class writes as one Sub element of an XML
 * document. Load reads that element back and pushes each value into the registry through the
 * setters.
 */
using System;
using System.Xml;
using System.Collections.Specialized;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfSettings.		// class to hold the WolfSettings registry entries
	/// </summary>
    ///

    
	public class WolfLoggerSettings:WolfRegistry
	{
        /// <summary>
        /// Stored in the registry as its integer value.
        /// </summary>
        public enum SnapShotLogKey{Disabled = 0, ActionKey=1, Spacebar=2, Enter=3};

		 // keep a few things in memory, we append to the last location
		private	string			_lastappendedlocationname = ""; // full path to last location
		private bool			_AutoAppendTrendLog = false;


		/// <summary>
		/// Works on the "Logger" subsystem key.
		/// </summary>
		public WolfLoggerSettings():base("Logger")
		{
		}
		/// <summary>
		/// Copies the listed settings of another instance into the separate "CurrentLogger"
		/// subsystem key. Each assignment reads from the source's key and writes to this one.
		/// </summary>
		public WolfLoggerSettings(WolfLoggerSettings copy):base("CurrentLogger"){
			LocationName = copy.LocationName;
			RootSitePath = copy.RootSitePath;
			LogIntervalTrend_Secs = copy.LogIntervalTrend_Secs;
			LogAverageTrend = copy.LogAverageTrend;
			LogAverageAuto = copy.LogAverageAuto;
			DelaySnapShot_Secs = copy.DelaySnapShot_Secs;
			AverageSnapShot_Secs = copy.AverageSnapShot_Secs;
			AlwaysAppendSnapShot = copy.AlwaysAppendSnapShot;
			SnapShotKey = copy.SnapShotKey;

			IncludeSnapShotIcon = copy.IncludeSnapShotIcon;
		}

		// LOCATION SETTINGS
		public string LocationName
		{
			set
			{
				WriteRegistryItem("LocationName", (object)value);
			}
			get
			{
				// The first read of a missing value stores and returns an empty string.
				return ((string)GetRegistryItem("LocationName", ""));
			}
		}
		/// <summary>
		/// Keeps the directory of the current location and swaps the file name. The prefix from
		/// DirectoryRelated.GetPath is joined to name and ".loc" with no separator added, so a
		/// prefix X\ and name Room1 give X\Room1.loc.
		/// </summary>
		public void SetLocationFromName(string name)
		{
			string selectedlocations = DirectoryRelated.GetPath(LocationName);
			string locationdetails = selectedlocations;
			locationdetails+=name;
			locationdetails+=".loc";
			LocationName = locationdetails;
		}


		public string CurrentSite
		{
			// returns the site path directory (not the root)
			get
			{
				return DirectoryRelated.GetPath(LocationName);
			}
		}
		public string RootSitePath
		{
			 // Get/optionally Creates a folder for the Site selected by user
			get
			{

				// The default is fetched on each read. The first read of a missing value also
				// writes it to the registry, while a stored empty string falls back to it without
				// being rewritten.
				string deffolder = MemoryManager.TheRootSiteFolder;
				string folder = (string)GetRegistryItem("RootSite", deffolder);
				
				if(folder==null || folder.Length == 0)
					 return deffolder;
				return folder;
			}
			set
			{
				// Set the site folder preference for user, now only called by SiteSelect as it has no HUD and can't raise events, 
				// if we go back to having HUD in SiteSelect, call back to hud's EventSiteDirectoryChanged and we'll cover it all
				// the folder is only created when user get's the folder, they can't just set this without trying to open a file
				WriteRegistryItem("RootSite", (object)value);
			}
		}

		/// <summary>
		/// These two live only in this instance; they are not in the registry, in Save or in the
		/// copy constructor.
		/// </summary>
		public string LastAppendedLocationName{set{_lastappendedlocationname = value;}get{return _lastappendedlocationname;}}
		public bool AutoAppendTrendLog{set{_AutoAppendTrendLog = value;}get{return _AutoAppendTrendLog;}}

		// LOGGING SETTINGS


		public int	LogIntervalTrend_Secs
		{
			set
			{
				WriteRegistryItem("IntervalTrend", (object)value);
			}
			get
			{
				 // Defaults to 60 seconds; the cast needs a DWORD value.
				 return (int)GetRegistryItem("IntervalTrend", 60);

			}
		}
		public string LogIntervalTrend
		{
			get
			{
				// Builds a span from seconds only, with days, hours and minutes zero. So 90
				// becomes a 1 minute 30 second span before StringRelated.FormatSpan formats it.
				return StringRelated.FormatSpan(new TimeSpan(0,0,0,LogIntervalTrend_Secs), false);
			}
		}
		public bool LogAverageTrend
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("LogAverageTrend", (object)writeval);
			}
			get
			{
				// A missing value defaults to 1, so this reads true until it is set;
				// LogAverageAuto behaves the same.
				int val =   (int)GetRegistryItem("LogAverageTrend", (int)1);
				return (val>0);
			}
		}
		public bool LogAverageAuto
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("LogAverageAuto", (object)writeval);
			}
			get
			{
				int val =   (int)GetRegistryItem("LogAverageAuto", (int)1);
				return (val>0);
			}
		}
		public int DelaySnapShot_Secs
		{
			set{WriteRegistryItem("DelaySnapShot_Secs", (object)value);}
			get
			{
				 return (int)GetRegistryItem("DelaySnapShot_Secs", (int)0);
			}
		}
		public int AverageSnapShot_Secs
		{
			set{WriteRegistryItem("AverageSnapShot_Secs", (object)value);}
			get
			{
				 return (int)GetRegistryItem("AverageSnapShot_Secs", (int)0);
			}
		}
		public bool QuickFeedBack
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("QuickFeedBack", (object)writeval);
			}
			get
			{
				int val =   (int)GetRegistryItem("QuickFeedBack", (int)0);
				return (val>0);
			}
		}
		public bool AlwaysAppendSnapShot
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("AlwaysAppendSnapShot", (object)writeval);
			}
			get
			{
				int val =   (int)GetRegistryItem("AlwaysAppendSnapShot", (int)0);
				return (val>0);
			}
		}
		public bool BypassProbeSafetyCheck
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("BypassProbeSafetyCheck", (object)writeval);
			}
			get
			{
				int val =   (int)GetRegistryItem("BypassProbeSafetyCheck", (int)0);
				return (val>0);
			}
		}



		public SnapShotLogKey SnapShotKey
		{
            set{
				int i = (int)value;
				WriteRegistryItem("SnapShotLogKey", (object)i);
			}
			get
			{
				// There is no range check: any stored integer is cast, so a value outside 0 to 3
				// gives an enum value with no name.
				return (SnapShotLogKey)(int)GetRegistryItem("SnapShotLogKey", (int)0);
			}
		}

		public bool IncludeSnapShotIcon
		{
			set
			{
				int writeval = 0;
				if(value)writeval = 1;
				
				WriteRegistryItem("IncludeSnapShotIcon", (object)writeval);
			}
			get
			{
				int val =   (int)GetRegistryItem("IncludeSnapShotIcon", (int)0);
				return (val>0);
			}
		}


		/// <summary>
		/// Booleans go out as True or False and the enum as its integer, all under the item names
		/// Load looks up.
		/// </summary>
		public void Save(XmlDocument xml)
		{
			NameValueCollection nv = new NameValueCollection();
			nv.Add("LocationName", LocationName);
			nv.Add("LogAverageTrend", LogAverageTrend.ToString());
			nv.Add("LogAverageAuto", LogAverageAuto.ToString());		
			nv.Add("LogIntervalTrend_Secs", LogIntervalTrend_Secs.ToString());
			nv.Add("DelaySnapShot_Secs", DelaySnapShot_Secs.ToString());
			nv.Add("AverageSnapShot_Secs", AverageSnapShot_Secs.ToString());
			nv.Add("AlwaysAppendSnapShot", AlwaysAppendSnapShot.ToString());
			nv.Add("BypassProbeSafetyCheck", BypassProbeSafetyCheck.ToString());
			int val = (int)SnapShotKey;
			nv.Add("SnapShotLogKey", val.ToString());
			
			nv.Add("IncludeSnapShotIcon", IncludeSnapShotIcon.ToString());
			
			Save(xml, nv);
		}
		public void Load(XmlDocument xml)
		{
			
			// The base returns null when the XML cannot be read. Indexing null then throws inside
			// the try below, so nothing changes.
			NameValueCollection nv = base.Load(xml);
			try
			{
				// A missing LocationName item passes null, which the base write swallows. The old
				// value stays and loading continues.
				LocationName = nv["LocationName"];
				// The first missing or unparsable item throws, and the catch skips the rest.
				// Settings assigned before it are already written to the registry.
				LogIntervalTrend_Secs = int.Parse(nv["LogIntervalTrend_Secs"]);
				LogAverageTrend = bool.Parse(nv["LogAverageTrend"]);
				LogAverageAuto = bool.Parse(nv["LogAverageAuto"]);
				AverageSnapShot_Secs = int.Parse(nv["AverageSnapShot_Secs"]);
				DelaySnapShot_Secs = int.Parse(nv["DelaySnapShot_Secs"]);
				AlwaysAppendSnapShot = bool.Parse(nv["AlwaysAppendSnapShot"]);
				BypassProbeSafetyCheck = bool.Parse(nv["BypassProbeSafetyCheck"]);
				int e = int.Parse(nv["SnapShotLogKey"]);
				SnapShotKey = (SnapShotLogKey)e;
				IncludeSnapShotIcon = bool.Parse(nv["IncludeSnapShotIcon"]);
			}
			catch{};
		}
	
	   
		
		
	}
}
