/*
 * Collects the outdoor air CO2 level as an IExperiment step. GetQueryXML supplies the input form,
 * ValidateAndExtractUserInput stores the submitted value in OutdoorCO2, and Process does nothing
 * and returns null. OutdoorCO2 stays 360 ppm until valid input arrives, while the form offers 375.
 */
using System;
using System.Data;
using System.Collections.Specialized;
using com.PrineRex.Utilities;
using com.PrineRex.FileLocation;

namespace com.PrineRex.Analysis
{
	public class EnergyEfficiency : IExperiment
	{
		private ExperimentData _expdata;
        private DateTime _occupiedstarttime;
        private DateTime _occupiedendtime;

        public string Message {set {_message = value;}}
        private string _message="";
        private double _outdoor_co2 = 360;


		public EnergyEfficiency()
		{

		}
		#region interface implementation
        public string GetQueryXML
        {
            get 
            {

                // _message is read each time, so set Message before building the form. Only the
                // outdoor_co2 field is read back.
                return "<Query caption=\"Energy Efficiency\" heading=\"Energy Efficiency\" instructions=\"Please enter the level of Carbon Dioxide measured in the outdoor air.\">" + 
                    "<field name =\"\" desc=\"\" type=\"text\"></field>" + 
                    "<field name =\"\" desc=\"" + _message + "\" type=\"text\"></field>" +
                    "<field name =\"\" desc=\"\" type=\"text\"></field>" +
                    "<field name =\"outdoor_co2\" desc=\"Outdoor Air CO2 concentration\" type=\"double\" unit=\"ppm\">375</field>" + 
                    "</Query>";
            }
                
        }

        public ExperimentData Data
        {
            get {return _expdata;}
            set {_expdata = value;}
        }

		public StringCollection Process()
		{
            return null;
		}

        public double OutdoorCO2
        {
            get {return _outdoor_co2;}
        }

        public StringCollection ValidateAndExtractUserInput(string xmlinput)
        {
            StringCollection scoll = new StringCollection();
            // ExtractData runs outside the try, so its exceptions reach the caller instead of
            // becoming a message.
            ExpDataStore stor = ExperimentData.ExtractData(xmlinput);
            try
            {
                // Validation problems are added to the collection, and an empty
                // collection means the input was accepted.
                double co2 = stor.GetDouble("outdoor_co2",ref scoll);
                // A double.MinValue result counts as no value. The prompt is added only when
                // GetDouble reported nothing, so no second message appears.
                if (co2 != double.MinValue)
                    _outdoor_co2 = co2;
                else if (scoll.Count == 0)
                    scoll.Add("Please enter the Outdoor Air CO2 concentration.");
                return scoll;
            }
            catch (System.Exception e2) 
            {
                scoll.Add("A system error occurred: " + e2.Message);
                return scoll;
            }

        }
            #endregion

        }

    
}
