/*
 * Serializable report settings holding a headline and a data path behind HeadLine and DataPath;
 * Strip does nothing.
 */
using System;
using System.Windows.Forms;


namespace com.PrineRex.Reports
{
    [Serializable]
    public class Report_WELL_Storage : IReportData
    {
        public string headline = "Data: WELL Building Standard v1, for Air Quality Screening";
        /// <summary>
        /// Starts empty until assigned through DataPath.
        /// </summary>
        public string sitepath = "";
        public void Strip()
        {

        }

        public string HeadLine { get { return (headline); } set { headline = value; } }
        public string DataPath { get { return (sitepath); } set { sitepath = value; } }

    }
}
