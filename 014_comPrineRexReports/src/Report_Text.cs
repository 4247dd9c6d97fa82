/*
 * Holds a text block for a report and renders it as a heading, a plain section or an RTF section.
 * Report_Text_Storage is the serialized part: headline, styles, link type and data. Data is
 * literal text for Static and Company links and an encoded category and name for Prompted and
 * Recurring ones. Report_Text keeps the text to render in _text; the constructors fill it only for
 * Static links, and Preload fills it from storage for Static, Company and Recurring links. Save
 * writes an int element code and the storage, and Load reads back only the storage.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.Serialization.Formatters.Binary;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
    [Serializable()]
    public class Report_Text_Storage : IReportData
    {
        /// <summary>
        /// These are fields rather than properties, which lets DoSubstitutions pass headline and
        /// data by ref. Only the five-argument constructor sets bodystyle.
        /// </summary>
        public FontType headlinestyle = FontType.Heading2;
        public FontType bodystyle;
        public string data = "";
        public string headline = "";
        /// <summary>
        /// The values are explicit ints. A stored value outside these four makes Name return the
        /// "error! " prefix.
        /// </summary>
        public enum LinkTypes:int {Prompted=0,Recurring=1,Company=2,Static=3};
		public LinkTypes linktype = LinkTypes.Static;

        #region IReportData Members

        public string HeadLine
        {
            get
            {
                return headline;
            }
            set
            {
                headline = value;
            }
        }

        /// <summary>
        /// Text blocks have no data path. The getter always returns an empty string and the setter
        /// ignores assignments.
        /// </summary>
        public string DataPath
        {
            get
            {
                return ("");
            }
            set{}
        }
        #endregion
    }

	public class Report_Text : IReportElement
	{
		private LicenseType			_licensemode;
		private string				_text = "";
		private string				_headline = "";
		/// <summary>
		/// Holds the error text from loading a Recurring block. RenderTo logs it when it is not
		/// empty.
		/// </summary>
		private string				_errors = "";
		private Report_Text_Storage _storage = new Report_Text_Storage();

		public string TextData
		{
			get{return(_text);}
			set{_text=value;}
		}

		public LicenseType LicenseMode
		{
			get{return _licensemode;}
			set{_licensemode=value;}
		}

		public string Headline
		{
			get
			{
				return this._headline;
			}
			set
			{
				_headline = value;
			}
		}
		/// <summary>
		/// Fills _headline and _text from storage, so it must run after construction or Load.
		/// Static and Company links copy data as it is. Recurring links load the referenced block
		/// through TextManager and keep any error for logging. Prompted links leave _text
		/// unchanged. Any exception replaces the text with a fixed message.
		/// </summary>
		private void LoadTextData()
		{
			try
			{
				Report_Text_Storage rts = (Report_Text_Storage) this.Storage;
				this._headline = rts.headline;
				if(rts.linktype == Report_Text_Storage.LinkTypes.Static)
				{
					this._text = rts.data;
				}
				else if(rts.linktype == Report_Text_Storage.LinkTypes.Company)
				{
					this._text = rts.data;
				}
				else if(rts.linktype == Report_Text_Storage.LinkTypes.Recurring)
				{
                    string error;
					_text = TextManager.GetTextData( rts.data,out error);
                    if(error.Length>0)
                    {
                        _errors = error;
                    }					
				}
			} 
			catch(System.Exception )
			{
				this._text = "An error occurred while Loading Text Data";
			}
		}

		public IReportData Storage
		{
			get
			{
				return this._storage;
			}
		}
		/// <summary>
		/// Prompted and Recurring data is encoded with TextManager.EncodeCategoryAndName before it
		/// is stored. Only Static links set _text here, so other kinds render nothing until Preload
		/// runs. bodystyle keeps its default value.
		/// </summary>
		public Report_Text( string data, string headline, FontType headstyle, Report_Text_Storage.LinkTypes link )
		{
			//store the data in the storage area
			this._storage.headline = headline;
			if((link == Report_Text_Storage.LinkTypes.Prompted) ||(link == Report_Text_Storage.LinkTypes.Recurring))
			{
				this._storage.data = TextManager.EncodeCategoryAndName(data);
			}
			else
			{
				this._storage.data = data;
			}
			if(link == Report_Text_Storage.LinkTypes.Static)
			{
				this._text = data;
			}
			this._storage.headlinestyle = headstyle;
			this._storage.linktype = link;
		}
		/// <summary>
		/// Works like the four-argument constructor but also sets bodystyle.
		/// </summary>
		public Report_Text(string data, string headline, FontType headstyle, FontType bodystyle, Report_Text_Storage.LinkTypes link )
		{
			this._storage.headline = headline;
			this._storage.headlinestyle = headstyle;
			this._storage.bodystyle = bodystyle;
			if((link == Report_Text_Storage.LinkTypes.Prompted) ||(link == Report_Text_Storage.LinkTypes.Recurring))
			{
				this._storage.data = TextManager.EncodeCategoryAndName(data);
			}
			else
			{
				this._storage.data = data;
			}
			if(link == Report_Text_Storage.LinkTypes.Static)
			{
				this._text = data;
			}
			this._storage.linktype = link;
		}
		public Report_Text()
		{
		}
		public ReportElements ElementCode
		{
			get{return (ReportElements.Text);}
		}		
		/// <summary>
		/// Reads only the serialized storage from the current position, so the int code written by
		/// Save must already have been read. _text and _headline are not refreshed until Preload
		/// runs.
		/// </summary>
		public void Load(System.IO.FileStream fs)
		{
			BinaryFormatter bf = new BinaryFormatter();
			bf.Binder = new ReportDataBinder();
			this._storage = (Report_Text_Storage)bf.Deserialize( fs );
		}

		public void Save(System.IO.FileStream fs)
		{
			//add a header for this stream element
			System.IO.BinaryWriter sw = new System.IO.BinaryWriter( fs );
			sw.Write( (int)this.ElementCode ); 
			//write the internal storage

			BinaryFormatter bf = new BinaryFormatter();
			bf.Serialize( fs, this._storage );
		}

		/// <summary>
		/// Null text renders nothing. RTF text goes to AddSectionRTF and other text to AddSection,
		/// both with the stored headline, and empty text with a headline gives a bare heading. Load
		/// errors are logged even when nothing is rendered, as long as the document has a logger.
		/// </summary>
		public void RenderTo( IARGDocument doc)
		{
		    if(_text != null)
            {
                if (_text.Length > 0)
                {
                    if (RTFConverter.IsRTF(_text))
                    {
                        doc.AddSectionRTF(this._text, this._storage.headline, this._storage.headlinestyle);
                    }
                    else
                    {
                        doc.AddSection(this._text, this._storage.headline, this._storage.headlinestyle);
                    }
                }
                else if (this._storage.headline != null && this._storage.headline.Length > 0)
                {
                    doc.AddHeading(this._storage.headline, this._storage.headlinestyle);
                }
            }

            if (_errors.Length > 0 && doc.Logger != null)
            {
                doc.Logger.Add( _errors, Utilities.ErrorLogger.ErrorType.Error,"REPORT_TEXT_RENDER" );
            }
        }

		public string Name
		{
			get
			{
                // The prefix stays "error! " when the stored link type is none of the four values.
                string text = "error! ";
              Report_Text_Storage t = (Report_Text_Storage)this.Storage;
			    if(t.linktype == Report_Text_Storage.LinkTypes.Company)
                {
                    text = "Text, Company Info: ";
                }
                else if(t.linktype == Report_Text_Storage.LinkTypes.Prompted)
                {
                    text = "Text, Prompted: ";
                }
                else if(t.linktype == Report_Text_Storage.LinkTypes.Recurring)
                {
                    text = "Text, Recurring: ";
                }
                else if(t.linktype == Report_Text_Storage.LinkTypes.Static)
                {
                    text = "Text, Static: ";
                }
                return (text + this._storage.HeadLine);
			}
		}

		public string Description
		{
			get
			{
				string s= "";
				try
				{
					Report_Text_Storage t = (Report_Text_Storage)this.Storage;
					if(t.linktype == Report_Text_Storage.LinkTypes.Static)
					{
						return(t.data);
					}
					else if(t.linktype == Report_Text_Storage.LinkTypes.Company)
					{
						string data = t.data;
						s = "The information in this section can be edited in the Company Info Editor when the report is generated. You may select Edit Company Info from the Settings menu to update the information for inclusion in all reports. Specific Staff Bios are selected during report generation. Alternatively, you may edit the text after the report has been generated.";
						string context = null;
						// Later checks overwrite context, so <<COMPANY beats <<INVESTIGATOR>>,
						// which beats <<AUTHOR>>, which beats <<STAFFBIOS>>. An empty context
						// still switches s to the two-sentence wording.
						if(data.LastIndexOf("<<STAFFBIOS>>") >= 0)
						{
							context="Specific Staff Bios are selected during report generation.";
						}
						if(data.LastIndexOf("<<AUTHOR>>") >= 0)
						{
							context="Specific Authors are selected during report generation.";
						}
						if(data.LastIndexOf("<<INVESTIGATOR>>") >= 0)
						{
							context="Specific Investigatorsare selected during report generation.";
						}
						if(data.LastIndexOf("<<COMPANY")>=0)
						{
							context="";
						}
						if(context != null)
						{
							s = "The information in this section can be edited in the Company Info Editor when the report is generated. ";
							s += "You may also select Edit Company Info from the Settings menu to update the information that will be included in all reports. ";
							s += context;
						}
						// A <<CLIENT or <<SITE tag replaces everything above with the Site
						// Information wording.
						if((data.LastIndexOf("<<CLIENT")>=0) || (data.LastIndexOf("<<SITE")>=0))
						{
							s="The information in this section can be edited in the Site Information editor when the report is generated.";
						}
						if(s.Length == 0)
						{
							s="The information in this section can be edited when your report is generated.";
						}
						// This sentence is appended in every Company case, after s has been
						// chosen.
						s += " Alternatively, edit the text after the report has been generated.";
					}
					else if(t.linktype == Report_Text_Storage.LinkTypes.Prompted)
					{
						string catcat = this._storage.data;
						// Strips trailing backslashes and keeps the last segment, so "A\B\"
						// becomes "B". A backslash found only at index 0 is left in place.
						while(catcat.EndsWith("\\"))
						{
							catcat = catcat.Remove(catcat.Length-1,1);
						}
						int loc = catcat.LastIndexOf("\\");
						if(loc>0)
						{
							catcat = catcat.Substring(loc+1);
						}

						s = "When the report is generated, you will be prompted to select a specific text block within the selected category \"" + catcat + "\".";
					}
					else if(t.linktype == Report_Text_Storage.LinkTypes.Recurring)
					{
						// For Recurring blocks, the loaded text itself serves as the description.
						s = TextManager.GetTextData(t.data);
					}
				}
				catch
				{
					// Any exception, such as a null data field, makes the description "Error!".
					s= "Error!";
				}

				return(s);
			}
		}

		public void Preload()
		{
			LoadTextData();
		}

        public void DoSubstitutions( Substitutions subs, SubstitutionMode mode )
        {
            // _storage and Storage are the same object, so headline and data are both edited in
            // storage. _text is edited too, so a Recurring text gets substitutions here only if
            // Preload ran first.
            subs.Process(ref _storage.headline, mode);
            Report_Text_Storage rts = (Report_Text_Storage)this.Storage;
            subs.Process(ref rts.data, mode);
            if (_text != null)
            {
                subs.Process(ref _text, mode);
            }
        }

        public int PercentComplete
        {
            // Always 0; a text block reports no progress.
            get { return 0; }
        }
    }
}
