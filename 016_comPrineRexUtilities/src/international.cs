/*
 * Loads UI text for one language from an encrypted XML resource into lookup tables, then answers
 * text requests with fallbacks. The language comes from a registry setting, the application's
 * preferred language, or an explicit enum value. Init decrypts messages.sxm and copies the
 * message, button and menu entries that carry that language's attribute into hashtables. The
 * Lookup methods read those tables and fall back to a caller-supplied default when an entry is
 * missing or blank. GlobalResources shares one loaded instance, and ReInit reloads it after the
 * language setting changes.
 */
using Microsoft.Win32;
using System;
using System.Collections;
using System.Runtime.Versioning;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

namespace com.PrineRex.Utilities
{
	public class International
	{
		public enum Languages
		{
			English,
			French,
			Spanish,
			Portuguese,
			Italian,
			German,
			Arabic,
			Korean,
			Chinese,
			Finnish,
		};
		public enum GenericMessage
		{
			NoProbes,
			NoProbesError,
			Error,
			ProbesStabilizing,
			AreYouSure,
			Logging,
			ConfirmOverwrite,
		};
		
		/// <summary>
		/// Set to true when the current thread's culture uses a comma decimal separator. Only the
		/// registry-driven constructor sets it, and nothing resets it to false.
		/// </summary>
		private static bool _formatnumberswithcomma = false;
		public static bool FormatNumbersWithComma
		{
			get
			{
				return _formatnumberswithcomma;
			}
		}

		/// <summary>
		/// The message and button tables map id to text. _menulookup maps English menu text to the
		/// translation, and _menuidlookup maps menu id to the translation.
		/// </summary>
		private Hashtable _messagelookup = new Hashtable();
		private Hashtable _menulookup = new Hashtable();
		private Hashtable _menuidlookup = new Hashtable();
		private Hashtable _buttonlookup = new Hashtable();
		private Languages _selectedlanguage;
		private ArrayList _availablelanguages = new ArrayList();
		private string _languagefontname = "";

		public International()
		{
			WolfApplicationInfo WAI = new WolfApplicationInfo();

			WolfRegistry registry = new WolfRegistry("UI");
			// An empty registry value falls back to the application's preferred language.
			string usercode = (string)registry.GetRegistryItem("Language","");
			if(usercode.Length > 0) 
			{
				Init(usercode);
			}
			else
			{
				Init(WAI.PreferredLanguage);
			}

			if(Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator.Contains(","))
			{
				_formatnumberswithcomma = true;
			}
		}

		/// <summary>
		/// Clears every table and reloads only when the registry holds a language. With no registry
		/// value the tables stay empty, and lookups return their fallbacks until the next load.
		/// </summary>
		public void ReInit()
		{
			_messagelookup.Clear();
			_menulookup.Clear();
			_menuidlookup.Clear();
			_buttonlookup.Clear();
			_availablelanguages.Clear();

			WolfRegistry registry = new WolfRegistry("UI");
			string usercode = (string)registry.GetRegistryItem("Language","");
			if(usercode.Length > 0) 
			{
				Init(usercode);
			}
		}

		public Languages SelectedLanguage
		{
			get
			{
				return _selectedlanguage;
			}
		}
		public ArrayList AvailableLanguages
		{
			get
			{
				return _availablelanguages;
			}
		}

		/// <summary>
		/// Builds a new list on every call, so callers may change it freely. Its order puts Finnish
		/// third, unlike the enum.
		/// </summary>
		public static ArrayList AllLanguages
		{
			get
			{
				return new ArrayList(){	Languages.English, 
				   						Languages.French, 
										Languages.Finnish, 
										Languages.Spanish, 
										Languages.Portuguese, 
										Languages.Italian,
										Languages.German,
										Languages.Arabic,
										Languages.Korean,
										Languages.Chinese,
				};
			}
		}


		public string LanguageAttributeString
		{
			get
			{
				return _selectedlanguage.ToString();
			}
		}

		/// <summary>
		/// Skips the registry and the decimal-separator check. The lower-cased enum name is the XML
		/// attribute that gets read.
		/// </summary>
		public International(Languages language)
		{
			string langcode = language.ToString().ToLower();
			_selectedlanguage = language;
			Init(langcode.ToLower());
		}


		/// <summary>
		/// The outer handler catches every failure, including a name that is not a Languages member
		/// or an unreadable resource, and keeps whatever was loaded so far.
		/// </summary>
		private void Init(string langattr)
		{
            try
			{	
				langattr = langattr.ToLower();
				// Parsed case-insensitively. The lower-cased langattr also names the attribute
				// read from each entry, for example "french".
				_selectedlanguage = (Languages)Enum.Parse(typeof(Languages), langattr, true);

				if(langattr.CompareTo("korean")==0)
				{
					_languagefontname = "Malgun Gothic";
				}

				WolfPaths paths = new WolfPaths();
				XmlDocument doc;
				doc = SecureXML.Decrypt(paths.ApplicationFolder + @"messages.sxm");

				XmlNode msgs = null;
				XmlNode buts = null;
				XmlNode menu = null;

				try
				{
					// If the languages attribute is missing, AvailableLanguages holds just
					// "English".
					string[] langs = doc.DocumentElement.Attributes["languages"].Value.Split(',');
					foreach(string lang in langs)
					{
						_availablelanguages.Add(lang);
					}
				}
				catch
				{
					_availablelanguages.Add("English");
				}
				
				// If a section occurs more than once, the last one wins.
				foreach(XmlNode n in doc.DocumentElement.ChildNodes)
				{
					if(n.Name.CompareTo("messages")==0)
					{
						msgs = n;
					}
					if(n.Name.CompareTo("buttons")==0)
					{
						buts = n;
					}
					if(n.Name.CompareTo("menus")==0)
					{
						menu = n;
					}
				}
				
                if(msgs != null)
				{
					// An entry lacking an id or this language's attribute throws and is skipped. A
					// repeated id makes Hashtable.Add throw, so the first entry is kept.
					foreach(XmlNode n in msgs)
					{
						try
						{	
							string id = n.Attributes["id"].Value;
							string txt = n.Attributes[langattr].Value;
							_messagelookup.Add(id,txt);
						}
						catch{};
					}
				}
				if(menu != null)
				{
					foreach(XmlNode n in menu)
					{
						try
						{	
							string ti = n.Attributes["english"].Value;
							string te = n.Attributes[langattr].Value;
							_menulookup.Add(ti,te);
							string mid = n.Attributes["id"].Value;
							// An empty id still records the English-keyed entry but adds nothing
							// to the id table.
							if(mid.Length > 0) 
							{
								_menuidlookup.Add(mid,te);
							}
						}
						catch{};
					}
				}
				if(buts != null)
				{
					foreach(XmlNode n in buts)
					{
						try
						{	
							string id = n.Attributes["id"].Value;
							string txt = n.Attributes[langattr].Value;
							_buttonlookup.Add(id,txt);
						}
						catch{};
					}
				}

            } 
			catch(Exception)
			{
			}
		}

		public string GetLanguageFontName()
		{
			return _languagefontname;
		}
		/// <summary>
		/// The "!Error" backup marks a miss: for an unknown id "XYZ" the result becomes
		/// "!Error:XYZ".
		/// </summary>
		public string Lookup(string id)
		{
			return Lookup(id,"!Error");
		}
		/// <summary>
		/// NoProbesError puts "Error:" in front of the NOPROBE text. A value with no case returns
		/// "Error".
		/// </summary>
		public string Lookup(GenericMessage generic)
		{
			switch(generic)
			{
				case GenericMessage.NoProbesError:
					return( "Error:" + Lookup("NOPROBE") );
				case GenericMessage.NoProbes:
					return( Lookup("NOPROBE") );
				case GenericMessage.ProbesStabilizing:
					return( Lookup("STABILIZING") );
				case GenericMessage.Error:
					return( Lookup("GENERICERROR") );
				case GenericMessage.AreYouSure:
					return( Lookup("CONFIRM") );
				case GenericMessage.Logging:
					return( Lookup("MODELOGGING") );
				case GenericMessage.ConfirmOverwrite:
					return( Lookup("OVERWRITE") );
			}
			return "Error";
		}
		public string Lookup(string id,string backup)
		{
			string s = backup;
			try
			{	
				s = (string)_messagelookup[id];
				if(s == null)
				{
					s = backup;
				}
				if(s == "")
				{
					s = backup;
				}
			} 
			catch
			{
				s = backup;
			}
			if(s.Trim().Length == 0)
			{
				s = backup;
			}
			// Any result starting with '!', whether from the table or the backup, is replaced by
			// "!Error:" plus the id.
			if(s != null && s.Length > 0)
			{
				if(s[0] == '!')
				{
					s = "!Error:" + id;
				}
			}
			return s;
			
		}
		/// <summary>
		/// Replaces every "%s" with substitute, so "Found %s probes" with "3" gives "Found 3
		/// probes". Unlike the two-argument form, it makes no '!' check.
		/// </summary>
		public string Lookup(string id,string backup,string substitute)
		{
			string s = backup;
			try
			{	
				s = (string)_messagelookup[id];
				if(s == null)
				{
					s = backup;
				}
				if(s.Trim().Length == 0)
				{
					s = backup;
				}
			} 
			catch
			{
				s = backup;
			}
			s = s.Replace("%s",substitute);
			return s;
			
		}
		public string ButtonLookup(string id,string backup)
		{
			string b = backup;
			try
			{	
				b = (string)_buttonlookup[id];
				if(b == null)
				{
					return backup;
				}
			} 
			catch
			{
				b = backup;
			}
			if(b.Trim().Length == 0)
			{
				return backup;
			}
			return b;
		}
		/// <summary>
		/// Notes live in the button table under a NOTE_ prefix, which is added unless the id
		/// already starts with it. "LOW" is looked up as "NOTE_LOW".
		/// </summary>
		public string NoteLookup(string id,string backup)
		{
			string b = backup;
			try
			{	
				if(id.IndexOf("NOTE_")!=0)
				{
					id = "NOTE_"+id;
				}
				b = (string)_buttonlookup[id];
				if(b == null)
				{
					return backup;
				}
			} 
			catch
			{
				b = backup;
			}
			if(b.Trim().Length == 0)
			{
				return backup;
			}
			return b;
		}



		/// <summary>
		/// An id match takes precedence, and otherwise the English text is the key. The English
		/// text itself is returned when neither table gives non-blank text.
		/// </summary>
		public string MenuLookup(string english,string id)
		{
			string m = english;
			try
			{	
				if(id.Length > 0 && _menuidlookup.Contains(id))
				{
					m = (string)_menuidlookup[id];
					if(m.Trim().Length == 0)
					{
						return english;
					}
					return m;
				}
			}
			catch{}
			try
			{	
				m = (string)_menulookup[english];
				if(m == null)
				{
					return english;
				}
			}
			catch
			{
				m = english;
			}
			if(m.Trim().Length == 0)
			{
				return english;
			}
			
			return m;
		}
	}

	/// <summary>
	/// The static initializer creates Resource before the class is first used, reading the registry
	/// language once. Call ReInit on it to reload.
	/// </summary>
	public static class GlobalResources
	{
		public static International Resource = new International();
	}
}
