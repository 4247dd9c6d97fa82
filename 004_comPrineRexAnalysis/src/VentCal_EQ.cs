/*
 * Estimates outdoor air per person from a steady indoor CO2 level. ValidateAndExtractUserInput
 * fills the fields from the form that GetQueryXML describes. Process then combines those fields
 * with LocationData and writes its results into Data. Data must therefore be assigned and the
 * input validated before Process runs. When Process returns an error, it has written nothing to
 * Data.
 */
using System;
using System.Data;
using System.Collections.Specialized;

namespace com.PrineRex.Analysis
{
	/// <summary>
	/// VentCal equilibrium: outdoor air per person from the steady CO2 level an occupied space
	/// reaches. Q = G / (Cin - Cout), with G the CO2 one person breathes out (0.0052 L/s, 0.0106
	/// cfm), gives 5200 / rise L/s or 10600 / rise cfm per person for a rise in ppm. LocationData
	/// holds the readings: Date, CO2 (double).
	/// </summary>
	public class VentCal_EQ : IExperiment
	{
		private ExperimentData _expdata;
		private DataTable _locationdata;
		private double _outdoor_co2 = 375;
		private double _drift = 50;
		private double _hours = 1;
		/// <summary>
		/// int.MinValue marks "no occupant count". Process adds the total only for a count above
		/// zero, so a blank, zero or negative count gives the per-person figure alone.
		/// </summary>
		private int _occupants = int.MinValue;
		private bool _metric = false;

		public VentCal_EQ()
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
				return "<query caption=\"VentCal - Equilibrium\" heading=\"Equilibrium\" instructions=\"Enter the CO2 level of the outdoor air, how far the CO2 level may drift " +
					"while at equilibrium and for how long it must hold. Enter the number of occupants to have the total outdoor air calculated as well.\">" +
					"<field name=\"units\" desc=\"Units\" type=\"droplist\">English,Metric</field>" +
					"<field name=\"outdoor_co2\" desc=\"Outdoor Air CO2 concentration\" type=\"double\" unit=\"ppm\">375</field>" +
					"<field name=\"drift\" desc=\"Allowed CO2 drift at equilibrium\" type=\"double\" unit=\"ppm\">50</field>" +
					"<field name=\"hours\" desc=\"Shortest equilibrium period\" type=\"double\" unit=\"time\">1</field>" +
					"<field name=\"occupants\" desc=\"Number of occupants (optional)\" type=\"int\"></field>" +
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
			// A null store returns this single message and leaves every field as it was.
			if (stor == null)
			{
				scoll.Add("Please enter numbers in the number fields.");
				return scoll;
			}
			_outdoor_co2 = stor.GetDouble("outdoor_co2", ref scoll);
			if (_outdoor_co2 <= 0)
				scoll.Add("Please enter the outdoor air CO2 concentration.");
			_drift = stor.GetDouble("drift", ref scoll);
			if (_drift <= 0)
				scoll.Add("Please enter the allowed CO2 drift.");
			_hours = stor.GetDouble("hours", ref scoll);
			if (_hours <= 0)
				scoll.Add("Please enter the shortest equilibrium period.");
			_occupants = stor.GetInt("occupants", ref scoll);
			string units = stor.GetString("units", ref scoll);
			// Only a value equal to "metric", in any case, selects metric units; null or anything
			// else gives English units.
			_metric = units != null && units.ToLower().CompareTo("metric") == 0;
			// SetupData is stored only when the input is fully valid, but the fields above are
			// overwritten even when errors are returned.
			if (scoll.Count == 0)
			{
				_expdata.SetupData = stor;
			}
			return scoll;
		}

		public StringCollection Process()
		{
			StringCollection errors = new StringCollection();
			DateTime start, end;
			double hi, low, avg, median;
			// The search uses the drift band and minimum duration from the input. Start, end and
			// the statistics are used only when it returns true.
			if (Mathematics.FindStableCO2(_locationdata, _drift, _hours, out start, out end,
				out hi, out low, out avg, out median) == false)
			{
				errors.Add("No period was found where the CO2 level stayed within " + _drift.ToString() +
					" ppm for more than " + _hours.ToString() + " hours.");
				return errors;
			}
			// The equilibrium level is the median of the stable period, not its average. Example:
			// a median of 1000 ppm with 375 ppm outdoors gives a rise of 625 ppm.
			double rise = median - _outdoor_co2;
			// A rise at or below zero would divide by zero or give a negative rate, so it is
			// reported as an error instead.
			if (rise <= 0)
			{
				errors.Add("The equilibrium CO2 level is not above the outdoor CO2 level.");
				return errors;
			}

			// With a 625 ppm rise, this gives 5200 / 625 = 8.32 L/s or 10600 / 625 = 16.96 cfm per
			// person.
			double perperson = (_metric ? 5200 : 10600) / rise;
			string unit = _metric ? "L/s" : "cfm";

			_expdata.Title = "VentCal - Equilibrium";
			_expdata.ResultsSummary.Add("Outdoor Air per Person", perperson, unit, 1);
			if (_occupants > 0)
			{
				// Example: 20 occupants at 8.32 L/s each adds 166.4 L/s.
				_expdata.ResultsSummary.Add("Outdoor Air Total", perperson * _occupants, unit, 1);
			}

			// XYGraph draws the equilibrium band and the median and drift lines from these keys.
			_expdata.ResultsDetail.Add("Equilibrium Start", start.ToString());
			_expdata.ResultsDetail.Add("Equilibrium End", end.ToString());
			_expdata.ResultsDetail.Add("Median CO2", median, "ppm", 0);
			// This is the observed spread within the period (highest minus lowest), not the
			// allowed _drift.
			_expdata.ResultsDetail.Add("Equilibrium CO2 Drift +/-", hi - low, "ppm", 0);
			_expdata.ResultsDetail.Add("Average CO2", avg, "ppm", 0);
			_expdata.ResultsDetail.Add("Highest CO2", hi, "ppm", 0);
			_expdata.ResultsDetail.Add("Lowest CO2", low, "ppm", 0);
			_expdata.ResultsDetail.Add("Outdoor CO2", _outdoor_co2, "ppm", 0);
			return errors;
		}
		#endregion
	}
}
