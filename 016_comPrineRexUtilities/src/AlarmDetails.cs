/*
 * Holds one alarm setting for a sensor, unit and channel, and stores it through WolfRegistry in
 * the "Alarms" section under keys built as sensor:unit:channel:field. Save and Load read and write
 * only the Value and Type fields. KillAllAlarms deletes those two keys for each channel below None
 * and leaves Channel set to the last channel it visited.
 */
using System;
using System.Windows.Forms;


namespace com.PrineRex.Utilities
{
	public class AlarmDetails
	{
		public enum AlarmTypes {None=0,Inst,Avg8,Avg15};

		public enum AlarmChannel{HighAlarm=0,LowAlarm,HighWarn,LowWarn,None};
		protected enum Fields {Value=0,Type,Min,Max};

		public double ScaleMin = double.MinValue;
		public double ScaleMax = double.MinValue;
		
		public double Value = Double.MinValue;
		public int Unit = -1;
		public int Sensor = -1;

		public AlarmTypes AlarmType = AlarmDetails.AlarmTypes.None;
		public AlarmChannel Channel = AlarmDetails.AlarmChannel.None;

		public AlarmDetails()
		{
		}

	
		public bool IsActive()
		{
			// An alarm is active only when Unit, Sensor and Value have all moved off their initial
			// sentinels and the type is not None.
			if (Unit < 0 || Sensor < 0 || Value == Double.MinValue || (int)AlarmType == 0)
				return false;
			return true;
		}

		protected string NameKey(Fields ft)
		{
			int chan = (int)Channel;
			string ent ="";
			
			if (ft == Fields.Min)
				ent = "Min";
			if (ft == Fields.Max)
				ent = "Max";
			if (ft == Fields.Value)
				ent = "Value";
			if (ft == Fields.Type)
				ent = "Type";

			// For example, sensor 3, unit 1, channel HighWarn (2) and field Type give
			// "3:1:2:Type".
			return Sensor.ToString() + ":" + Unit.ToString() +":" + chan.ToString() + ":" + ent;
		}

		public void Save()
		{
			WolfRegistry reg = new WolfRegistry("Alarms");
			reg.WriteRegistryDouble(NameKey(Fields.Value),this.Value);
			reg.WriteRegistryItem(NameKey(Fields.Type), (int) AlarmType);
		}

		public void Load()
		{
			WolfRegistry reg = new WolfRegistry("Alarms");
			AlarmTypes type = (AlarmTypes) ((int)reg.GetRegistryItem(NameKey(Fields.Type), 0));
			AlarmType = type;
			// A stored type of None returns here, so Value keeps whatever it already held.
			if (type == AlarmTypes.None)
				return;

			Value = reg.GetRegistryDouble(NameKey(Fields.Value), double.MinValue);

		}

		public void KillAllAlarms()
		{
			WolfRegistry reg = new WolfRegistry("Alarms");
			for (int i=0;i<(int)AlarmChannel.None;i++)
			{
				Channel = (AlarmChannel) i;
				reg.DeleteEntry(NameKey(Fields.Value));
				reg.DeleteEntry(NameKey(Fields.Type));

			}
		}
	}
}
