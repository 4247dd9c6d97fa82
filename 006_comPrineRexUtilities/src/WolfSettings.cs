using System.IO;
using System.Xml;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfSettings.		// class to hold the WolfSettings registry entries
	/// </summary>
    ///

    
	public class WolfSettings
	{
		/// <summary>
		/// Each settings object reads and writes its own subsystem key, so these fields hold no
		/// cached values.
		/// </summary>
		private	WolfLoggerSettings		_loggersettings = new WolfLoggerSettings();
		private WolfProbeSettings		_probesettings = new WolfProbeSettings();
		private LocationSelectionInfo	_locationselectioninfo = new LocationSelectionInfo();
		private	string					_defaultregistrybackupfile="";

		public WolfSettings()
		{

			// Starts the selection at the logger's stored location.
			if(_loggersettings!=null && _locationselectioninfo!=null)
			{
				// make sure the selection is the logger's selection, I don't like this, but trying to make it work
				_locationselectioninfo.Path = _loggersettings.LocationName;
			}
		}
		public WolfLoggerSettings LoggerSettings{get{return _loggersettings;}}
		public WolfProbeSettings ProbeSettings{get{return _probesettings;}}
		public LocationSelectionInfo LocationSelectionInfo{get{return _locationselectioninfo;}}

		public string DefaultRegistryBackupFile
		{
			get
			{
				// Resolved once from WolfPaths and then cached. An empty value set later triggers
				// a fresh lookup.
				if(_defaultregistrybackupfile.Length == 0)
				{
					WolfPaths p = new WolfPaths();
					_defaultregistrybackupfile = p.DefaultRegistryBackupFile;
				}
				return _defaultregistrybackupfile;
			}
			set{_defaultregistrybackupfile = value;}
		}
		public void Save(string xmlfilename)
		{
			
			// An empty file name writes nothing.
			if(xmlfilename.Length>0)
			{
				XmlDocument xml = new XmlDocument();
				XmlElement root = xml.CreateElement("WolfRegistry");
				xml.AppendChild(root);
				//create an empty file with an empty root element
				// the call each class to add an XMLElement and Attributes as needed
				_loggersettings.Save(xml);
				_probesettings.Save(xml);

				//LocationSelectionInfo must be handled slightly different because it is used in different applicaitons
				// so we expose the FileListItem, that it contains, to the caller

				xml.Save(xmlfilename);


			}
		}
        public void Load(string xmlfilename)
		{
			try
			{
                XmlDocument xml = new XmlDocument();
                // With no resolver, external DTDs and entities are not fetched while loading.
                xml.XmlResolver = null;

				// Errors are passed to the caller. If the probe load fails, the logger settings may already
				// have been changed.
				xml.Load(xmlfilename);
				_loggersettings.Load(xml);
				_probesettings.Load(xml);
				//LocationSelectionInfo must be handled slightly different because it is used in different applicaitons
				// so we expose the FileListItem, that it contains, to the caller
			}
			catch{ throw; };
		}
		public bool TestRegistry()
		{
			
			// True only when both the Logger and Probe keys already exist under the default path.
			return (_loggersettings.TestForKey() && _probesettings.TestForKey());
		}
       
		
	}
}
