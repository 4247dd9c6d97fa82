using System;
using System.Runtime.Serialization;

namespace com.PrineRex.Reports
{
    /// <summary>
    /// changed headline from meas to desc
    /// </summary>    
    [Serializable()]
    public class Report_MeasurementTable_Storage_New : IReportData
    {
        public string headline = "Detailed Measurement/Parameter Info";
        public string site = "";
        /// <summary>
        /// Each tip is at the same index as its measurement description. The array may be null on
        /// data that never set it.
        /// </summary>
        public string[] tips; //parallel to mea desc. saved so we dont have for the renderer

        /// <summary>
        /// Data saved before this field existed loads with the flag set to false.
        /// </summary>
        [OptionalField()]            
        public bool includebarchart = false;

        /// <summary>
        /// Does nothing here; site is kept, unlike the site-table Strip.
        /// </summary>
        public void Strip()
        {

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
                return site;
            }
            set
            {
                site = value;
            }
        }

        #endregion
    }
}
