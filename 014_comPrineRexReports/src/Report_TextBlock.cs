/*
 * Defines a report element that holds a headline and a body of text with their font styles,
 * together with the serializable storage class that carries them. The element's settings are
 * restored by Load, which deserializes the storage through ReportDataBinder, and DoSubstitutions
 * edits them in place. A locked block is treated as company-info text: its Name gets a different
 * prefix, and its Description explains, from the placeholder tags in the body, where the text can
 * be edited.
 */
namespace com.PrineRex.Reports
{
    using System;
    using System.IO;


    using com.PrineRex.FileLocation;
    using com.PrineRex.Utilities;
    using com.PrineRex.DocumentInterface;


    /// <summary>
    /// The public fields form the serialized layout that Load reads. body and headline start empty,
    /// headlinestyle starts at head1 and bodystyle at the enum's default value, so a block built
    /// with the parameterless constructor still has non-null text.
    /// </summary>
    [Serializable]
    public class Report_TextBlock_Storage : IReportData
    {
        public bool locked;
        public string body = "";
        public string headline = "";
        public FontType headlinestyle = FontType.head1;
        public FontType bodystyle;

        #region IReportData Members

        public void Strip()
        {
            //Not needed.
        }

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
        /// This block has no data source: DataPath always reads as empty and ignores any value set.
        /// </summary>
        public string DataPath
        {
            get
            {
                return "";
            }
            set
            {
                //nothing
            }
        }
        #endregion
    }


    public class Report_TextBlock : IReportElement
    {
        LicenseType _licensemode;
        private Report_TextBlock_Storage _storage = new Report_TextBlock_Storage();

        #region IReportElement Members

        public IReportData Storage
        {
            get
            {
                return (_storage);
            }
        }

        #endregion IReportElement Members

        public Report_TextBlock(string headline, string body, FontType headstyle, FontType bodystyle)
        {
            _storage.headlinestyle = headstyle;
            _storage.bodystyle = bodystyle;
            _storage.body = body;
            _storage.headline = headline;
        }

        /// <summary>
        /// Same as the four-argument constructor apart from locked, which that one leaves false.
        /// </summary>
        public Report_TextBlock(string headline, string body, FontType headstyle, FontType bodystyle, bool locked)
        {
            _storage.headlinestyle = headstyle;
            _storage.bodystyle = bodystyle;
            _storage.body = body;
            _storage.headline = headline;
            _storage.locked = locked;
        }

        public Report_TextBlock()
        {
        }

        #region IReportElement Members

        public LicenseType LicenseMode
        {
            get
            {
                return _licensemode;
            }
            set
            {
                _licensemode = value;
            }
        }
        #endregion

        #region IReportElement Members

        public ReportElements ElementCode
        {
            get
            {
                return (ReportElements.TextBlock);
            }
        }

        /// <summary>
        /// The stream must be positioned at the serialized storage object; the replacement storage
        /// takes all settings, including locked, from the stream.
        /// </summary>
        public void Load(FileStream fs)
        {
            System.Runtime.Serialization.Formatters.Binary.BinaryFormatter f = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
            f.Binder = new ReportDataBinder();
            _storage = (Report_TextBlock_Storage)f.Deserialize(fs);

        }

        public void Save(FileStream fs)
        {
            throw new Exception("Obsolete function called!");
        }

        /// <summary>
        /// Renders the content of the report element to the IArgdocument.
        /// </summary>
        /// <param name="doc"></param>
        public void RenderTo(IARGDocument doc)
        {
            throw new Exception("Obsolete function called!");
        }
        #endregion

        #region IReportElement Members

        /// <summary>
        /// locked picks the prefix: a block with the headline "Staff" is named "Text, Company Info:
        /// Staff" when locked and "Text, Recurring: Staff" otherwise.
        /// </summary>
        public string Name
        {
            get
            {
                if (_storage.locked)
                {
                    return "Text, Company Info: " + _storage.HeadLine;
                }
                else
                {
                    return "Text, Recurring: " + _storage.HeadLine;
                }
            }
        }

        public string Description
        {
            get
            {
                string out1 = "";
                if (_storage.locked)
                {
                    string input = _storage.body;
                    out1 = "The information in this section can be edited in the Company Info Editor when the report is generated. You may select Edit Company Info from the Settings menu to update the information for inclusion in all reports. Specific Staff Bios are selected during report generation. Alternatively, you may edit the text after the report has been generated.";

                    string selectionhint = null;
                    // Tags are tested in this order, and a later match overrides an earlier hint,
                    // so a body with both <<STAFFBIOS>> and <<AUTHOR>> gets the author hint, and
                    // any <<COMPANY tag empties the hint.
                    if (input.LastIndexOf("<<STAFFBIOS>>") >= 0)
                    {
                        selectionhint = "Specific Staff Bios are selected during report generation.";
                    }
                    if (input.LastIndexOf("<<AUTHOR>>") >= 0)
                    {
                        selectionhint = "Specific Authors are selected during report generation.";
                    }
                    if (input.LastIndexOf("<<INVESTIGATOR>>") >= 0)
                    {
                        selectionhint = "Specific Investigatorsare selected during report generation.";
                    }
                    if (input.LastIndexOf("<<COMPANY") >= 0)
                    {
                        selectionhint = "";
                    }

                    // A null selectionhint means none of these tags was found, so the longer default text
                    // stays.
                    if (selectionhint != null)
                    {
                        out1 = "The information in this section can be edited in the Company Info Editor when the report is generated. ";
                        out1 += "You may also select Edit Company Info from the Settings menu to update the information that will be included in all reports. ";
                        out1 += selectionhint;
                    }

                    // A client or site tag replaces whatever text the earlier checks built,
                    // whichever company tags are present.
                    if (input.LastIndexOf("<<CLIENT") >= 0 || input.LastIndexOf("<<SITE") >= 0)
                    {
                        out1 = "The information in this section can be edited in the Site Information editor when the report is generated.";
                    }

                    // Reached only when a COMPANY tag set selectionhint to empty and no client or site tag
                    // was found.
                    if (out1.Length == 0)
                    {
                        out1 = "The information in this section can be edited when your report is generated.";
                    }
                    // Every locked description ends with this sentence; for a body holding only
                    // <<AUTHOR>>, the result is the two Company Info sentences, then the author
                    // hint, then this line.
                    out1 += " Alternatively, edit the text after the report has been generated.";
                }
                else
                {
                    // An unlocked block shows its own body as the description.
                    out1 = _storage.body;
                }
                return (out1);
            }
        }

        /// <summary>
        /// Body and headline are both substituted in place in the storage fields, so later reads
        /// see the new text.
        /// </summary>
        public void DoSubstitutions(Substitutions subs, SubstitutionMode mode)
        {
            subs.Process(ref _storage.body, mode);
            subs.Process(ref _storage.headline, mode);
        }

        /// <summary>
        /// A text block tracks no progress, so this always reads 0.
        /// </summary>
        public int PercentComplete
        {
            get
            {
                return 0;
            }
        }
        #endregion
    }
}
