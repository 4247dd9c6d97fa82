namespace com.PrineRex.Shared.Location
{
    using System;
    using System.Collections;

    using com.PrineRex.Shared.Sensors;

    /// <summary>Class for holding an in memory column set</summary>
    public class InMemoryLocation
    {
        /// <summary>Holds the file path for this collection</summary>
        public string filepath = "";

        /// <summary>Holds the start date/time of the position fix data. (might be missing)</summary>
        public DateTime started = DateTime.MinValue; 

        /// <summary>Holds the sensor codes for each column</summary>
        public ArrayList sensorcodes = new ArrayList();

        /// <summary>Holds the unit codes for each column</summary>
        public ArrayList unitcodes = new ArrayList();

        /// <summary>Holds the names/units for each column (string array)</summary>
        public ArrayList columnnames = new ArrayList();

        /// <summary>Holds an array of arrays the row data (array list of array lists)</summary>
        public ArrayList rows = new ArrayList();

        /// <summary>Function sets the column names</summary>
        /// <param name="param">Name of the column</param>
        /// <param name="unit">Unit of the column</param>
        /// <param name="sensorid">ID of the sensor</param>
        /// <param name="probeid">ID of the probe</param>
        public void AppendColumn(string param, string unit, int sensorid, int probeid)
        {
            this.columnnames.Add(param + " " + unit);
            this.sensorcodes.Add(Sensors.EncodeSensorCode(sensorid, probeid));
            Units u = new Units();
            int c = u.LookupUnitCode(unit);
            this.unitcodes.Add(c);
        }

        /// <summary>Function to set the row data for this set, T is seconds from start of second precision</summary>
        /// <param name="t">Date-time stamp T relative to the CSV file start</param>
        /// <param name="vals">array of values expecting column.Length number of type doubles</param>
        public void AppendRow(DateTime t, ArrayList vals)
        {
            ArrayList d = new ArrayList();
            d.Add(t);
            foreach(object o in vals) {
                d.Add(o);
            }
            this.rows.Add(d);
        }
    }
}
