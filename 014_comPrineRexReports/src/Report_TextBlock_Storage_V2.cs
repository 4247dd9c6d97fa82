/*
 * Serializable storage for a report text block: its body, headline, lock flag and the fonts used
 * for each.
 */
using System;
using System.Runtime.Serialization;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Reports
{
    [Serializable()]
    public class Report_TextBlock_Storage_V2 : IReportData
    {
        /// <summary>
        /// OptionalField lets data saved without these fields still deserialize. Such data gets
        /// FontType's default value, because formatter deserialization does not run field
        /// initializers.
        /// </summary>
        [OptionalField()]
        public FontType bodystyle = FontType.NORMAL; //V2
        [OptionalField()]
        public FontType headlinestyle = FontType.HEADING2; //V2
        public bool locked = false;
        public string body = "";
        public string headline = "";

        public void Strip()
        {
            
        }

        #region IReportData Members


        /// <summary>
        /// HeadLine and DataPath return empty strings and ignore assignments, so the headline field
        /// is not reachable through IReportData.
        /// </summary>
        public string HeadLine
        {
            get
            {
                return "";
            }
            set
            {
                
            }
        }

        public string DataPath
        {
            get
            {
                return "";
            }
            set
            {
                
            }
        }
        #endregion
    }
}
