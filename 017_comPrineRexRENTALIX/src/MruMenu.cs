using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.Win32;

namespace com.PrineRex.RENTALIX
{
	/// <summary>
	/// Most-recently-used file list on a menu, newest first, at most MaxEntries files. The base
	/// class fills the given item's submenu; the list is kept under HKCU\registryKey as values
	/// File1, File2, ...
	/// </summary>
	public class MruMenu
	{
		public delegate void ClickedHandler(int number, String filename);

		protected MenuItem _recentFileMenuItem;
		protected ClickedHandler _clickedHandler;
		protected string _registryKeyName;
		protected List<string> _files = new List<string>();
		public int MaxEntries = 4;

		public MruMenu(MenuItem recentFileMenuItem, ClickedHandler clickedHandler, string registryKeyName)
		{
			_recentFileMenuItem = recentFileMenuItem;
			_clickedHandler = clickedHandler;
			_registryKeyName = registryKeyName;
			Rebuild();
		}

		public string[] GetFiles()
		{
			return _files.ToArray();
		}

		/// <summary>Adds a file at the top; a file already listed moves to the top.</summary>
		public void AddFile(string filename)
		{
			if (filename == null || filename.Length == 0)
				return;
			Remove(filename);
			_files.Insert(0, filename);
			if (_files.Count > MaxEntries)
				_files.RemoveRange(MaxEntries, _files.Count - MaxEntries);
			Rebuild();
		}

		/// <summary>Adds the files so that the first one ends on top.</summary>
		public void AddFiles(string[] filenames)
		{
			for (int i = filenames.Length - 1; i >= 0; i--)
				AddFile(filenames[i]);
		}

		public void RemoveFile(string filename)
		{
			Remove(filename);
			Rebuild();
		}

		private void Remove(string filename)
		{
			_files.RemoveAll(delegate(string f) { return String.Compare(f, filename, StringComparison.OrdinalIgnoreCase) == 0; });
		}

		public void LoadFromRegistry()
		{
			_files.Clear();
			using (RegistryKey key = Registry.CurrentUser.OpenSubKey(_registryKeyName))
			{
				if (key != null)
				{
					for (int i = 1; i <= MaxEntries; i++)
					{
						string f = key.GetValue("File" + i) as string;
						if (f != null && f.Length > 0)
							_files.Add(f);
					}
				}
			}
			Rebuild();
		}

		public void SaveToRegistry()
		{
			using (RegistryKey key = Registry.CurrentUser.CreateSubKey(_registryKeyName))
			{
				for (int i = 1; i <= MaxEntries; i++)
				{
					if (i <= _files.Count)
						key.SetValue("File" + i, _files[i - 1]);
					else
						key.DeleteValue("File" + i, false);
				}
			}
		}

		protected MenuItem MakeItem(int number)
		{
			string filename = _files[number];
			MenuItem item = new MenuItem("&" + (number + 1) + " " + filename);
			item.Click += delegate { _clickedHandler(number, filename); };
			return item;
		}

		protected virtual void Rebuild()
		{
			_recentFileMenuItem.MenuItems.Clear();
			for (int i = 0; i < _files.Count; i++)
				_recentFileMenuItem.MenuItems.Add(MakeItem(i));
			_recentFileMenuItem.Enabled = _files.Count > 0;
		}
	}

	/// <summary>
	/// The list shown inline in the parent menu, in place of the given item (which stays hidden).
	/// </summary>
	public class MruMenuInline : MruMenu
	{
		private List<MenuItem> _shown;

		public MruMenuInline(MenuItem recentFileMenuItem, ClickedHandler clickedHandler, string registryKeyName)
			: base(recentFileMenuItem, clickedHandler, registryKeyName)
		{
		}

		protected override void Rebuild()
		{
			Menu parent = _recentFileMenuItem.Parent;
			if (parent == null)
			{
				base.Rebuild();
				return;
			}
			if (_shown == null)
				_shown = new List<MenuItem>();
			foreach (MenuItem m in _shown)
				parent.MenuItems.Remove(m);
			_shown.Clear();
			_recentFileMenuItem.Visible = false;
			int at = _recentFileMenuItem.Index;
			for (int i = 0; i < _files.Count; i++)
			{
				MenuItem item = MakeItem(i);
				parent.MenuItems.Add(at + i, item);
				_shown.Add(item);
			}
		}
	}
}
