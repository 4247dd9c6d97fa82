/*
 * Decodes an XML block of live channel statistics into a DataTable with one row per channel, done
 * once from the constructor. The node's first child must carry count and ready attributes and hold
 * one child per channel. Each channel has parameter, unit and probeid attributes and AVERAGE, MIN,
 * MAX and READING elements, with MIN and MAX carrying a timedate attribute. When data is not ready
 * or cannot be decoded, Table is null and ErrorMessage says why.
 */
using System;
using System.Data;
using System.Xml;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// This class is designed to take the xml coded statistics of an online data stream and turn it into
	/// suitable tables for display in the client windows.
	/// </summary>
	public class StatisticsDecode
	{
		/// <summary>
		/// This is empty after a successful decode; otherwise it holds the reason the table is
		/// null.
		/// </summary>
		public string _errormessage="";
		int _channels;
		int _count;
		DataTable _table;
		
		public StatisticsDecode(XmlNode node)
		{
			BuildTable(node);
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
		public System.Data.DataTable Table
		{
			get
			{
				return _table;
			}
		}
		public string ErrorMessage
		{
			get
			{
				return _errormessage;
			}
		}
		
		
		/// <summary>
		/// Any exception while decoding discards the whole table, including rows already added.
		/// </summary>
		private void BuildTable(XmlNode node)
		{
			_table=null;
			_errormessage="";
			
			//needs a top level to work.
			try
			{
				// A node without children leaves Table null and ErrorMessage empty, the same empty
				// message a success gives.
				if (node.ChildNodes.Count==0)
					return;
					
				XmlNode stats=node.ChildNodes[0];
				
				// count is stored before ready is checked, so Count is set even while waiting for
				// the probe.
				_count=int.Parse(stats.Attributes["count"].Value);
				bool ready=bool.Parse(stats.Attributes["ready"].Value);
				
				if (!ready)
				{
					_errormessage="Waiting for probe.";
					return;
				}
				
				// Each child of the statistics node is a channel; having none is treated the same
				// as not ready.
				_channels=stats.ChildNodes.Count;
				if (_channels<=0)
				{
					_errormessage="Waiting for probe.";
					return;
				}
				
				
				_table=new DataTable("Live Statistics");
				
				_table.Columns.Add("Parameter",Type.GetType("System.String"));
				_table.Columns.Add("Unit",Type.GetType("System.String"));
				
				_table.Columns.Add("Reading",Type.GetType("System.Double"));
				
				_table.Columns.Add("Avg",Type.GetType("System.Double"));
				_table.Columns.Add("Min",Type.GetType("System.Double"));
				_table.Columns.Add("Max",Type.GetType("System.Double"));
				_table.Columns.Add("ID",Type.GetType("System.Int32"));
				_table.Columns.Add("Min Time",Type.GetType("System.DateTime"));
				_table.Columns.Add("Max Time",Type.GetType("System.DateTime"));
				_table.Columns.Add("Count",Type.GetType("System.Int32"));
						
				// One value array is reused for every channel, because Rows.Add copies the values
				// into a new row.
				object[] datarow=new object[10];
				
				foreach (XmlNode channel in stats.ChildNodes)
				{
					string param=channel.Attributes["parameter"].Value;
					string unit=channel.Attributes["unit"].Value;
					
					datarow[0]=param;
					datarow[1]=unit;
					
					XmlElement avg=channel["AVERAGE"];
					XmlElement min=channel["MIN"];
					XmlElement max=channel["MAX"];
					
					XmlElement reading=channel["READING"];
					
					double average=Shared.Sensors.DoubleHelper.SafeToWolfCoreDouble(avg.InnerText);
					
					double realreading=0;
					// A missing or unreadable READING is treated as 0, but a missing AVERAGE ends
					// the decode through the catch below.
					try{realreading=Shared.Sensors.DoubleHelper.SafeToWolfCoreDouble(reading.InnerText);}catch{};
					datarow[2]=realreading;
					datarow[9]=_count;
					
					// With no samples counted, Min and Max are 0 and the times hold
					// DateTime.MinValue and DateTime.MaxValue.
					if (_count<=0)
					{
						datarow[3]=average;
						datarow[4]=0;
						datarow[5]=0;
						datarow[6]=int.Parse(channel.Attributes["probeid"].Value);
						datarow[7]=DateTime.MinValue;
						datarow[8]=DateTime.MaxValue;
					}
					else
					{
						datarow[3]=average;
						datarow[4]=Shared.Sensors.DoubleHelper.SafeToWolfCoreDouble(min.InnerText);
						datarow[5]=Shared.Sensors.DoubleHelper.SafeToWolfCoreDouble(max.InnerText);
						datarow[6]=int.Parse(channel.Attributes["probeid"].Value);
						datarow[7]=Parser.AutoDate(min.Attributes["timedate"].Value);
						datarow[8]=Parser.AutoDate(max.Attributes["timedate"].Value);
					}
					
					_table.Rows.Add(datarow);
				}
			}
			catch
			{
				_errormessage="Error decoding statistics data.";
				_table=null;
			}
		}
	}
}
