namespace com.PrineRex.Shared.Location
{
    using System.Data;

    /// <summary>Class for loading and relating a data set read by reader class</summary>
    public class LocationDataSet
    {
        /// <summary>Selection index to be showingin the views (Usually corresponds to a report tab)</summary>
        public int Selection { get; set; }

        /// <summary>Read only property that returns the number of data sets read on loading</summary>
        public int NumSets
        {                        
            get
            {                            
                if (this.Tables == null) {
                    return 0;
                }                
                return this.Tables.Length;                            
            }
        }

        /// <summary>Holds the data tables read on loading</summary>
        public DataTable[] Tables { get; set; }

        /// <summary>Returns the selected location</summary>
        public DataTable GetSelected()
        {
            try {
                if (this.Selection >= 0) {
                    return this.Tables[this.Selection];
                }
            } catch {
            }
            return this.ReturnLargest();
        }

        /// <summary>Returns the largest table of the set</summary>
        public DataTable ReturnLargest()
        {
            // Just return null
            if (Tables == null) {
                return null;
            }
             
            try {
                if (this.Tables.Length == 0) {
                    return null;
                }

                if (this.Tables.Length == 1) {
                    return this.Tables[0];
                }

                int max = 0;
                int index = -1;
                for (int i = 0; i < this.Tables.Length; i++) {
                    if (this.Tables[i].Rows.Count > max) {
                        index = i;
                        max = this.Tables[i].Rows.Count;
                    }
                }

                return this.Tables[index];
            }
            catch {
            }

            return null;
        }

        /// <summary>This function updates the LCZ (View settings package) path for the data set, saves sticking LCZ extended properties in each table</summary>
        /// <param name="filename">File name of the LCZ that will be used to map additional settings</param>
        public void UpdateLCZPath(string filename)
        {
            // Nothing to update
            if (Tables == null) {
                return;
            }

            try {
                for (int i = 0; i < this.Tables.Length; i++) {
                    this.Tables[i].ExtendedProperties["LCZ_PATH"] = filename;
                }
            } catch {
            }    
        }

        /// <summary>Default constructor without tables</summary>
        public LocationDataSet()
        {
            this.Tables = null;
            this.Selection = -1;
        }

        /// <summary>Constructor for a single table</summary>
        public LocationDataSet(DataTable tb)
        {
            this.Tables = new DataTable[1] { tb };
            this.Selection = 0;
        }

        /// <summary>Constructor for a set of tables</summary>
        public LocationDataSet(DataTable[] tbs)
        {
            this.Tables = tbs;
            this.Selection = -1;
        }
    }
}
