/*
 * Finds and clears the alarm settings that AlarmDetails stores in the "Alarms" registry section.
 * GetAllActiveAlarms rebuilds AlarmDetails objects from the key names, and both clearing methods
 * delete keys through AlarmDetails.KillAllAlarms.
 */
using System;
using System.Collections;

namespace com.PrineRex.Utilities
{
	public class AlarmManager
	{
		/// <summary>
		/// Attempts to clear all active alarms from the registry
		/// </summary>
		public static void ClearAllActiveAlarms()
		{
			ArrayList arr = GetAllActiveAlarms();
			// A null list means the registry returned no entries.
			if (arr == null)
				return;

			foreach (object item in arr)
			{
				AlarmDetails al = (AlarmDetails) item;
				al.KillAllAlarms();
			}

		}

		/// <summary>
		/// Attempts to clear all alarms for the given sensor and controller
		/// </summary>
		public static void KillAlarmsFor(int sensor,int unit)
		{
			AlarmDetails al = new AlarmDetails();
			al.Sensor = sensor;
			al.Unit= unit;
			al.KillAllAlarms();
		}

		public static ArrayList GetAllActiveAlarms()
		{
			WolfRegistry reg = new WolfRegistry("Alarms");
			string[] ent = reg.GetSubEntries();
			if (ent == null)
				return null;
			ArrayList retval = new ArrayList();

			foreach (string item in ent)
			{
				// Any parse failure skips only this entry, and the scan goes on with the next one.
				try
				{
					// Only the Type keys are used to find alarms. In a key such as "3:1:2:Type",
					// parts[2] sits in the channel position and is then used as both the channel
					// and the starting type, and Load replaces the type with the stored one.
					if (item.ToLower().IndexOf("type") >= 0)
					{
						string[] parts = item.Split(new char[]{':'});
						if (parts != null && parts.Length > 2)
						{
							int sensor = Int32.Parse(parts[0]);
							int unit = Int32.Parse(parts[1]);
							int type = Int32.Parse(parts[2]);

							// The body runs at most once, for i equal to parts[2], and only when
							// that value is between 0 and 3.
							for (int i=0;i<4;i++)
							{
								if (i != type)
									continue;
								AlarmDetails det = new AlarmDetails();
								det.Sensor = sensor;
								det.Unit = unit;
								det.AlarmType = (AlarmDetails.AlarmTypes) type;
								det.Channel = (AlarmDetails.AlarmChannel )i;
								det.Load();
                                
								if (det.IsActive() && (int) det.AlarmType != 0)
									retval.Add(det);
							}	
						}

					}
				}
				catch  
				{
				}
			}
			return retval;

		}
	}
}
