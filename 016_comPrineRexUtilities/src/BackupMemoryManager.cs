/*
 * Chooses a backup folder on a storage location other than the site root, copies recent .loc files
 * there, and prunes old backup folders. BackupFileSort and BackupFolderSort order items newest
 * first by last write time, and BackupManager uses them to pick which file to copy and which
 * folder to delete. The constructor must find a path before any backup can run, because OkToBackup
 * needs a non-empty BackupPath and the registry BackupEnabled flag, which defaults to true.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections;
using Microsoft.Win32;

namespace com.PrineRex.Utilities
{
	public class BackupFileSort : IComparer  
	{
		
		/// <summary>
		/// Returns 1 when x is older, so Sort puts the newest file at index 0.
		/// </summary>
		int IComparer.Compare( Object x, Object  y )  
		{
			FileInfo f1 = (FileInfo)x;
			FileInfo f2 = (FileInfo)y;

			if (f1.LastWriteTime < f2.LastWriteTime)
				return 1;

			if (f1.LastWriteTime > f2.LastWriteTime)
				return -1;

			return 0;       
		}

	}
	public class BackupFolderSort : IComparer  
	{
		/// <summary>
		/// Gives folders the same newest-first order that BackupFileSort gives files.
		/// </summary>
		int IComparer.Compare( Object x, Object  y )  
		{
			DirectoryInfo f1 = (DirectoryInfo)x;
			DirectoryInfo f2 = (DirectoryInfo)y;

			if (f1.LastWriteTime < f2.LastWriteTime)
				return 1;

			if (f1.LastWriteTime > f2.LastWriteTime)
				return -1;

			return 0;       
		}

	}


	public class BackupManager
	{
		public enum BackupFolderType {Oldest,Newest};

		private string _backuppath="";

		private long _memondevice;
		private long _memorythreshold = 500;

		private WolfErrorLog _errorlogger;

		public string BackupPath
		{
			get{return _backuppath;}
		}
		public long MemoryMBOnBackupDevice
		{
			set{_memondevice=value;}
		}
		public bool OkToBackup
		{
			get
			{
				return BackupPathValid && BackupEnabled;
			}
		}
		public bool BackupPathValid
		{
			get{return _backuppath.Length>0;}
		}
		public bool BackupEnabled
		{
			get
			{
				WolfRegistry reg = new WolfRegistry("Logger");
				// Reads "BackupEnabled" from the "Logger" section and treats a missing value as
				// enabled.
				return reg.GetRegistryBool("BackupEnabled",true);
			}
			set
			{
				WolfRegistry reg = new WolfRegistry("Logger");
				reg.WriteRegistryItem("BackupEnabled",value);
			}
		}

		public BackupManager(WolfSettings set,WolfErrorLog errlog)
		{
			_errorlogger = errlog;
			MemoryManager mm = new MemoryManager(set);
			string[] avail = mm.WhatsAvailable();


			string root = mm.RootSiteFolder.ToLower();
			ArrayList places = new ArrayList();

			// With one location or none, the path stays empty and OkToBackup is false.
			if (avail.Length >1)
			{
				foreach(string item in avail)
				{
					// A location whose name appears inside the root folder path is skipped, so the
					// site's own storage is not chosen.
					if (root.IndexOf(item.ToLower()) < 0)
					{
						places.Add(item);
						if (_errorlogger != null)
							_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Debug,"Backup Memory Possible Location=" + item);
					}

				}

				if (places.Count>1)
				{
					string one = (string) places[0];
					string two = (string) places[1];
					// With two or more candidates, only the first two are weighed: the first wins
					// if "card" appears after its first character, and otherwise the second is
					// used.
					if (one.ToLower().IndexOf("card") > 0)
						_backuppath = one;
					else
						_backuppath = two;
				}
				else
					if (places.Count>0)
						_backuppath = (string) places[0];

				if (_backuppath.Length > 0)
				{
					// Backups go under a "Backup" folder in the chosen location, and a failure to
					// create that folder is ignored.
					_backuppath+="Backup\\";
				 
					try
					{
						Directory.CreateDirectory(_backuppath);
					}
					catch
					{
						;
					}
				}

				if (_errorlogger != null)
					_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Debug,"Backup Memory Location=" + _backuppath);

			}
		}

		public bool BackupMostRecentFile(int filendx)
		{
			// Returns true when backups are off, so a skipped backup counts as success; false
			// comes only from an exception.
			if (this.OkToBackup == false)
				return true;

			try
			{

				ArrayList copytothese = new ArrayList();

				FileRelated.FindAll(MemoryManager.TheRootSiteFolder,"*.loc",ref copytothese);

				// filendx counts from the newest file, so 0 is the most recent, and an index past
				// the end returns true without copying.
				copytothese.Sort(new BackupFileSort());

				if (filendx >= copytothese.Count)
					return true;

				FileInfo im = (FileInfo) copytothese[filendx];

				// The destination name comes from the current short date and time, with slashes,
				// colons and spaces all replaced by dashes.
				string desiname = DateTime.Now.ToShortDateString() + "-" + DateTime.Now.ToShortTimeString();
				desiname=desiname.Replace('/','-');
				desiname=desiname.Replace('\\','-');
				desiname=desiname.Replace(':','-');
				desiname=desiname.Replace(' ','-');

				desiname=_backuppath + desiname;

				try
				{
					ArrayList backup = new ArrayList();
					FileRelated.FindAll(this.BackupPath,"*.loc",ref backup);
					if (backup != null)
						if (backup.Count > 0)
					{
						for (int i=0;i<backup.Count;i++)
						{
							FileInfo check = (FileInfo) backup[i];
							string checkname = Path.GetFileName(check.FullName.ToLower());
							string imname = Path.GetFileName(im.FullName.ToLower());
							// File names are compared without case; a matching time and a matching
							// length together are needed to skip the copy.
							if (checkname.CompareTo(imname)==0)
							{
								bool boolok = false;
								if (check.LastWriteTime == im.LastWriteTime)
									boolok = true;
								if (check.Length != im.Length)
									boolok = false;

								if (boolok)
								{
									if (_errorlogger != null)
										_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Debug,"Backup skipped : "+check.FullName);
									return true;
								}
							}
						}
					}

				}
				catch
				{
					;
				}

				// Old folders are pruned only when the newest file is backed up, and this happens
				// before the copy.
				if (filendx == 0)
					this.CleanupBackup();

				string newloc;
				LocationManager.CopyLocation(im.FullName,im.DirectoryName,desiname,out newloc);

				if (_errorlogger != null)
					_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Debug,"Backup To =" + newloc);
			}
			catch (Exception e)
			{
				if (_errorlogger != null)
					_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Error,"Backup Exception-B",e);
				return false;
			}

			return true;
		}

		public void CleanupBackup()
		{
			try
			{

				int backupsize =0;
				int i = 0;
				do
				{
					// Each pass deletes the oldest folder while 15 or more remain, for up to 20
					// passes. With 17 folders, three are deleted and 14 remain. A failed lookup
					// leaves the count at 0 and also stops the loop.
					string oldestname = this.FindBackupFolder(BackupFolderType.Oldest,out backupsize);

					if (backupsize < 15)
						return;

					if (_errorlogger != null)
						_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Debug,"Backup Delete Site =" + oldestname);

					if (oldestname != null && oldestname.Length > 0)
						LocationManager.DeleteSite(oldestname);
				}
				while(++i < 20);

			}
			catch (Exception e)
			{
				if (_errorlogger != null)
					_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Error,"Backup Exception-A",e);
			}
		}

		public string FindBackupFolder(BackupFolderType ftype,out int count)
		{
			count = 0;
			try
			{
				
				// Any error, including an empty folder list where the index falls out of range, is
				// logged and returns null with count 0.
				string[] folders = Directory.GetDirectories(_backuppath);
				ArrayList newlist = new ArrayList();
				foreach (string item in folders)
				{
					DirectoryInfo info = new DirectoryInfo(item);
					newlist.Add(info);
				}

				newlist.Sort(new BackupFolderSort());

				int count2 = newlist.Count;
				
				DirectoryInfo one;
				// The list is newest first, so Oldest takes the last entry and Newest the first.
				if (ftype == BackupFolderType.Oldest)
					one = (DirectoryInfo) newlist[count2-1]; else
					one = (DirectoryInfo) newlist[0];

				count = count2;
				return one.FullName;
			}
			catch (Exception e)
			{
				if (_errorlogger != null)
					_errorlogger.Log(WolfErrorLog.ErrorMessageLevel.Error,"Backup Exection",e);
			}
			return null;
		}

	}
}
