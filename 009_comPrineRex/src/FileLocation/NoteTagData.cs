using System;
using System.Collections;

namespace com.PrineRex.FileLocation
{
	/// <summary>
	/// Carries what a note tree node needs: note type, file path, display text, whether the user
	/// can add notes of this kind, and whether it is a site-level note.
	/// </summary>
	public class NoteTagData
	{
		string _path="";
		string _text="";
		bool _addable;
		bool _sitenote=false;
		
		object _data;
		
		
		Notes.NoteType _notetype;
		
		
		
		/// <summary>
		/// Leaves the path and text empty and the type at its default value.
		/// </summary>
		public NoteTagData()
		{
			
		}
		
		/// <summary>
		/// Constructor where the use of sitenote defaults to false.
		/// </summary>
		/// <param name="nt">type of note</param>
		/// <param name="fullpath">full path of the label including the file name</param>
		/// <param name="text">text displayed</param>
		/// <param name="addable">Flag indicating wether or not this is a type of note you can add. e.g. text notes are addable but outputfiles are generated </param>
		public NoteTagData(Notes.NoteType nt,string fullpath, string text, bool addable)
		{	
			_notetype=nt;
			_path=fullpath;
			_text=text;
			_addable=addable;
		}
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="nt">type of note</param>
		/// <param name="fullpath">full path of the label including the file name</param>
		/// <param name="text">text displayed</param>
		/// <param name="addable">Flag indicating wether or not this is a type of note you can add. e.g. text notes are addable but outputfiles are generated </param>
		public NoteTagData(Notes.NoteType nt,string fullpath, string text, bool addable,bool sitenote)
		{	
			_notetype=nt;
			_path=fullpath;
			_text=text;
			_addable=addable;
			_sitenote=sitenote;
		}
		/// <summary>
		/// Equality ignores Text and Data, so two tags that differ only in display text or check
		/// data count as equal.
		/// </summary>
		public bool IsEqual(NoteTagData t)
		{
			if (t==null)
				return false;
			
			bool result=true;
			
			if (Type!=t.Type)
				result=false;
			if (NotePath!=t.NotePath)
				result=false;
			if (SiteNote!=t.SiteNote)
				result=false;
			if (Addable!=t.Addable)
				result=false;
			
			return result;
		}
		public string NotePath
		{
			get
			{
				return _path;
			}
		}
		public string Text
		{
			get
			{
				return _text;
			}
		}
		public bool Addable
		{
			get
			{
				return _addable;
			}
			set
			{
				_addable=value;
			}
		}
		/// <summary>
		/// Flag to indicate a note at the site level rather than the location level.
		/// These levels have different file names but have a similar job.
		/// </summary>
		public bool SiteNote
		{
			get
			{
				return _sitenote;
			}
			set
			{
				_sitenote=value;
			}
		}
		/// <summary>
		/// A small piece of error checking data to help find LLog note files that are out of order.
		/// Required for multi-note objects.
		/// </summary>
		public object Data
		{
			get
			{
				return _data;
			}
			set
			{
				_data=value;
			}
		}
		public Notes.NoteType Type
		{
			get
			{
				return _notetype;
			}
		}

		
		/// <summary>
		/// Multi-note types can hold several files per location, such as numbered photos; every
		/// other type is a single file.
		/// </summary>
		public static bool IsMultiNote (Notes.NoteType nt)
		{
			if (nt==Notes.NoteType.User)
				return true;
			if (nt==Notes.NoteType.Videos)
				return true;
			if (nt==Notes.NoteType.XMLForm)
				return true;
			if (nt==Notes.NoteType.Photos)
				return true;
			if (nt==Notes.NoteType.Report)
				return true;
			
			return false;
		}
	}
	
	
	public class PhotoNoteSortMostRecent : IComparer
	{
		public PhotoNoteSortMostRecent()
		{
		}
		
		/// <summary>
		/// Sorts photo note paths by photo number, highest first, so the newest photo comes first.
		/// </summary>
		int IComparer.Compare(object x, object y)
		{
			string s1=(string)x;
			string s2=(string)y;
			
			int n1=0;
			int n2=0;
			// If a name cannot be parsed, its number stays 0, so it sorts after every numbered
			// photo; if neither parses, the pair counts as equal.
			try
			{
				n1=Notes.GetPhotoNumber(s1);
				n2=Notes.GetPhotoNumber(s2);
			}
			catch{}
			if (n1<n2)
				return 1;
			if (n1>n2)
				return -1;
			return 0;
		}
	}
}
