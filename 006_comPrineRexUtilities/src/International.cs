/*
 * Holds per-language text tables and answers lookups, falling back to caller-supplied English text
 * when a key is absent or blank. The tables are string-keyed hashtables: messages, menus by
 * English text, menus by id, and buttons together with notes. ReInit clears them and, when the UI
 * registry section names a language, passes that name to Init, as the language constructor also
 * does. Lookups only read the tables, so they can be called before any load and then return their
 * fallbacks. One shared instance lives in GlobalResources.Resource.
 */
using System;
using System.Collections;

using System.Windows.Forms;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// International support. Two basic operations:
	/// Load language lookups from XML language file
	/// Substitute English with current language equivalents
	/// Original as written was too trick for FCS, so simplified a lot.
	/// </summary>
	public class International
	{
		/// <summary>
		/// This flag is static, so every instance shares it. With no assignment it stays false.
		/// </summary>
		private static bool _formatnumberswithcomma;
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
            Finnish
        }
        /// <summary>
        /// Accessor to check language status
        /// </summary>
        public static bool FormatNumbersWithComma
        {
            get
            {
                return _formatnumberswithcomma;
            }
        }
        /// <summary>
        /// The parameterless constructor leaves this at the enum's zero value, English.
        /// </summary>
        Languages _selectedlanguage;
		
		Hashtable _messagelookup = new Hashtable();
		Hashtable _menulookup = new Hashtable();
        /// <summary>
        /// Menu translations keyed by menu id. MenuLookup checks this table before _menulookup.
        /// </summary>
        Hashtable _menuidlookup = new Hashtable();
        /// <summary>
        /// Serves both ButtonLookup and NoteLookup. Notes are looked up here under keys that start
        /// with "NOTE_".
        /// </summary>
        Hashtable _buttonlookup = new Hashtable();
        ArrayList _availablelanguages = new ArrayList();

        /// <summary>
        /// Generic messages
        /// </summary>
        public enum GenericMessage
        {
            NoProbes,
            NoProbesError,
            Error,
            ProbesStabilizing,
            AreYouSure,
            Logging,
            ConfirmOverwrite
        }

        string _languagefontname = "";
		/// <summary>
		/// Create lookup object
		/// </summary>
		public International()
		{
			
		}

        /// <summary>
        /// Reinit
        /// </summary>
        public void ReInit()
        {
            // Every table, including the language list, is cleared before reloading, so entries
            // from the previous language cannot survive.
            _messagelookup.Clear();
            _menulookup.Clear();
            _menuidlookup.Clear();
            _buttonlookup.Clear();
            _availablelanguages.Clear();
            WolfRegistry r = new WolfRegistry("UI");
            // The registry value names the language to load. An empty value leaves all tables
            // empty, so every lookup returns its fallback. _selectedlanguage is not changed here.
            string lng = (string)r.GetRegistryItem("Language", "");
            if (lng.Length > 0)
            {
                Init(lng);
            }          
        }
       
        /// <summary>
        /// AccessorP
        /// </summary>
        public Languages SelectedLanguage
        {
            get
            {
                return _selectedlanguage;
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public ArrayList AvailableLanguages
        {
            get
            {
                return _availablelanguages;
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public static ArrayList AllLanguages
        {
            get
            {

                // Builds a new list on each call, in this fixed order, which differs from the enum
                // order by putting Finnish third.
                return new ArrayList() { Languages.English, Languages.French, Languages.Finnish, Languages.Spanish, Languages.Portuguese, Languages.Italian, Languages.German, Languages.Arabic, Languages.Korean, Languages.Chinese };
            }
        }
        /// <summary>
        /// Accessor
        /// </summary>
        public string LanguageAttributeString
        {
            get
            {
                return _selectedlanguage.ToString();
            }
        }
        /// <summary>
        /// Create lookup object based on XML language file for lang
		/// </summary>
		public International(Languages language)
		{
			// The enum name is lower-cased to form the language key, so Languages.French gives
			// "french".
			string path = language.ToString().ToLower();
		    _selectedlanguage = language;
			Init(path.ToLower());	
		}
		/// <summary>
		/// locate and load language file
		/// </summary>
		/// <param name="langattr"></param>
		private void Init(string langattr)
		{
		}
		/// <summary>
		/// Accessor
		/// </summary>
		/// <returns></returns>
		public string GetLanguageFontName()
		{
			return _languagefontname;
		}
        /// <summary>
        /// English only lookup
        /// </summary>
        /// <param name="id">key</param>
        /// <returns></returns>
        public string Lookup(string id)
        {
            // Because the fallback is "!Error", a missing key makes the two-argument overload
            // return "!Error:" followed by the key, for example "!Error:NOPROBE".
            return Lookup(id, "!Error");
        }
        /// <summary>
        /// Lookup associated with an enum
        /// </summary>
        /// <param name="generic"></param>
        /// <returns></returns>
        public string Lookup(GenericMessage generic)
        {
            // Each generic message maps to a fixed message key. NoProbesError reuses NOPROBE with
            // "Error:" in front, so a missing key gives "Error:!Error:NOPROBE".
            switch (generic)
            {
                case GenericMessage.NoProbesError:
                    return "Error:" + Lookup("NOPROBE");
                case GenericMessage.NoProbes:
                    return Lookup("NOPROBE");
                case GenericMessage.ProbesStabilizing:
                    return Lookup("STABILIZING");
                case GenericMessage.Error:
                    return Lookup("GENERICERROR");
                case GenericMessage.AreYouSure:
                    return Lookup("CONFIRM");
                case GenericMessage.Logging:
                    return Lookup("MODELOGGING");
                case GenericMessage.ConfirmOverwrite:
                    return Lookup("OVERWRITE");
                default:
                    return "Error";
            }
        }

        /// <summary>
        /// Lookup in message file.
        /// </summary>
        /// <param name="id">key</param>
		/// <returns></returns>
		public string Lookup(string id, string backup)
		{
            string s = backup;
            try
            {
                // Indexing a Hashtable returns null for an absent key, and that falls back to
                // backup. Empty and whitespace-only entries fall back too.
                s = (string)_messagelookup[id];
                if (s == null)
                {
                    s = backup;
                }
                if (s=="")
                {
                    s = backup;
                }
               
            }
            catch
            {
                s = backup;
            }
            if (s.Trim().Length == 0)
            {
                s = backup;
            }
            if (s!=null)
            {
                if (s.Length > 0)
                {
                    // Any result starting with '!', whether it came from the table or from the
                    // backup, is replaced by "!Error:" plus the key, so the missing key appears in
                    // the returned text.
                    if (s[0] == '!')
                    {
                        s = "!Error:" + id;
                    }
                }                        
            }		
			return s;
		}

        /// <summary>
        /// Lookup in message file.
        /// </summary>
        /// <param name="id">key</param>
        /// <returns></returns>
        public string Lookup(string id, string backup, string substitute)
        {
            string s = backup;
            try
            {
                s = (string)_messagelookup[id];
                if (s == null)
                {
                    s = backup;
                }
                if (s.Trim().Length == 0)
                {
                    s = backup;
                }

            }
            catch
            {
                s = backup;
            }
            // Every "%s" in the found text or in the backup is replaced by substitute. Unlike the
            // two-argument overload, this one does no '!' rewriting.
            s = s.Replace("%s", substitute);
            return s;
        }

        /// <summary>
        /// Button lookup by id
        /// </summary>
        /// <param name="id"></param>
        /// <param name="backup"></param>
        /// <returns></returns>
        public string ButtonLookup(string id, string backup)
        {
            string s = backup;
            try
            {
                s = (string)_buttonlookup[id];
                if (s == null)
                {
                    // Absent keys return backup here, and blank entries return it below.
                    return backup;
                }               
            }
            catch
            {
                s = backup;
            }
            if (s.Trim().Length == 0)
            {
                return backup;
            }
            return s;           
        }

        /// <summary>
        /// Lookup in note file
        /// </summary>
        /// <param name="id"></param>
        /// <param name="backup"></param>
        /// <returns></returns>
        public string NoteLookup(string id, string backup)
        {
            string s = backup;
            try
            {
                // Adds the "NOTE_" prefix unless the key already starts with it, so "TIP" and
                // "NOTE_TIP" both look up "NOTE_TIP". Notes share the button table.
                if (id.IndexOf("NOTE_")!=0)
                {
                    id = "NOTE_" + id;
                }
                s = (string)_buttonlookup[id];
                if (s == null)
                {                    
                    return backup;
                }
            }
            catch
            {
                s = backup;
            }
            if (s.Trim().Length == 0)
            {
                return backup;
            }
            return s;   
        }

		/// <summary>
        /// Lookup in menu file, given English menu text. If not found, return
        /// passed in string()
		/// </summary>
		/// <param name="english"></param>
		/// <returns></returns>
		public string MenuLookup(string english, string id)
		{
            string s = english;
            try
            {
                // The id lookup wins when the id is non-empty and present in the table. A blank id
                // translation returns the English text instead of falling through to the text
                // table.
                if (id.Length > 0 && _menuidlookup.Contains(id))
                {
                    s = (string)_menuidlookup[id];
                    if (s.Trim().Length == 0)
                    {
                        return english;
                    }
                    return s;
                }
            }
            catch
            {
            }
            try
			{
                // Otherwise the English text itself is the key. An absent or blank entry returns
                // the English text unchanged.
                s = (string)_menulookup[english];
				if (s == null)
				{
					return english;
				}
			}
			catch
			{
                s = english;
			}
            if (s.Trim().Length == 0)
            {
                return english;
            }
            return s;
		}


    }
}
