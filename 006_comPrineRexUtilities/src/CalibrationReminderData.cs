using System;
using System.Xml;
using System.Collections;
using com.PrineRex.Shared.Sensors;

namespace com.PrineRex.Utilities
{
	/// <summary>
	/// The data sorter for the notification for calibration reminders.  This sorts based on how critical the alert is.
	/// </summary>
	public class CalReminderDataSort : IComparer  
	{
		public CalReminderDataSort()
		{
		}

		int IComparer.Compare( Object x, Object y )   
		{         
			CalibrationReminderData xx = (CalibrationReminderData)x;
			CalibrationReminderData yy = (CalibrationReminderData)y;
			string retval1;
			string retval2;

			int modx = 8;
			int mody = 8;

			// Always interprets with user-cal warnings on, so sorting can differ from the counts
			// worked out in CalibrationReminderDecode.
			CalibrationReminderData.CalibrationInterpretation xi = xx.Interpret(out retval1, out retval2,true);
			CalibrationReminderData.CalibrationInterpretation yi = yy.Interpret(out retval1, out retval2,true);

			if (xi==CalibrationReminderData.CalibrationInterpretation.WarningFactory) {modx = 6;};
			if (yi==CalibrationReminderData.CalibrationInterpretation.WarningFactory) {mody = 6;};

			if (xi==CalibrationReminderData.CalibrationInterpretation.WarningUser) {modx = 4;};
			if (yi==CalibrationReminderData.CalibrationInterpretation.WarningUser) {mody = 4;};

			if (xi==CalibrationReminderData.CalibrationInterpretation.OverDue) {modx = 2;};
			if (yi==CalibrationReminderData.CalibrationInterpretation.OverDue) {mody = 2;};

			if (modx < mody) {return -1;};
			if (modx > mody) {return 1;};
			return 0;   
		}
	}

	/// <summary>
	/// This is the data class that gets populated from the poller.
	/// </summary>
	public class CalibrationReminderData
	{

		/// <summary>
		/// This gets attached to the returned data from the poller
		/// </summary>
		public enum CalibrationInterpretation
		{
			Good,
			WarningFactory,
			WarningUser,
			OverDue
		}


		/// <summary>
		/// -1 in the numeric fields means the value was absent or could not be parsed.
		/// </summary>
		public int probeid = -1;
		public string probename = "";
		public int sensornum = -1;

		public int daysover = -1;
		public int daysuntil = -1;
		public int daysfromfactory = -1;
		public int daysfromcal = -1;

		public string sensor = "";

		public enum CalDataStatus
		{
			Warning,
			Status,
			Unknown
		}

		public CalDataStatus status = CalDataStatus.Unknown;

		/// <summary>
		/// A parse failure leaves probeid or sensornum at -1, and sensor and probename stay empty
		/// because they are set after the parses.
		/// </summary>
		public CalibrationReminderData(string aprobename, string aprobeid, string asensor, string asensornum)
		{
			try
			{
				probeid = int.Parse(aprobeid);
				sensornum = int.Parse(asensornum);
				sensor = asensor;
				probename = aprobename;
			}
			catch
			{
				status = CalDataStatus.Unknown;
			}
		}

		/// <summary>
		/// Blank strings keep -1; a bad number stops parsing, so fields after it keep their earlier
		/// values.
		/// </summary>
		public void Set(string adaysover, string adaysuntil, string adaysfromfactory, string adaysfromcal)
		{	
			try
			{
				if (adaysover.Trim().Length>0)
				{
					daysover = int.Parse(adaysover);
				}
				if (adaysuntil.Trim().Length>0)
				{
					daysuntil = int.Parse(adaysuntil);
				}
				if (adaysfromfactory.Trim().Length>0)
				{
					daysfromfactory = int.Parse(adaysfromfactory);
				}
				if (adaysfromcal.Trim().Length>0)
				{
					daysfromcal = int.Parse(adaysfromcal);
				}
			}
			catch{}
		}

		/// <summary>
		/// This interprets the data and returns <paramref name="headline"/> and <paramref name="message"/> out parameters.  This data is used for the Notification system.
		/// </summary>
		/// <param name="message">an out string</param>
		/// <param name="headline">an out string</param>
		/// <param name="allowusercalwarnings">will cause Notifications to include alerts for userwarnings</param>
		/// <returns>A <code>CalibrationInterpretation</code> enum</returns>
		public CalibrationInterpretation Interpret(out string message, out string headline, bool allowusercalwarnings)
		{
			message= "";
			headline = "";

			Sensors sensors = new Sensors();
			
			string sensorname = sensors.LookupSensorName(sensornum);
			if (sensorname.Length==0)
			{
				sensorname = sensor;
			}
			CalibrationInterpretation retval = CalibrationInterpretation.Good;
			int dayssincelastusercal = -1;
			// Days since user cal is 0 when both counts are equal, daysfromcal when the factory
			// count is larger, otherwise -1.
			if (daysfromfactory>=0 && daysfromcal>=0)
			{
				if (daysfromfactory==daysfromcal)
				{
					dayssincelastusercal = 0;
				}
				else if (daysfromfactory>daysfromcal)
				{
					dayssincelastusercal = daysfromcal;
				}
			}
			if (status==CalDataStatus.Warning)
			{
				retval = CalibrationInterpretation.OverDue;

				headline = sensorname + " (Factory Calibration Overdue)";
				message = sensor + " in " + probename + " (ID=" + probeid.ToString() + ") is " + daysover.ToString() + " days beyond recommended Factory Calibration." + "\r\n";
		

				if (sensornum==72)
				{
					message = message + " The OZONE sensor may also need to be replaced at this time (as the typical lifetime for this sensor is 18 months).";

				}
				if (dayssincelastusercal>0)
				{
					message = message + "A User Calibration was last performed " + dayssincelastusercal.ToString() + " days ago." + "\r\n";
				}
				else
				{
					message = message + "User Calibration has not been performed.";
				}
			}
			else if (status == CalDataStatus.Unknown)
			{
				headline = sensorname + " (Status Unknown)";
				// An unknown status is counted as WarningFactory, i.e. informational, not overdue.
				retval = CalibrationInterpretation.WarningFactory;
				message = sensor + " in " + probename + " (ID=" + probeid.ToString() + ") has an unknown Calibration status." + "\r\n";
			}
			else 
			{
				retval = CalibrationInterpretation.Good;
				headline = sensorname + " (Up to Date)";
				message = sensor + " in " + probename + " (ID=" + probeid.ToString() + ") has an up to date Factory Calibration. There are " 
					+ daysuntil.ToString() + " days until Factory Calibration is required." + "\r\n";
				
				// Under 45 days is "due soon" here, while the decoder's Within45Days uses 45 or
				// less; a daysuntil of -1 also counts as due soon.
				if (daysuntil<45)
				{
					headline = sensor + " (Factory Calibration Due Soon)";
					message = sensor + " in " + probename + " (ID=" + probeid.ToString() + ") will require a Factory Calibration within " + daysuntil.ToString()+ " days." + "\r\n";
					if (sensornum==72)
					{
						message = message + " The OZONE sensor may need to be replaced when Factory Calibration is due (as the typical lifetime for this sensor is 18 months).";
					}
					retval = CalibrationInterpretation.WarningFactory;
				}
				int reminddaysfromfactory = 0; //None;
				if (Sensors.IsPID(sensornum))
				{
					reminddaysfromfactory = 14;
				}
				// Only PID sensors get a user-cal reminder: when never user-calibrated (0) or more
				// than 14 days since, and only if allowed; this overrides the due-soon result.
				if (reminddaysfromfactory>0 && (dayssincelastusercal==0 || dayssincelastusercal>reminddaysfromfactory) && allowusercalwarnings)
				{
					retval = CalibrationInterpretation.WarningUser;
					message = "The recommended User Calibration within " + reminddaysfromfactory.ToString() + " days is overdue." + "\r\n" + message;
					headline = sensorname + " (User Calibration Recommended)";
				}
				if (dayssincelastusercal>0)
				{
					message = message + "A User Calibration was last performed " + dayssincelastusercal.ToString() + " days ago." + "\r\n";
				}
				else
				{
					message = message + "User Calibration has not been performed.";
				}
			}
			return retval;
		}
	}

	/// <summary>
	/// This is the xml parser for the notification calibration reminder data.
	/// You need to check the public CalibrationReminders ArrayList for data
	/// The poller will set the factory counts that must be warned
	/// </summary>
	public class CalibrationReminderDecode
	{
		private int _factorywarningcount = 0;
		private int _usercalwarnings = 0;
		private int _infomessagecount = 0;
		private bool _cangiveusercalreminders = false;
		private bool _calwithin45days = false;

		//the setter for _cangiveusercalreminders is a bit odd, but its a fuller response to a need that was previously
		//being filled with a public variable.
		public bool CanGiveUserCalReminders
		{
			set{_cangiveusercalreminders = value; CountReminders();}
		}

		private void CountReminders()
		{
			_factorywarningcount = 0;
			_usercalwarnings = 0;
			_infomessagecount = 0;
			string retval1;
			string retval2;
			foreach (CalibrationReminderData caldata in _data)
			{
				CalibrationReminderData.CalibrationInterpretation t = caldata.Interpret(out retval1, out retval2, _cangiveusercalreminders);
				if (t==CalibrationReminderData.CalibrationInterpretation.WarningUser) {_usercalwarnings++;};
				if (t==CalibrationReminderData.CalibrationInterpretation.Good) {_infomessagecount++;};
				if (t==CalibrationReminderData.CalibrationInterpretation.WarningFactory) {_infomessagecount++;};
				if (t==CalibrationReminderData.CalibrationInterpretation.OverDue) {_factorywarningcount++;};
			}
		}

		/// <summary>
		/// Gets the calibration reminders for all probes
		/// </summary>
		public ArrayList CalibrationReminders
		{
			get{return _data;}
		}

		/// <summary>
		/// True if there is any calibration within 45 days.  (This ensures the probe reminder, if applicable, will be activated)
		/// </summary>
		public bool Within45Days
		{
			get{return _calwithin45days;}
		}

		/// <summary>
		/// Returns a count of how many warnings are associated with FACTORY cal problems.
		/// </summary>
		public int FactoryWarningCount
		{
			get{return _factorywarningcount;}
		}

		/// <summary>
		/// Returns a count of how many warnings are associated with USER cal problems.
		/// </summary>
		public int UserCalWarningCount
		{
			get{return _usercalwarnings;}
		}

		/// <summary>
		/// Returns a count of how many warnings are informational only.
		/// </summary>
		public int InfoMessageCount
		{
			get{return _infomessagecount;}
		}

		private XmlDocument _xmldoc = new XmlDocument();
		private ArrayList _data = new ArrayList();
		/// <summary>
		/// Reads the child elements of data's first child; a missing probename, probeid, sensor or
		/// sensornum attribute throws out of the constructor.
		/// </summary>
		public CalibrationReminderDecode(XmlNode data)
		{
			foreach(XmlNode item in data.ChildNodes[0].ChildNodes)
			{
				string probename = item.Attributes["probename"].Value;
				string probeid = item.Attributes["probeid"].Value;
				string sensorname = item.Attributes["sensor"].Value;
				string sensornum = item.Attributes["sensornum"].Value;
				CalibrationReminderData caldata = new CalibrationReminderData(probename, probeid, sensorname, sensornum);
				
				string daysfromfactory = "";
				string daysfromcal = "";
				try
				{
					daysfromfactory = item.Attributes["daysfromfactory"].Value;
				}
				catch
				{
				}
				try
				{
					daysfromcal = item.Attributes["daysfromcal"].Value;
				}
				catch
				{
				}

				// Element names are matched without case; any other name keeps status Unknown.
				if (item.Name.ToLower().CompareTo("warning")==0)
				{
					string daysover =  item.Attributes["daysover"].Value;
					caldata.Set(daysover, "", daysfromfactory, daysfromcal);
					caldata.status = CalibrationReminderData.CalDataStatus.Warning;
				}
				if (item.Name.ToLower().CompareTo("status")==0)
				{
					string daysuntil = item.Attributes["daysuntil"].Value;
					caldata.Set("",daysuntil, daysfromfactory, daysfromcal);
					caldata.status = CalibrationReminderData.CalDataStatus.Status;
					try
					{
						if (int.Parse(daysuntil)<=45) {_calwithin45days = true;};
					}
					catch{}
				}
				string retval1;
				string retval2;
				CalibrationReminderData.CalibrationInterpretation t = caldata.Interpret(out retval1, out retval2, _cangiveusercalreminders);
				if (t==CalibrationReminderData.CalibrationInterpretation.WarningUser) {_usercalwarnings++;};
				// Good and WarningFactory are both counted as informational.
				if (t==CalibrationReminderData.CalibrationInterpretation.Good) {_infomessagecount++;};
				if (t==CalibrationReminderData.CalibrationInterpretation.WarningFactory) {_infomessagecount++;};
				if (t==CalibrationReminderData.CalibrationInterpretation.OverDue) {_factorywarningcount++;};

				bool shouldadd = true;
				
				// WarningUser only arises when reminders are allowed, so this check drops nothing
				// with the current Interpret.
				if (t==CalibrationReminderData.CalibrationInterpretation.WarningUser && _cangiveusercalreminders==false)
				{
					shouldadd = false;
				}
				if (shouldadd)
				{
					_data.Add(caldata);
				}
			}
			_data.Sort(new CalReminderDataSort());
		}
	}
}
