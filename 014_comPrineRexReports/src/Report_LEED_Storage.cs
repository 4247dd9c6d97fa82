/*
 * Holds the settings of a LEED summary element, a headline and a site path, exposed through
 * IReportData's HeadLine and DataPath.
 */
using System;

namespace com.PrineRex.Reports
{
    /// <summary>
    /// BinaryFormatter stores fields by name, so renamed fields would fail to load in saved
    /// templates.
    /// </summary>
    [Serializable]
    public class Report_LEED_Storage : IReportData
    {
        public string headline = "Data: LEED EQc4 Summary";
        public string sitepath = "";

        public string HeadLine { get { return (headline); } set { headline = value; } }
        public string DataPath { get { return (sitepath); } set { sitepath = value; } }
    }
}
