/*
 * Represents one calibration adjustment that is read from and written to an "adjust" XML element,
 * plus a comparer that orders parameter nodes. MakeNode recomputes calid from the probe id, sensor
 * and index before writing it, so a calid that was read in is replaced on every write.
 */
using System;
using System.Xml;
using System.Collections;

using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Utilities
{

	public class CalibrationHistoryAdjustment
	{
		public ulong calid;
		public string label;
		public DateTime date = DateTime.MinValue;
		public double offset = Double.MinValue;
		public double setpoint = Double.MinValue;
		public int index = Int32.MinValue;

		public CalibrationHistoryAdjustment()
		{
			;
		}

		public CalibrationHistoryAdjustment(XmlNode node)
		{

			// Each attribute is parsed in its own try, so a missing or bad one leaves only that
			// field at its initial value. A missing label becomes null, and MakeNode then leaves
			// it out.
			try
			{
				this.date = Parser.AutoDate(node.Attributes["date"].Value);
			}
			catch
			{
				;
			}

			try
			{
				this.offset = Parser.WolfCoreDouble(node.Attributes["offset"].Value);
			}
			catch
			{
				;
			}
			try
			{
				this.setpoint = Parser.WolfCoreDouble(node.Attributes["setpoint"].Value);
			}
			catch
			{
				;
			}
			try
			{
				this.index = Int32.Parse(node.Attributes["index"].Value);
			}
			catch
			{
				;
			}

			try
			{
				this.calid = UInt64.Parse(node.Attributes["calid"].Value);
			}
			catch
			{
				;
			}

			try
			{
				this.label=node.Attributes["label"].Value;
			}
			catch
			{
				this.label = null;
			}
		}


		public XmlNode MakeNode(XmlDocument doc,int probeid,int sensor)
		{
            XmlNode node = doc.CreateElement("adjust");
			XmlAttribute part = doc.CreateAttribute("date");
			// Written in the current culture's short date and time formats.
			part.Value = date.ToShortDateString() + " " + date.ToShortTimeString();
			node.Attributes.Append(part);

			part = doc.CreateAttribute("offset");
			part.Value=offset.ToString();
			node.Attributes.Append(part);

			part = doc.CreateAttribute("setpoint");
			part.Value=setpoint.ToString();
			node.Attributes.Append(part);

			part = doc.CreateAttribute("index");
			part.Value=index.ToString();
			node.Attributes.Append(part);


			GenerateID(probeid,sensor,index);

			part = doc.CreateAttribute("calid");
			part.Value=calid.ToString();
			node.Attributes.Append(part);

			if (this.label != null)
			{
				part = doc.CreateAttribute("label");
				part.Value=label;
				node.Attributes.Append(part);
			}


			return node;
		}

		public void GenerateID(int probeid,int sensor,int index)
		{
			// Packs fields into one 64-bit id: probe id from bit 60, index from bit 56, normalized
			// sensor code from bit 40, day of year from bit 24, years since 2000 from bit 16, and
			// minutes of the day in the low bits. For example, 9:30 gives 570 in those low bits.
			ulong prv = (ulong) probeid << 60;
			ulong indx = (ulong) index << 56;
			ulong snum = ((ulong) Sensors.NormalizeSensorCode(sensor)) << 40;
			ulong day = ((ulong)this.date.DayOfYear) << 24;
			ulong year = ((ulong)this.date.Year-2000) << 16;
			ulong tod = (ulong) this.date.TimeOfDay.TotalMinutes;
			this.calid = prv | indx |  snum | day | year |tod;

		}

		public void DecodeID(ulong id)
		{
		}

	}


	public class CalParameterSort : IComparer  
	{
		/// <summary>
		/// Orders parameter nodes by unitcode, then by sensornum, ascending. A node missing either
		/// attribute, or with one that fails to parse, compares equal.
		/// </summary>
		int IComparer.Compare( Object x, Object  y )  
		{
			try
			{
				XmlNode p1 = (XmlNode)x;
				XmlNode  p2 = (XmlNode) y;

				int unit1 = Int32.Parse(p1.Attributes["unitcode"].Value);
				int unit2 = Int32.Parse(p2.Attributes["unitcode"].Value);
				if (unit1 < unit2)
					return -1;
				if (unit1> unit2)
					return 1;

				int sensor1 = Int32.Parse(p1.Attributes["sensornum"].Value);
				int sensor2 = Int32.Parse(p2.Attributes["sensornum"].Value);

				if (sensor1 < sensor2)
					return -1;
				if (sensor1 > sensor2)
					return 1;
			}
			catch
			{
			}
			return 0;       
		}

	}
}
