namespace com.PrineRex.Reports
{
	using System;
	using System.IO;
	using System.Windows.Forms;
	using System.Drawing;
	using com.PrineRex.Utilities;

	/// <summary>
	/// Operates on the Equipment folder in My Documents to access details 
	/// regarding equipment used in the testing.
	/// 
	/// This includes the RTF descriptios for the equipment to be included in reports
	/// and a library of photos of the equipment which may be included in reports as well.
	/// 
	/// The photos are *.jpg images with names equal to the equipment model numbers.
	/// </summary>
	public class Equipment
	{
		string[] _models;
        string[] _maps;

		public string[] ModelNumbers{get{return _models;}}

        public static string RootPath
        {
            get
            {
					// The per-user Documents path is only the default; a "Directory:Equipment"
					// registry value replaces it when present, and a trailing backslash is added
					// so callers can append file names directly.
					string startpath =Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                startpath += "\\PrineRex\\Advanced Report Generator\\Equipment\\";
                startpath = (string)RegistryRelated.GetRENTALIXRegistryItem("Directory:Equipment", startpath);
                if( !startpath.EndsWith("\\"))
                    startpath += "\\";
                return startpath;
            }
        }

        string _path = "";
		public Equipment()
		{
            _path = RootPath;

			try
			{
				// If the folder is missing or unreadable, the catch returns early, leaving both
				// _models and _maps null, so ModelNumbers can be null.
				string[] files = Directory.GetFiles( _path, "*.rtf");
				if(files == null) return;

				_models = new string[files.Length];
				for( int i = 0; i < files.Length; i++)
				{
					string s = DirectoryRelated.RemovePath( files[i] );
					s = DirectoryRelated.RemoveExt( s );
                    _models[i] = s.ToUpper();
				}
			}
			catch{return;}

			// now load in the name map file.
			_maps = FileRelated.ReadTextFile(_path + "names.ini");

			try
			{
				if(_maps != null)
				{
					// Each names.ini line is tested against every model; the first other model
					// whose lowercased number occurs in that line is swapped into slot i, so model
					// order loosely follows line order in names.ini. Lines past the model count
					// still swap, because the index guard only checks i.
					for( int i = 0; i < _maps.Length; i++)
					{   // sort names into more logical order
						string u = _maps[i].ToLower();
						for ( int j = 0; j < _models.Length; j++)
						{
							if (j != i)
							{
								string v = _models[j].ToLower();
								if(u.LastIndexOf(v) >= 0 && i < _models.Length && j < _models.Length)
								{
									string tmp = _models[i];
									_models[i] = _models[j];
									_models[j] = tmp;
									break;
								}
							}
						}
					}
				}
			}
            catch (Exception) 
            { 
            }
		}

		/// <summary>
		/// Reads the RTF description for the equipment.
		/// </summary>
		/// <param name="model">string Model number</param>
		/// <returns>string RTF description for the model</returns>
		public string GetDescription(string model)
		{
			string s = FileRelated.ReadTextFromFile( _path + model + ".rtf" );
			if(s == null) s = "";
			return s;
		}

		/// <summary>
		/// Just to be consistant, this function calls WriteTextFile to
		/// place RTF description for the equipment in this folder.
		/// </summary>
		/// <param name="model">string Model number as the filename</param>
		/// <param name="description">string Actual RTF content</param>
		/// <returns>bool True when successful</returns>
		public bool SetDescription(string model, string description)
		{
			return FileRelated.WriteTextFile(_path + model + ".rtf", description, false);
		}

		/// <summary>
		/// Deletes the equipment entry, not this does not delete the image!
		/// </summary>
		public bool Delete(string model)
		{
			string p = _path;
			p += model;
			p += ".rtf";

			try
			{
				// Clearing attributes first lets read-only description files be deleted; a missing
				// file makes SetAttributes throw, giving false.
				File.SetAttributes(p, FileAttributes.Normal);
				File.Delete(p);
				return true;
			}
			catch
			{ return false; }
		}


		/// <summary>
		/// Attempts to get a more readable 'short' description for
		/// the equipment from the names.ini file. If none exists
		/// (or no mapping was found in the file) simply returns
		/// the model number.
		/// </summary>
		/// <param name="model">string Model number (must match filename)</param>
		/// <returns>string</returns>
		public string GetShortDescription(string model)
		{
			try
			{
				if(_maps == null)
					return model;

				for(int j = 0; j<_maps.Length; j++)
				{
					// Matching is by substring on the uppercased line, so a model that is part of
					// a longer model number can pick up the longer model's line; the model is not
					// uppercased here, so lowercase input never matches.
					if(_maps[j].ToUpper().LastIndexOf(model)>=0)
					{ return _maps[j]; }
				}

				// if we get to here then show the model number
				return model;
			}
			catch{}
			return model;
		}

		/// <summary>
		/// Locates the first file with a given extension
		/// that contains part (or all of) the string model.
		/// Thus "SHT073E" could return "SHT073E-67.jpg".
		/// Special characters such as "-" will automatically
		/// be excluded if needed to make the match.
		/// </summary>
		/// <param name="model">string Model</param>
		/// <param name="ext">strung Extension (should include full stop '.')</param>
		/// <param name="fullpath">string Full path to file</param>
		/// <returns>True if a file was found</returns>
		public bool FindPathFor( string model, string ext, out string fullpath )
		{
			fullpath = "";
			// A caller passing ".jpg" gets ".jpg." here, so the search pattern becomes "*.jpg.";
			// the search result follows the Directory.GetFiles pattern rules.
			if( ! ext.EndsWith(".") )
				ext += ".";

			string[] files = Directory.GetFiles( _path, "*" + ext);
			foreach(string s in files)
			{
				string filename = DirectoryRelated.RemovePath( s );
				string name = "";

				// Dashes are stripped only from the file name, not from the model, so
				// "SHT073E-67.jpg" becomes "SHT073E67.jpg" and still contains "SHT073E".
				foreach (Char x in filename) 
				{
					if (x != '-') 
						name += x.ToString();
				}

				// if they match - return the full path to the file
				if ((_path + name).ToLower().IndexOf(model.ToLower())>0)
				{
                    fullpath = s;
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Returns an Image (the application is responsible for
		/// disposing of the image when done)
		/// </summary>
		/// <param name="model"></param>
		/// <returns>Image</returns>
		public Image GetPhoto(string model)
		{
			try
			{
				string s = _path;
				s += model;

				// try to open the bmp and fall back to the JPEG type (see below)	
				if(File.Exists(s+".bmp")) 
				{
					Bitmap b1 = ImageRelated.Load(s + ".bmp");
					return b1;
				}

				// try to open the jpeg
				if(File.Exists(s+".jpg")) 
				{
					Bitmap b1 = ImageRelated.Load(s + ".jpg");
					return b1;
				}

				string fullpath;
				if(FindPathFor( model, ".jpg", out fullpath ))
				{
					Bitmap b = ImageRelated.Load(fullpath);
					return b;
				}

				// bitmap was not found, this may be because the filename is longer than it should be
				// the extra part will typically be "-##" when that is really the version number.
				if(FindPathFor( model, ".bmp", out fullpath ))
				{	
					Bitmap b = ImageRelated.Load(fullpath);
					return b;
				}
			}
			catch
			{}

			return null;
		}


        public bool CopyPhoto(string model, string photopath)
        {
            string p = _path;
            p += model;
            string ext = DirectoryRelated.GetExt(photopath);
            // The copy keeps the source extension, so a .bmp source produces model.bmp, which
            // GetPhoto also looks for. An existing file with that name is overwritten.
            p += "." ; p += ext;	// will always use whatever image we have

            try
            {
                System.IO.File.Copy(photopath, p, true);
                return true;
            }
            catch
            {
            }
            return false;
        }

		/// <summary>
		/// Simple service to provide access to the editor stuff contained in the
		/// helper class.
		/// </summary>
		public static void ShowEditor()
		{
			EditEquipment ee = new EditEquipment();
			ee.ShowDialog();
		} // ShowEditor

		/// <summary>
		/// Invokes the window to create new equipment entries,
		/// then adds the new model number to an existing list.
		/// 
		/// Return the model string that was created, or Empty
		/// if there match was found.
		/// </summary>
		public static string NewEquipment()
		{
			try
			{
				TextInput ti = new TextInput("New Equipment", "Enter Model Number for Equipment", "", true );
				if(ti.ShowDialog() == DialogResult.OK)
				{
					Equipment eq = new Equipment();
					string newequip = ti.Value.Trim();
					// Only spaces are rejected; the trimmed text is otherwise used as a file name
					// unchanged.
					if (newequip.IndexOf(' ') >= 0) 
					{ 
						MessageBox.Show("Model numbers for equipment may not contain spaces, please use a dash (-) instead.", "Add Equipment", MessageBoxButtons.OK, MessageBoxIcon.Stop );
						return "";
					}
					if(newequip.Length > 0)
					{
						RichEditText ret = new RichEditText("Edit the equipment text", "", null, false);
						if(ret.ShowDialog() == DialogResult.OK)
						{
							// The description is written before the photo prompt, so cancelling
							// the photo still leaves the new entry in place, and a failed write is
							// not reported.
							eq.SetDescription( newequip, ret.EditedRTF );

							if(DialogResult.Yes == MessageBox.Show("Would you like to add a photo of the equipment?", "Add Photo", 
								MessageBoxButtons.YesNo, MessageBoxIcon.Question))
							{
								OpenFileDialog dialog = new OpenFileDialog();
								dialog.Filter = "Image (*.jpg)|*.jpg";
								dialog.FilterIndex = 0;
								dialog.Title = "Select Image";
								if(System.Windows.Forms.DialogResult.OK == dialog.ShowDialog())
								{
									eq.CopyPhoto(newequip, dialog.FileName );
								}
							}
							// The model is returned even if the photo copy fails, since
							// CopyPhoto's result is ignored.
							return newequip;
						}
					}
				}
			}
			catch{}
			return "";
		} // NewEquipment
	} // class
} // namespace
