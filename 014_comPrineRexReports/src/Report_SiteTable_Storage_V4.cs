using System;
using System.Runtime.Serialization;

namespace com.PrineRex.Reports
{
    /// <summary>
    /// Added site/loc notes as an option for running reports
    /// </summary>
    [Serializable()]
    public class Report_SiteTable_Storage_V4 : IReportData
    {
        /// <summary>
        /// Strip clears only this path, which leaves the layout settings free of any site.
        /// </summary>
        public string sitepath = "";
        /// <summary>
        /// Headline V2
        /// </summary>
        public string headline = "Site/Location Summary";

        /// <summary>
        /// not automaically created on update
        /// </summary>
        [OptionalField()]
        public bool textnotes = false;
        /// <summary>
        /// not automaically created on update
        /// </summary>
        [OptionalField()]
        public bool photonotes = false;
        /// <summary>
        /// not automaically created on update
        /// </summary>
        [OptionalField()]
        public bool drawingnotes = false;
        /// <summary>
        /// not automaically created on update
        /// </summary>
        [OptionalField()]
        public bool wordnotes = false;

        public void Strip()
        {
            sitepath = "";
        }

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

        public string DataPath
        {
            get
            {
                return sitepath;
            }
            set
            {
                sitepath = value;
            }
        } 
        #endregion
    }
}
