/*
 * Resolves the program's folder layout. A few base folders are stored in the "Application"
 * registry subsystem, and every other folder is built by appending a fixed subfolder name to one
 * of them. Getters of stored folders add a trailing backslash, so the appended names need no
 * separator, and an unset folder reads as a lone backslash. FindApplication probes fixed install
 * folders and records the one found as ApplicationFolder, from which all application-file folders
 * derive.
 */
using System;
using System.IO;
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Summary description for WolfPaths.
	/// </summary>
   public class WolfPaths
	{
		private WolfRegistry			_registry = new WolfRegistry("Application");

		public WolfPaths()
		{
		}

		/// <summary>
		/// The four candidates are checked in order, and a later hit overwrites an earlier one, so
		/// the last existing folder wins. Nothing is stored when no candidate holds shortname.
		/// </summary>
		public bool FindApplication(string shortname)		//finds folder for application file
		{

			string garreliopath=null;
			string temp="";
			
			// look for some known alternatives
			temp = @"\Program Files\PrineRex\GarreLioCE\";
			if(File.Exists(temp+shortname))garreliopath = temp;

			// look for some known alternatives
			temp = @"\Program Files\PrineRex\GarreLio\";
			if(File.Exists(temp+shortname))garreliopath = temp;

			temp = @"C:\Program Files\PrineRex Sensing Solutions\GarreLio20XX LAP\";			
			if(File.Exists(temp+shortname))garreliopath = temp;
			
			temp = @"C:\Program Files (x86)\PrineRex Sensing Solutions\GarreLio20XX LAP\";			
			if(File.Exists(temp+shortname))garreliopath = temp;

			if(garreliopath!=null)
			{
				ApplicationFolder = garreliopath;
				return true;
			}

			
			return false;

		}
		/// <summary>
		/// Depth-first search that returns the first file matching pattern, looking only inside
		/// subfolders of sDir and not in sDir itself. An exception at any level, such as an
		/// unreadable folder, ends that level's search with null, and the parent goes on with its
		/// next subfolder.
		/// </summary>
		public string DirSearch(string sDir, string pattern) 
		{
			try
			{
				foreach (string d in Directory.GetDirectories(sDir)) 
				{
					foreach (string f in Directory.GetFiles(d, pattern)) 
					{
						return f;
					}
					string foundstring = DirSearch(d, pattern);
					if(foundstring!=null)
						return foundstring;
				}
				return null;
			}
			catch (System.Exception ) 
			{
				return null;
			}
		}

        public string ApplicationFolder
		{
			// Writes the path to this class's registry subsystem and also as the "Program" value
			// of a Directories key under the current user. If that second key cannot be opened,
			// its write is skipped silently.
			set
			{
				_registry.WriteRegistryItem("ApplicationPath", value);
				try
				{
					SystemRegistry ssys = new SystemRegistry();
					RegistryKey key = ssys.GetCUKey("Software","PrineRex","WolfCore","Directories");
					ssys.WriteRegistryItem(key, "Program", (object)value);
				}
				catch{}
			}
			get
			{
                string found = (string)_registry.GetRegistryItem("ApplicationPath", "");
				// An unset value comes back as an empty string and becomes a single backslash.
				if(!found.EndsWith(@"\"))found += @"\";
				return found;
			}
		}
		public string MyDocsFolder
		{
			set
			{
				_registry.WriteRegistryItem("MyDocsFolder", value);
			}
			get
			{
				string found = (string)_registry.GetRegistryItem("MyDocsFolder", "");
				if(!found.EndsWith(@"\"))found += @"\";

				return found;
			}
		}
		public string MailFolderRoot
		{
			get
			{
				string folder = @"\sd card\\WolfMail\";
				// The folder is created on each read if absent; the literal already ends in a
				// backslash.
				if(!Directory.Exists(folder))Directory.CreateDirectory(folder);
				
				if(!folder.EndsWith(@"\"))folder += @"\";
				return folder;
			}
		}
		public string LogFolderRoot
		{
			get
			{
				string folder = @"\sd card\\GarreLioLogs\";
				if(!Directory.Exists(folder))Directory.CreateDirectory(folder);
				
				if(!folder.EndsWith(@"\"))folder += @"\";
				return folder;
			}
		}

		public string GWLSyncFolder
		{
			set
			{
				_registry.WriteRegistryItem("GWLSync", value);
			}
			get
			{
				string found = (string)_registry.GetRegistryItem("GWLSync", "");
				if(!found.EndsWith(@"\"))found += @"\";
				return found;
			}
		}

		
		public string GWLCommandFolder
		{
			set
			{
				_registry.WriteRegistryItem("GWLCommand", value);
			}
			get
			{
				string found = (string)_registry.GetRegistryItem("GWLCommand", "");
				if(!found.EndsWith(@"\"))found += @"\";
				return found;
			}
		}
		
		
		
		public string SettingsFolder
		{
			get
			{
				
				// MyDocsFolder already ends in a backslash, so the subfolder name is appended
				// directly.
				return (MyDocsFolder+@"GarreLio Settings\");
			}
		}
		public string ApplicationFilesFolder
		{
			get
			{
				return (ApplicationFolder);
			}
		}
		public string DefaultRegistryBackupFile
		{
			get
			{
				return SettingsFolder+"registry.xml";
			}
		}
		public string DocumentsFolder
		{
			get
			{
				return (MyDocsFolder+@"GarreLio Documents\");
			}
		}


		public string ExampleDataFolder
		{
			get
			{
				return (MyDocsFolder+@"GarreLio\Example Data\");
			}
		}
		public string FieldFormsFolder
		{
			get
			{
				return (MyDocsFolder+@"GarreLio Field Forms\");
			}
		}
		public string VideoHelpFolder
		{
			get
			{
				return (MyDocsFolder+@"GarreLio Video Help\");
			}
		}

		public string HelpFolder
		{
			get
			{
				// Help, Themes, OEM and the other application-file folders follow
				// ApplicationFolder. They change when FindApplication or the setter stores a new
				// path.
				return (ApplicationFilesFolder+"Help\\");
			}
		}

		public string ThemeFolder
		{
			get
			{
				return ApplicationFilesFolder+@"Themes\";
			}
		}
		public string OEMFolder
		{
			get
			{
				return ApplicationFilesFolder+@"OEM\";
			}
		}

		public string SensorTipsFolder
		{
			get
			{
				return (ApplicationFilesFolder+@"Sensor Tips\");
			}
		}
		public string WolfFlowFolder
		{
			get
			{
				return (ApplicationFilesFolder+@"WolfFlow Programs\");
			}
		}
		
		public string ExperimentDefinitionFolder
		{
			get{return (ApplicationFilesFolder+@"Experiment Programs\");}
		}

		public string ErrorLoggerFile
		{
			// Goes through MakeErrorLoggerFile, so reading this property creates the log folder if
			// needed.
			get{return MakeErrorLoggerFile("GarreLio20XX_Log.txt");}	// this should not be here
		}
		public string ErrorLogFolder
		{
			get{return (LogFolderRoot);}
		}

		public string MakeErrorLoggerFile(string name)
		{
			// Creates the log folder if needed and appends the name, for example
			// "GarreLio20XX_Log.txt" under LogFolderRoot.
			string folder = LogFolderRoot;
			if(!Directory.Exists(folder))Directory.CreateDirectory(folder);
			folder+=name;
			return folder;
		}
	   
		public  string WolfSafeFolder()
		{
			return DirectoryRelated.GetAppFolder(false,"WOLFSAFE");
		}
	}
}
