namespace com.PrineRex.Shared.Location
{
    using System;
    using System.Data;

    using System.IO;

    /// <summary>
    /// Class for managing combined location sets
    /// This will deserialize its self as well
    /// </summary>
    public class LocationSet
    {
        /// <summary>
        /// Holds the Data of this location set.
        /// </summary>
        public DataTable Data
        {
            get { return this._data; }
            set { this._data = value; }
        }

        /// <summary>
        /// Private variable to hold the Data
        /// </summary>
        private DataTable _data = new DataTable("Location");

        /// <summary>
        /// Constructor
        /// </summary>
        public LocationSet()
        {
        }

        /// <summary>
        /// Save data to disk (Serialize the data set)
        /// </summary>
        /// <param name="path">File to save to</param>
        /// <returns>Success true/false</returns>
        public bool Save(string path)
        {
            try {
                var fileStream = new FileStream(path, FileMode.Create, FileAccess.Write);
                var bw = new BinaryWriter(fileStream);
                this._data.WriteXml(fileStream, XmlWriteMode.WriteSchema);
                bw.Close();
                fileStream.Close();
                return true;
            }
            catch (Exception) {
            }
            return false;
        }

        /// <summary>
        /// Load data to disk (Deserialize the data set)
        /// </summary>
        /// <param name="path">Path to load from</param>
        /// <returns>Data table (Null/Exception on error)</returns>
        public DataTable Load(string path)
        {
            try {
                var fileStream = new FileStream(path, FileMode.Open, FileAccess.Read);
                var br = new BinaryReader(fileStream);
                var table = new DataTable();
                table.ReadXml(fileStream);
                this._data = table;
                br.Close();
                fileStream.Close();
                return this._data;
            }
            catch (Exception) {
            }
            return null;
        }
    }
}
