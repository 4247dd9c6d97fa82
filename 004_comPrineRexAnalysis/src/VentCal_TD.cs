/*
 * Estimates the air change rate from a CO2 decay in LocationData. ValidateAndExtractUserInput sets
 * the outdoor level, the optional volume and the units. Process then fits a line to the
 * compensated, logged readings and writes the negated slope into Data, along with an optional
 * confidence width and ventilation rate. If there are fewer than three rows, the fit fails or the
 * slope is not negative, Process returns an error and writes nothing to Data.
 */
using System;
using System.Data;
using System.Collections.Specialized;

namespace com.PrineRex.Analysis
{
	/// <summary>
	/// VentCal tracer decay: the air change rate from the decay of CO2 towards the outdoor level.
	/// ln(C - Cout) falls linearly with time; its slope per hour, negated, is the air changes per
	/// hour. LocationData holds the readings: Date, CO2 (double).
	/// </summary>
	public class VentCal_TD : IExperiment
	{
		private ExperimentData _expdata;
		private DataTable _locationdata;
		private double _outdoor_co2 = 375;
		/// <summary>
		/// double.MinValue is the unset value. Validation lets it through, and Process reports a
		/// ventilation rate only for a volume above zero.
		/// </summary>
		private double _volume = double.MinValue;
		private bool _metric = false;

		public VentCal_TD()
		{
		}

		public DataTable LocationData
		{
			get {return _locationdata;}
			set {_locationdata = value;}
		}

		#region interface implementation
		public string GetQueryXML
		{
			get
			{
				return "<query caption=\"VentCal - Tracer Decay\" heading=\"Tracer Decay\" instructions=\"Enter the CO2 level of the outdoor air. " +
					"Enter the volume of the space to have the ventilation rate calculated as well.\">" +
					"<field name=\"units\" desc=\"Units\" type=\"droplist\">English,Metric</field>" +
					"<field name=\"outdoor_co2\" desc=\"Outdoor Air CO2 concentration\" type=\"double\" unit=\"ppm\">375</field>" +
					"<field name=\"volume\" desc=\"Volume of the space (optional)\" type=\"double\" unit=\"volume\"></field>" +
					"</query>";
			}
		}

		public ExperimentData Data
		{
			get {return _expdata;}
			set {_expdata = value;}
		}

		public StringCollection ValidateAndExtractUserInput(string xmlinput)
		{
			StringCollection scoll = new StringCollection();
			ExpDataStore stor = ExperimentData.ExtractData(xmlinput);
			if (stor == null)
			{
				scoll.Add("Please enter numbers in the number fields.");
				return scoll;
			}
			_outdoor_co2 = stor.GetDouble("outdoor_co2", ref scoll);
			if (_outdoor_co2 <= 0)
			{
				scoll.Add("Please enter the outdoor air CO2 concentration.");
			}
			_volume = stor.GetDouble("volume", ref scoll);
			// Only values other than double.MinValue are checked, so the optional field may stay
			// unset while an entered zero or negative volume is rejected.
			if (_volume != double.MinValue && _volume <= 0)
			{
				scoll.Add("The volume must be more than zero.");
			}
			string units = stor.GetString("units", ref scoll);
			_metric = units != null && units.ToLower().CompareTo("metric") == 0;
			if (scoll.Count == 0)
			{
				_expdata.SetupData = stor;
			}
			return scoll;
		}

		public StringCollection Process()
		{
			StringCollection errors = new StringCollection();
			// Column 0 of the result is the reading time and column 1 is ln(CO2 minus outdoor).
			// This is why the starting and ending CO2 below are rebuilt with Exp plus the outdoor
			// level.
			DataTable logdata = Mathematics.CompensateAndLogData(_locationdata, _outdoor_co2);
			int count = logdata.Rows.Count;
			// Three rows are the minimum that leaves one degree of freedom for Tdist(count - 2)
			// below.
			if (count < 3)
			{
				errors.Add("At least three readings above the outdoor CO2 level are needed.");
				return errors;
			}

			double a, b;
			if (Mathematics.LinearFit(logdata, out a, out b) == false)
			{
				errors.Add("The readings could not be fitted to a decay.");
				return errors;
			}
			// The fitted slope a is negative for a decay; for example, a = -0.8 gives 0.8 ACH.
			double ach = -a;
			if (ach <= 0)
			{
				errors.Add("The CO2 level does not decay over the selected range.");
				return errors;
			}

			DateTime start = (DateTime)logdata.Rows[0][0];
			DateTime end = (DateTime)logdata.Rows[count-1][0];
			// The time span from the first to the last row of the log table, which is also passed
			// to the confidence calculation.
			double hours = (end - start).TotalHours;
			double tg = Mathematics.CalculateConfidenceLevelTG(logdata, a, b, hours);

			_expdata.Title = "VentCal - Tracer Decay";
			_expdata.ResultsSummary.Add("Air Changes per Hour", ach, "ACH", 2);
			// double.MinValue means no confidence width was computed, so this row is left out.
			// Otherwise the width is scaled by the t value for count - 2 degrees of freedom.
			if (tg != double.MinValue)
			{
				_expdata.ResultsSummary.Add("95% Confidence +/-", Mathematics.Tdist(count - 2) * tg, "ACH", 2);
			}
			// Example: 0.8 ACH in 300 cubic meters gives 0.8 × 300 × 1000 / 3600 = 66.67 L/s. In
			// 10000 cubic feet it gives 0.8 × 10000 / 60 = 133.33 cfm.
			if (_volume > 0)
			{
				// Volume per hour turned into L/s (cubic meters) or cfm (cubic feet).
				if (_metric)
					_expdata.ResultsSummary.Add("Ventilation Rate", ach * _volume * 1000 / 3600, "L/s", 1);
				else
					_expdata.ResultsSummary.Add("Ventilation Rate", ach * _volume / 60, "cfm", 1);
			}

			_expdata.ResultsDetail.Add("Decay Start", start.ToString());
			_expdata.ResultsDetail.Add("Decay End", end.ToString());
			_expdata.ResultsDetail.Add("Duration", hours, "hours", 2);
			_expdata.ResultsDetail.Add("Readings Used", count);
			_expdata.ResultsDetail.Add("Outdoor CO2", _outdoor_co2, "ppm", 0);
			_expdata.ResultsDetail.Add("Starting CO2", Math.Exp((double)logdata.Rows[0][1]) + _outdoor_co2, "ppm", 0);
			_expdata.ResultsDetail.Add("Ending CO2", Math.Exp((double)logdata.Rows[count-1][1]) + _outdoor_co2, "ppm", 0);
			return errors;
		}
		#endregion
	}
}
