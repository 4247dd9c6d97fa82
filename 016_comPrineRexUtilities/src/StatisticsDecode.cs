/*
 * Turns a live-statistics XML node into a DataTable with one row per channel, and records the
 * channel count, the sample count and an error message. All work happens in BuildTable, called
 * once from the constructor; the properties only expose its results. A node without children
 * leaves the table null with no message. A probe that is not ready or has no channels leaves it
 * null with "Waiting for probe.", and any parse failure leaves it null with an error message.
 */
using System;
using System.Data;
using System.Xml;

using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Utilities
{
	public class StatisticsDecode
	{
        int _channels = 0;
        int _count = 0;
        DataTable _table = null;
        public string _errormessage = "";
        
        public StatisticsDecode(System.Xml.XmlNode node)
        {
			BuildTable( node );
        }

        public int Channels
        {
            get
            {
                return _channels;
            }
        }

        public int Count
        {
            get 
            {
                return _count;
            }
        }

        public DataTable Table
        {
            get
            {
                return _table;//could return as null if there was a problem with stats decode!
            }
        }
        public string ErrorMessage
        {
            get
            {
                return _errormessage;
            }
        }

        void BuildTable(XmlNode node)
        {
            _table = null;
            _errormessage = "";
            try
            {
                if (node.ChildNodes.Count == 0)
                    return;
                // Only the first child is read; its count and ready attributes describe the whole
                // sample set, and its children are the channels.
                XmlNode pnode = node.ChildNodes[0];
                _count = int.Parse(pnode.Attributes["count"].Value);
                Boolean ready = Boolean.Parse(pnode.Attributes["ready"].Value);
                if (!ready)
                {
                    _errormessage = "Waiting for probe.";
                    return;
                }
                // Channels and Count keep the values set here even if a later step fails and the
                // table is discarded.
                _channels = pnode.ChildNodes.Count;
                if (_channels == 0)
                {
                    _errormessage = "Waiting for probe.";
                    return;
                }

                _table = new DataTable("Live Statistics"); // this is the table we will use to bind to the datagrid

                _table.Columns.Add("Parameter", System.Type.GetType("System.String"));//0
                _table.Columns.Add("Unit", System.Type.GetType("System.String"));//1
                _table.Columns.Add("Reading", System.Type.GetType("System.Double"));//2
                _table.Columns.Add("Avg", System.Type.GetType("System.Double"));//3
                _table.Columns.Add("Min", System.Type.GetType("System.Double"));//4
                _table.Columns.Add("Max", System.Type.GetType("System.Double"));//5
                _table.Columns.Add("ID", System.Type.GetType("System.Int32"));//6
                _table.Columns.Add("Min Time", System.Type.GetType("System.DateTime"));//7
                _table.Columns.Add("Max Time", System.Type.GetType("System.DateTime"));//8
                // Column 9 holds the shared sample count, repeated on every row.
                _table.Columns.Add("Count", System.Type.GetType("System.Int32"));

                // One array serves all rows: DataRowCollection.Add copies the values into a new
                // row, and all ten slots are assigned on every pass, so nothing carries over from
                // the previous channel.
                object[] rowitems = new object[10];
                foreach (XmlNode node1 in pnode.ChildNodes)
                {
                    string param = node1.Attributes["parameter"].Value;
                    string unit = node1.Attributes["unit"].Value;
                    rowitems[0] = param;
                    rowitems[1] = unit;

                    XmlElement avgel = node1["AVERAGE"];
                    XmlElement minel = node1["MIN"];
                    XmlElement maxel = node1["MAX"];
                    XmlElement readel = node1["READING"];
                    // the validation of each item needs to be in a Try{..} Catch{...} because the sensors could send 'null' string
                    // in which case the conversion will be lost.. 
                    double avg = DoubleHelper.SafeToWolfCoreDouble(avgel.InnerText);
                    // A bad reading falls back to 0, but a bad average is not caught here and
                    // fails the whole table.
                    double reading = 0;
                    try
                    {
                        reading = DoubleHelper.SafeToWolfCoreDouble(readel.InnerText);
                    }
                    catch
                    { }
                    rowitems[2] = reading;
                    rowitems[9] = _count;
                    // With no samples, Min and Max are written as 0 and the times as
                    // DateTime.MinValue and DateTime.MaxValue, and the MIN and MAX elements are
                    // not read at all.
                    if (_count <= 0)
                    {
                        rowitems[3] = avg;
                        rowitems[4] = 0.0;//min
                        rowitems[5] = 0.0;//max
                        rowitems[6] = Int32.Parse(node1.Attributes["probeid"].Value);
                        rowitems[7] = DateTime.MinValue;
                        rowitems[8] = DateTime.MaxValue;
                    }
                    else
                    {
                        rowitems[3] = avg;
                        rowitems[4] = DoubleHelper.SafeToWolfCoreDouble(minel.InnerText);
                        rowitems[5] = DoubleHelper.SafeToWolfCoreDouble(maxel.InnerText);
                        rowitems[6] = Int32.Parse(node1.Attributes["probeid"].Value);
                        // The times come from each element's timedate attribute, parsed by
                        // Parser.AutoDate.
                        rowitems[7] = Parser.AutoDate(minel.Attributes["timedate"].Value);
                        rowitems[8] = Parser.AutoDate(maxel.Attributes["timedate"].Value);
                    }
                    _table.Rows.Add(rowitems);
                }
            }
            catch
            {
                // Any exception, including a missing element or attribute, discards the rows
                // already added, so callers see either a complete table or none.
                _errormessage = "Error decoding statistics data.";
                _table = null;
            }
        }
	}
}
