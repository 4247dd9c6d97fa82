/*
 * Static helpers that reshape, filter, sort, summarise, export and query System.Data tables of
 * time-stamped sensor readings. Most methods expect column 0 to hold a DateTime and the remaining
 * columns to hold doubles. Apart from the two sorts, they build a new table rather than change the
 * input, and most copy the input's ExtendedProperties across. Those properties carry per-column
 * metadata under keys "Format_", "Sensor_" and "Unit_" followed by the column name. The
 * statistics, export and formatting code read them to choose number formats, and the reading
 * lookups read them to match sensor and unit codes. GetLatest_WELL_Readings and
 * GetLatest_CONSOLIDATED_Readings sit on top of GetSpecificReading, which scans a list of tables
 * for one normalised sensor and unit and reports double.MinValue when nothing matches.
 */
using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;


namespace com.PrineRex.Utilities
{
	/// <summary>
	/// Shared state is limited to the constants below, and each method takes its tables as
	/// arguments, so calls can be made in any order. TimeTruncate_LastSpan, TableDateAndSpan and
	/// FindLastestReading read the first and last rows as the earliest and latest times, so they
	/// expect a time-sorted table, which BubbleSortTable can produce.
	/// </summary>
	public class DataRelated
	{
        /// <summary>
        /// Name given to the time column by FormatTableDataAsStrings; the other table builders here
        /// name it "DateTime" instead.
        /// </summary>
        public const string DATETIMECOLNAME = "Date Time";
        /// <summary>
        /// Row indexes into the table TableStatistics returns: average, minimum, maximum, count,
        /// then the times of the minimum and maximum stored as OLE Automation dates. They must stay
        /// in step with the order in which that method adds its rows.
        /// </summary>
        public const int Statistics_Row_Avg = 0;
        public const int Statistics_Row_Min = 1;
        public const int Statistics_Row_Max = 2;
        public const int Statistics_Row_Count = 3;
        public const int Statistics_Row_MinAt = 4;
        public const int Statistics_Row_MaxAt = 5;

		public DataRelated()
		{
		}

        #region --Loaders--
        /// <summary>
        /// Splits a wide table into narrower ones with the same rows. The first frozencols columns
        /// are repeated in every piece, and the rest are dealt out in order, maxcols - frozencols
        /// per piece. Example: 11 columns, frozencols 1, maxcols 4 gives 3 data columns per piece
        /// for 10 data columns, so 10 / 3 = 3 plus one for the remainder. That makes four tables
        /// named after the input with suffixes 0 to 3, the last holding the frozen column and one
        /// data column. Any exception yields null rather than a partial array.
        /// </summary>
        public static System.Data.DataTable[] SplitTable(DataTable input, int frozencols, int maxcols)
        {
            try
            {
                int current_total_cols = input.Columns.Count;
                int cols_per_table = maxcols - frozencols;
                // Keeps the width at one or more, since a zero width would divide by zero just
                // below.
                if (cols_per_table < 1) cols_per_table = 1;
                int number_tables = (current_total_cols - frozencols) / cols_per_table;
                // Rounds up so that leftover columns get a table of their own.
                if ((current_total_cols - frozencols) % cols_per_table > 0) number_tables++;
                // For each output table, maps its column position to the source column index; rows
                // are copied through this map further down.
                int[,] col_map = new int[number_tables, maxcols];
                DataTable[] splits = new DataTable[number_tables];

                //create the tables
                for (int i = 0; i < splits.Length; i++)
                {
                    // Each piece is named after the input plus its index and receives every
                    // extended property of the input.
                    splits[i] = new DataTable(input.TableName + i.ToString());
                    foreach (object j in input.ExtendedProperties.Keys)
                    {
                        splits[i].ExtendedProperties.Add(j, input.ExtendedProperties[j]);
                    }
                }

                //copy the frozen columns to each table
                for (int i = 0; i < splits.Length; i++)
                {
                    for (int j = 0; j < frozencols; j++)
                    {
                        string name = input.Columns[j].ColumnName;
                        Type type = input.Columns[j].DataType;
                        splits[i].Columns.Add(name, type);
                        col_map[i, j] = j;
                    }
                }

                // Data columns go after the frozen ones, so their map slot is offset by
                // frozencols; once a table reaches its width, filling moves on to the next table.
                int currenttable = 0;
                int currentcolumn = 0;
                for (int i = frozencols; i < current_total_cols; i++)
                {
                    string name = input.Columns[i].ColumnName;
                    Type type = input.Columns[i].DataType;
                    splits[currenttable].Columns.Add(name, type);
                    col_map[currenttable, currentcolumn + frozencols] = i;
                    currentcolumn++;
                    if (currentcolumn >= cols_per_table)
                    {
                        currentcolumn = 0;
                        currenttable++;
                    }
                }

                // Rows are copied table by table, each new row built through the map, so every
                // piece has the same row count and order as the input.
                int input_rows = input.Rows.Count;
                for (int table = 0; table < number_tables; table++)
                {
                    int ccols = splits[table].Columns.Count;
                    for (int row = 0; row < input_rows; row++)
                    {
                        DataRow source_row = input.Rows[row];
                        object[] items = new object[ccols];
                        for (int col = 0; col < ccols; col++)
                        {
                            int mapcol = col_map[table, col];
                            items[col] = source_row[mapcol];
                        }
                        splits[table].Rows.Add(items);
                    }
                }
                return splits;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns a copy whose column 0 is shifted back by offset and renamed DateTime, with every
        /// other column declared as double. Example: 10:00 with an offset of 2 hours becomes 08:00,
        /// and a negative offset moves times forward. Column 0 must hold DateTime values, or the
        /// cast throws, and nothing here catches it.
        /// </summary>
        public static System.Data.DataTable AdjustTime(DataTable input, TimeSpan offset)
        {
            DataTable table = new DataTable(input.TableName);
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }
            
            table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
            int ccols = input.Columns.Count;
            for (int j = 1; j < ccols; j++)
            {
                DataColumn column = input.Columns[j];
                table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
            }	//for j
			
            // Row count of the input; each row is copied with only its time changed.
            int cols = input.Rows.Count;
            for (int i=0; i<cols; i++)
            {
                DataRow row = input.Rows[i];
                DateTime time = ((DateTime)row[0]) - offset;
                object[] items = new object[ccols];
                items[0] = time;
                for (int j = 1; j < ccols; j++)
                {
                    items[j] = row[j];
                }
                table.Rows.Add(items);
            }	//for i

            return table;
        }

        /// <summary>
        /// Copies the table with its original column types and appends one string column named
        /// header, set to identifier on every row, so rows from several tables stay distinguishable
        /// after merging. If header clashes with an existing column name, or any other step throws,
        /// the exception is swallowed and null is returned.
        /// </summary>
        public static System.Data.DataTable AddIdentityColumnToTable(DataTable input, string header, string identifier)
        {
            try
            {
                DataTable table = new DataTable(input.TableName);
                foreach (object i in input.ExtendedProperties.Keys)
                {
                    table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
                }

                int ccols = input.Columns.Count;
                for (int j = 0; j < ccols; j++)
                {
                    table.Columns.Add(input.Columns[j].ColumnName, input.Columns[j].DataType);
                }
                table.Columns.Add(header, System.Type.GetType("System.String"));

                int cols = input.Rows.Count;
                for (int i = 0; i < cols; i++)
                {
                    DataRow row = input.Rows[i];
                    // NewRow already has the added column, so values are written by position: 0 to
                    // ccols-1 from the source, then ccols for the identifier.
                    DataRow newrow = table.NewRow();
                    for (int j = 0; j < ccols; j++)
                    {
                        newrow[j] = row[j];
                    }
                    newrow[ccols] = identifier;
                    table.Rows.Add(newrow);
                }	//for i

                return table;
            }
            catch
            {
            }
            return null;
        }
        #endregion

        #region --Truncate--
        /// <summary>
        /// Given a duration returns table with entries from the last span of the table,
        /// up to and including its last time.
        /// </summary>
        /// <param name="input">Table to operate on.</param>
        /// <param name="cols">Column indexes starting with 0. NOT relative to date time. null indicates all</param>
        /// <param name="duration">What is the time span? Example, last 10 minutes.</param>
        /// <param name="returnnullonshortrun">Returns null if the table duration is less than the requested span.</param>
        /// <returns>DataTable object</returns>
        public static System.Data.DataTable TimeTruncate_LastSpan(DataTable input, int[] cols, TimeSpan duration, bool returnnullonshortrun)
        {
            // A null cols means every data column. For a 4-column table this builds {0, 1, 2},
            // which the truncation maps to input columns 1 to 3.
            if (cols == null)
            {
                int ind = 0;
                cols = new int[input.Columns.Count - 1];
                for (int i = 1; i < input.Columns.Count; i++)
                {
                    cols[ind++] = i - 1;
                }
            }

            DateTime min, max;
            TimeSpan span;
            // Takes the first row as the earliest time and the last row as the latest; an empty
            // table makes this fail, and null is returned.
            if (!TableDateAndSpan(input, out min, out max, out span))
            {
                return null;
            }

            // Example: rows from 10:00 to 10:08 with a 10-minute duration give start 09:58, before
            // the first row. The result is then null when returnnullonshortrun is set, and
            // otherwise every row.
            DateTime start = max - duration;
            if (start < min && returnnullonshortrun)
            {
                return null;
            }

            return TimeTruncateDataTable(input, cols, start, max);
        }

        /// <summary>
        /// Given start and end times returns tables that have entries from start up to
        /// and including end.
        /// </summary>
        /// <param name="input">Table to operate on.</param>
        /// <param name="cols">Column indexes starting with 0. NOT relative to date time.</param>
        /// <param name="start">Start of period.</param>
        /// <param name="end">End of period. Data will contain end time.</param>
        /// <returns>DataTable object</returns>
        public static System.Data.DataTable TimeTruncateDataTable(DataTable input, int[] cols, DateTime start, DateTime end)
        {
            // Every row is tested, so the input need not be sorted, and selected rows keep their
            // input order. Each index in cols is shifted by one to skip the time column, and the
            // output columns are always declared as double.
            DataTable table = new DataTable(input.TableName);
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            int ccols = cols.Length;
            table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
            for (int j = 0; j < ccols; j++)
            {
                DataColumn column = input.Columns[cols[j] + 1];
                table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
            }	//for j

            int cols1 = input.Rows.Count;
            for (int i = 0; i < cols1; i++)
            {
                DataRow row = input.Rows[i];
                object[] items = new object[1 + ccols];
                items[0] = (DateTime)row[0];
                DateTime time = (DateTime)items[0];
                // Both ends are inclusive, so a row stamped exactly at start or at end is kept.
                if (time >= start && time <= end)
                {
                    for (int j = 0; j < ccols; j++)
                    {
                        items[j + 1] = row[1 + cols[j]];
                    }
                    table.Rows.Add(items);
                }
            }	//for i

            return table;
        }


		/// <summary>
		/// Returns a copy of the table without the rows that hold error values.
		/// </summary>
		/// <param name="input">Table to operate on.</param>
		/// <returns>DataTable object</returns>
        public static System.Data.DataTable FilterNANsFromTable(DataTable input)
		{
            // Every data cell is cast to double, so a DBNull or non-double value throws. A row is
            // dropped when any of its data values is at or below -666660; otherwise all its values
            // are copied.
            DataTable table = new DataTable(input.TableName);
			foreach(object i in input.ExtendedProperties.Keys)
			{
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
			}

			int ccols = input.Columns.Count - 1;
			table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
			for (int j=0; j<ccols; j++)
			{
                DataColumn column = input.Columns[j+1];
				table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
			}	//for j

			int cols = input.Rows.Count;
			for (int i=0; i<cols; i++)
			{
                bool include = true;
                DataRow row = input.Rows[i];
				object [] items = new object[1 + ccols];
				items[0] = (DateTime)row[0];
				DateTime time = (DateTime)items[0];
				for (int j=0; j<ccols; j++)
				{
                    if ((double)row[1 + j] <= -666660d)
                    {
                        include = false;
                    }
					items[j+1] = row[1+j];
				}
				if (include)
				{
					table.Rows.Add(items);
				}
			}	//for i

			return table;
		}

		/// <summary>
		/// Returns a table with the date time column and the given columns.
		/// </summary>
		/// <param name="input">Table to operate on.</param>
		/// <param name="cols">Column indexes starting with 0. NOT relative to date time. </param>
		/// <returns>DataTable object</returns>
        public static System.Data.DataTable SubDataTime(DataTable input, int[] cols)
		{
            // Like TimeTruncateDataTable, cols is relative to the first data column, so {0, 2}
            // selects input columns 1 and 3, declared as double; unlike it, every row is kept.
            DataTable table = new DataTable(input.TableName);
			foreach(object i in input.ExtendedProperties.Keys)
			{
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
			}

			int ccols = cols.Length;
			table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
			for (int j=0; j<ccols; j++)
			{
                DataColumn column = input.Columns[cols[j]+1];
				table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
			}	//for j

			int rows = input.Rows.Count;
			for (int i=0; i<rows; i++)
			{
                DataRow row = input.Rows[i];
				object [] items = new object[1+ccols];
				items[0] = (DateTime)row[0];
				for (int j=0; j<ccols; j++)
				{
					items[j+1] = row[1+cols[j]];
				}
				table.Rows.Add(items);
			}	//for i
			
			return table;
		}
        #endregion

        /// <summary>
        /// Cuts the row count by a factor of sample by reading rows in fixed blocks. With average
        /// set, each output row carries the block's last time and the mean of each data column;
        /// otherwise it is a copy of the block's last row. Example: 10 rows with sample 3 give rows
        /// from input rows 0-2, 3-5 and 6-8, and row 9, an incomplete block, is dropped. A sample
        /// of 0 or less never completes a block, so the result has no rows.
        /// </summary>
        public static DataTable CondenseData(DataTable input, int sample, bool average)
        {
            DataTable table = new DataTable(input.TableName);

            //copy the column info
            int totcols = input.Columns.Count;
            for (int i = 0; i < totcols; i++)
            {
                DataColumn column = input.Columns[i];
                if (i == 0)
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.DateTime"));
                }
                else
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
                }
            }	//for i

            //copy the extended prop info
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            // Running sums per column for the current block; slot 0 is unused because the time
            // column is not averaged.
            double[] totals = new double[totcols];
            for (int ii = 0; ii < totcols; ii++)
            {
                totals[ii] = 0;
            }
            int allrows = input.Rows.Count;
            int mysample = 0;
            for (int row = 0; row < allrows; row++)
            {
                DataRow source_row = input.Rows[row];
                if (average)
                {
                    for (int col = 1; col < totcols; col++)
                    {
                        // Each data cell must hold a double, or this cast throws.
                        totals[col] += (double)source_row[col];
                    }
                }
                mysample++;
                if (mysample == sample)
                {
                    object[] items = new object[input.Columns.Count];
                    if (average)
                    {
                        items[0] = source_row[0];
                        for (int col = 1; col < totcols; col++)
                        {
                            // Dividing by sample is right because only a complete block of sample
                            // rows reaches this point.
                            double count = (double)sample;
                            double answer = totals[col] / count;
                            items[col] = answer;
                        }
                        table.Rows.Add(items);
                        // Cleared only after a block is written, so sums never carry over into the
                        // next block.
                        for (int col = 0; col < totcols; col++)
                        {
                            totals[col] = 0;
                        }
                    }
                    else
                    {
                        for (int col = 0; col < totcols; col++)
                        {
                            items[col] = source_row[col];
                        }
                        table.Rows.Add(items);
                    }
                    mysample = 0;
                }
            }

            return table;
        }

        /// <summary>
        /// Stops at the first DBNull cell it meets, so it returns true as soon as one is found, and
        /// false for a table with no rows.
        /// </summary>
        public static bool TableContainsNulls(System.Data.DataTable input)
        {
            int rallrows = input.Rows.Count;
            int allcols = input.Columns.Count;
            for (int row = 0; row < rallrows; row++)
            {
                for (int col = 0; col < allcols; col++)
                {
                    if (input.Rows[row][col] is DBNull)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// One reading gathered by GetSpecificReading: its time and value, plus the normalised
        /// sensor code and unit code of the column it came from.
        /// </summary>
        public struct ReadingAtDate
        {
            public DateTime time;
            public double value;
            public int normsensor;
            public int unit;
        }

        /// <summary>
        /// Orders ReadingAtDate values newest first: an earlier x returns 1 and a later x returns
        /// -1. GetSpecificReading relies on this so that element 0 after sorting is the latest
        /// reading. Both arguments must be boxed ReadingAtDate values, or the unboxing cast throws.
        /// </summary>
        public class ReadingAtDateSort : IComparer
        {
            public ReadingAtDateSort()
            {
            }

            int IComparer.Compare(Object x, Object y)
            {
                ReadingAtDate x1 = (ReadingAtDate)x;
                ReadingAtDate y1 = (ReadingAtDate)y;
                if (x1.time < y1.time) return 1;
                if (x1.time == y1.time) return 0;
                if (x1.time > y1.time) return -1;
                return 0;
            }
        }

        #region --Sort--
        /// <summary>
		/// Work with the table - sort it, get sub sets of it, averange it, etc. in place
		/// </summary>
		/// <param name="table">is a valid DataTable</param> table
		public static void BubbleSortTable(ref DataTable table, ref int percent)
		{
			// Sorts rows by the DateTime in column 0, ascending, with a bubble sort whose work
			// grows with the square of the row count. Each pass i carries the earliest remaining
			// time down to position i-1 by swapping neighbours from the bottom up. Rows are not
			// moved: their values are exchanged column by column, so DataRow objects keep their
			// positions while their contents change.
			for (int i=1; i<table.Rows.Count; i++)
			{
				// Progress is written through percent on each pass. Example: pass 50 of a 200-row
				// table writes 25. The last value written stays below 100, because i never reaches
				// the row count.
				double pc = 100.0 * ((double)i / (double)table.Rows.Count);
				percent = (int)pc;
				for (int j=table.Rows.Count-1; j>=i; j--)
				{
                    DataRow rowcurrent = table.Rows[j];
                    DataRow rownext = table.Rows[j - 1];
					DateTime c = (DateTime)rowcurrent[0];
					DateTime n = (DateTime)rownext[0];
					if (c<n)
					{
						// The row at j is saved into objects, then overwritten from rownext, which
						// is the row at j-1. That row's cell k is read before it is replaced from
						// objects, so the two rows end up exchanged.
						object [] objects = new object[table.Columns.Count];
						// BeginEdit holds back validation and change events on each row until
						// EndEdit, so each swapped row is committed as one edit rather than cell
						// by cell.
						table.Rows[j].BeginEdit();
						table.Rows[j-1].BeginEdit();
						for (int k=0; k<table.Columns.Count; k++)
						{
							objects[k] = table.Rows[j][k];
							table.Rows[j][k] = rownext[k];
							table.Rows[j-1][k] = objects[k];
						}	//for k
						table.Rows[j].EndEdit();
						table.Rows[j-1].EndEdit();
					}	//if c<n
				}	//for j
			}	//for i
		}

        /// <summary>
        /// Work with the table - sort it, get sub sets of it, averange it, etc. in place
        /// </summary>
        /// <param name="table">is a valid DataTable</param> table
        public static void SortTableExt(ref DataTable table, int column, int startrow)
        {
            // Uses the same bubble sort and value swap as BubbleSortTable, but on any column and
            // only from startrow down; the first pair compared is startrow and startrow+1, so
            // earlier rows are untouched. Values are compared as text with String.CompareTo, which
            // is culture-sensitive, so numbers order by characters: "10" sorts before "9". A
            // DBNull converts to an empty string and sorts first.
            for (int i = startrow + 1; i < table.Rows.Count; i++)
            {
                for (int j = table.Rows.Count - 1; j >= i; j--)
                {
                    DataRow rowcurrent = table.Rows[j];
                    DataRow rownext = table.Rows[j - 1];
                    string c = rowcurrent[column].ToString();
                    string n = rownext[column].ToString();
                    if (c.CompareTo(n) < 0)
                    {
                        object[] objects = new object[table.Columns.Count];
                        table.Rows[j].BeginEdit();
                        table.Rows[j - 1].BeginEdit();
                        for (int k = 0; k < table.Columns.Count; k++)
                        {
                            objects[k] = table.Rows[j][k];
                            table.Rows[j][k] = rownext[k];
                            table.Rows[j - 1][k] = objects[k];
                        }	//for k
                        table.Rows[j].EndEdit();
                        table.Rows[j - 1].EndEdit();
                    }	//if c<n
                }	//for j
            }	//for i
        }
        #endregion

        #region --Statistics--
        /// <summary>
        /// Reports the first and last times in column 0, plus the span divided by the row count as
        /// an interval in whole seconds. The cast applies before the division, so seconds are
        /// truncated first and then divided as integers. Example: first row 00:00, last row 01:00
        /// and 61 rows give 3600 / 61 = 59 seconds. An empty table throws on Rows[0] and yields
        /// false, with min at DateTime.MinValue, max at DateTime.MaxValue and a zero interval.
        /// </summary>
        public static bool TableDateAndSpan(DataTable table, out DateTime min, out DateTime max, out TimeSpan interval)
        {
            try
            {
                min = (DateTime)table.Rows[0][0];
                max = (DateTime)table.Rows[table.Rows.Count - 1][0];
                TimeSpan span = max - min;
                int totalseconds = (int)span.TotalSeconds / table.Rows.Count;
                interval = new TimeSpan(0, 0, totalseconds);
                return true;
            }
            catch
            {
                min = DateTime.MinValue;
                max = DateTime.MaxValue;
                interval = new TimeSpan(0, 0, 0);
                return false;
            }
        }

        /// <summary>
        /// Get basic stats about a table. Gets the ave, min, and max of each column as
        /// 0, 1 and 2 rows in the return table, followed by count, min at and max at rows.
        /// Table should be time sorted.
        /// </summary>
        /// <param name="input">The table to calc stats about.</param> input
        /// <returns>A new table with ave, min and max row entries.</returns>
        public static System.Data.DataTable TableStatistics(DataTable input)
        {
            // DBNull cells and values rejected by DoubleHelper.IsValidNumber are skipped per
            // column, so each column keeps its own count. Because >= and <= are used, ties go to
            // the later row: a maximum of 5.0 at 10:00 and again at 10:05 records 10:05. A column
            // with no valid values keeps min at double.MaxValue and max at double.MinValue, and
            // its average is 0 / 0, which is NaN.
            int rows = input.Rows.Count;
            int cols = input.Columns.Count;
            DataTable table = new DataTable(input.TableName);
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
            for (int j = 1; j < cols; j++)
            {
                DataColumn column = input.Columns[j];
                table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
            }	//for j

            double[] min = new double[cols];
            double[] max = new double[cols];
            double[] ave = new double[cols];
            double[] sum = new double[cols];
            int[] count = new int[cols];
            DateTime[] mintime = new DateTime[cols];
            DateTime[] maxtime = new DateTime[cols];
            // mintime1 and maxtime1 receive the first and last row times; index 0 is the
            // table-wide range used for the average row.
            DateTime[] mintime1 = new DateTime[cols];
            DateTime[] maxtime1 = new DateTime[cols];
            for (int j = 0; j < cols; j++)
            {
                min[j] = double.MaxValue;
                max[j] = double.MinValue;
                ave[j] = double.NaN;
                sum[j] = 0;
                count[j] = 0;
                mintime[j] = DateTime.MinValue;
                maxtime[j] = DateTime.MinValue;
                mintime1[j] = DateTime.MinValue;
                maxtime1[j] = DateTime.MinValue;
            }	//for j

            DateTime time = DateTime.MinValue;
            for (int i = 0; i < rows; i++)
            {
                time = (DateTime)input.Rows[i][0];
                if (i == 0) mintime1[0] = time;
                count[0]++;
                for (int j = 1; j < cols; j++)
                {
                    if (!(input.Rows[i][j] is DBNull))
                    {
                        double item = (double)input.Rows[i][j];
                        if (Shared.Sensors.DoubleHelper.IsValidNumber(item))
                        {
                            count[j]++;
                            sum[j] += item;
                            if (item >= max[j])
                            {
                                max[j] = item;
                                maxtime[j] = time;
                            }
                            if (item <= min[j])
                            {
                                min[j] = item;
                                mintime[j] = time;
                            }
                            if (i == 0) mintime1[j] = time;
                        }
                    }
                }	//for j
            }	//for i
            // time still holds the last row's time, so this is the table's end time; with no rows
            // it stays DateTime.MinValue.
            maxtime1[0] = time;
            for (int j = 1; j < cols; j++)
            {
                double allcount = (double)count[j];
                maxtime1[j] = time;
                ave[j] = sum[j] / allcount;
            }	//for j

            object[] items = new object[cols];
            // Only the average row carries the first row's time in column 0. The other rows use
            // mintime[0] or maxtime[0], which the loops above never set because they start at
            // column 1, so those rows hold DateTime.MinValue there.
            items[0] = mintime1[0];
            for (int j = 1; j < cols; j++)
            {
                items[j] = ave[j];
            }
            table.Rows.Add(items);

            items = new object[cols];
            items[0] = mintime[0];
            for (int j = 1; j < cols; j++)
            {
                items[j] = min[j];
            }
            table.Rows.Add(items);

            items = new object[cols];
            items[0] = maxtime[0];
            for (int j = 1; j < cols; j++)
            {
                items[j] = max[j];
            }
            table.Rows.Add(items);

            items = new object[cols];
            items[0] = maxtime[0];
            for (int j = 1; j < cols; j++)
            {
                items[j] = (double)count[j];
            }
            table.Rows.Add(items);

            items = new object[cols];
            items[0] = maxtime[0];
            for (int j = 1; j < cols; j++)
            {
                // Each column's minimum time is stored as an OLE Automation date because every
                // non-time column of the result is typed double; DateTime.FromOADate turns it back
                // into a time.
                items[j] = mintime[j].ToOADate();
            }
            table.Rows.Add(items);

            items = new object[cols];
            items[0] = maxtime[0];
            for (int j = 1; j < cols; j++)
            {
                items[j] = maxtime[j].ToOADate();
            }
            table.Rows.Add(items);
            return table;
        }

        /// <summary>
        /// Collects the column's values that pass DoubleHelper.IsValidNumber, sorts them and takes
        /// the middle. Example: {7, 1, 3} sorts to {1, 3, 7}, and mid = (3 + 1) / 2 - 1 = 1 gives
        /// 3. With {9, 1, 7, 3}, positions 1 and 2 give (3 + 7) / 2 = 5. A DBNull or non-double
        /// cell throws, as does having no valid values, since index -1 is then read. Either way the
        /// method returns double.MinValue, with value left empty.
        /// </summary>
        public static double CalculateMedian(System.Data.DataTable input, int column, out string value)
        {
            value = "";
            try
            {

                ArrayList sorted = new ArrayList();
                int count = input.Rows.Count;
                for (int i = 0; i < count; i++)
                {
                    object x = input.Rows[i][column];
                    double a = (double)input.Rows[i][column];
                    if (Shared.Sensors.DoubleHelper.IsValidNumber(a))
                    {
                        sorted.Add(a);
                    }	//if not an error
                }	//for i

                sorted.Sort();
                int totcount = sorted.Count;
                bool ischange = (totcount % 2 == 0);
                double median = double.MinValue;

                if (!ischange)
                {
                    int mid = ((totcount + 1) / 2) - 1;
                    median = (double)sorted[mid];
                }
                else
                {
                    int mid = totcount / 2;
                    int prev = mid - 1;
                    median = ((double)sorted[prev] + (double)sorted[mid]) / 2;
                }
                string name = input.Columns[column].ColumnName;
                string format = "N2";
                // The N2 default is replaced by the column's Format_ property; when that is
                // missing the format becomes null, which double.ToString treats as the general
                // format.
                format = (string)input.ExtendedProperties["Format_" + name];
                value = "\tMedian = " + median.ToString(format);
                return median;
            }
            catch
            {
            }
            return double.MinValue;
        }

		/// <summary>
		/// Get basic stats about a table. Gets the ave, min, and max of each column and 
		/// appends it to the string array passed.
		/// </summary>
		/// <param name="input">The table to calc stats about.</param> input
		/// <returns>str array with ave, min and max of each column of table.</returns>
        public static string [] Statistics(DataTable input)
		{
			// Builds a text report: start and end times, duration and row count, then for each
			// data column its name followed by min and max with their times, the average and the
			// median. It yields 5 lines plus 6 per data column, so a 3-column table gives 17.
			int rows = input.Rows.Count;
			int cols = input.Columns.Count;
	
			double[] min = new double[cols];
			double[] max = new double[cols];
            double[] median = new double[cols];
            double[] ave   = new double[cols];
            double[] sum   = new double[cols];
			int[] count = new int[cols];
			DateTime[] mintime = new DateTime[cols];
			DateTime[] maxtime = new DateTime[cols];
            DateTime[] mintime1 = new DateTime[cols];
            DateTime[] maxtime1 = new DateTime[cols];
			for (int j=0; j<cols; j++)
			{
				min[j] = double.MaxValue;
				max[j] = double.MinValue;
                ave[j] = double.MinValue;
				sum[j] = 0;
				count[j] = 0;
				mintime[j] = DateTime.MinValue;
				maxtime[j] = DateTime.MinValue;
                mintime1[j] = DateTime.MinValue;
                maxtime1[j] = DateTime.MinValue;
                // The median needs a full sort of each column, so it is only computed below 50000
                // rows; otherwise it is double.MinValue. Column 0 is passed too, but its DateTime
                // cells fail the double cast inside CalculateMedian, which returns
                // double.MinValue, and that slot is never printed.
                int cutoff = 50000;
                if (rows < cutoff)
                {
                    string value = "";
                    median[j] = CalculateMedian(input, j, out value);
                }
                else
                {
                    median[j] = double.MinValue;
                }
			}	//for j
			
			DateTime time = DateTime.MinValue;
			for (int i=0; i<rows; i++)
			{
				time = (DateTime)input.Rows[i][0];
                if (i == 0) mintime1[0] = time;
				count[0]++;
				for (int j=1; j<cols; j++)
				{
					if (!(input.Rows[i][j] is DBNull))
					{
						double item = (double)input.Rows[i][j];
                        if (Shared.Sensors.DoubleHelper.IsValidNumber(item))
                        {
                            count[j]++;
                            sum[j] += item;
                            if (item >= max[j])
                            {
                                max[j] = item;
                                maxtime[j] = time;
                            }
                            if (item <= min[j])
                            {
                                min[j] = item;
                                mintime[j] = time;
                            }
                        }
                        // Unlike TableStatistics, the first-row time here is recorded for any
                        // non-null cell, valid or not.
                        if (i == 0) mintime1[j] = time;
					}
				}	//for j
			}	//for i
            maxtime1[0] = time;
            for (int j = 1; j < cols; j++)
            {
                double allcount = (double)count[j];
                // A column with no valid values reports double.MinValue as its average instead of
                // dividing by zero.
                if (count[j] == 0)
                {
                    ave[j] = double.MinValue;
                    maxtime1[j] = DateTime.MinValue;
                }
                else
                {
                    maxtime1[j] = time;
                    ave[j] = sum[j] / allcount;
                }
            }	//for j
			
			ArrayList lines = new ArrayList();
            string t;
            DateTime dt1 = mintime1[0];
            t = "Started at: " + StringRelated.FormatDateTime(dt1);
            lines.Add(t);

            DateTime dt2 = maxtime1[0];
            t = "Ended at: " + StringRelated.FormatDateTime(dt2);       
            lines.Add(t);

            TimeSpan span = (dt2 - dt1);
            t = "Duration: " + StringRelated.FormatSpan(span, true) + " h:m:s";
            lines.Add(t);
			
			t = "Number of rows = " + count[0].ToString();
			lines.Add(t);
			
			lines.Add("");

			for (int j=1; j<cols; j++)
			{
                string name = input.Columns[j].ColumnName;
				string line = name;
				line += ":";
				lines.Add(line);

                // The average and median are shown with one more decimal than the column's own
                // format: N2 becomes N3 and F1 becomes f2, and case does not matter to .NET
                // numeric format strings. If the Format_ property is missing, ToUpper on null
                // throws; the catch leaves displayformat at N2, and format stays null for the min
                // and max.
                string format = "N2";
                string displayformat = "N2";             
                try
                {
                    format = (string)input.ExtendedProperties["Format_" + name];
                    if (format.ToUpper().CompareTo("N0") == 0) displayformat = "N1";
                    if (format.ToUpper().CompareTo("N1") == 0) displayformat = "N2";
                    if (format.ToUpper().CompareTo("N2") == 0) displayformat = "N3";
                    if (format.ToUpper().CompareTo("N3") == 0) displayformat = "N4";
                    if (format.ToUpper().CompareTo("N4") == 0) displayformat = "N5";
                    if (format.ToUpper().CompareTo("F0") == 0) displayformat = "f1";
                    if (format.ToUpper().CompareTo("F1") == 0) displayformat = "f2";
                    if (format.ToUpper().CompareTo("F2") == 0) displayformat = "f3";
                    if (format.ToUpper().CompareTo("F3") == 0) displayformat = "f4";
                    if (format.ToUpper().CompareTo("F4") == 0) displayformat = "f5";
                }
                catch
                {
                }

                // The Sensor_ property is parsed as an integer for the formatter; a missing or
                // non-numeric value leaves -1.
                int sensor = -1;
                try
                {
                    sensor = int.Parse((string)input.ExtendedProperties["Sensor_" + name]);
                }
                catch
                {
                }

                line = "\tMin = " + Shared.Sensors.DoubleHelper.FormatGarreLioDouble(min[j], format, sensor) + " at " + StringRelated.FormatDateTime(mintime[j]);
				lines.Add(line);
                line = "\tMax = " + Shared.Sensors.DoubleHelper.FormatGarreLioDouble(max[j], format, sensor) + " at " + StringRelated.FormatDateTime(maxtime[j]);
				lines.Add(line);
                line = "\tAverage = " + Shared.Sensors.DoubleHelper.FormatGarreLioDouble(ave[j], displayformat, sensor);
				lines.Add(line);
                line = "\tMedian = " + Shared.Sensors.DoubleHelper.FormatGarreLioDouble(median[j], displayformat, sensor);
                lines.Add(line);
				lines.Add("");
			}	//for j

			string [] output = new string[lines.Count];
			for (int j=0; j<lines.Count; j++)
			{
				output[j] = (string)lines[j];
			}	//for j

			return output;
		}

        /// <summary>
        /// Get basic stats about a table.
        /// Table should be time sorted.
        /// </summary>
        /// <param name="input">The table to calc stats about.</param> input
        /// <returns>A new table with ave, min and max row entries.</returns>
        public static System.Data.DataTable ArgStatsTable(DataTable input, out string tagline)
        {
            // Computes the same per-column figures as Statistics but returns them as formatted
            // strings in a table, one row per data column, with Parameter, Mean, Median, Min, Min
            // At, Max and Max At. The overall duration, row count, start and end go into tagline.
            // The median cutoff here is 5000 rows rather than 50000.
            tagline = "";

            int rows = input.Rows.Count;
            int cols = input.Columns.Count;

            double[] min = new double[cols];
            double[] max = new double[cols];
            double[] median = new double[cols];
            double[] ave = new double[cols];
            double[] sum = new double[cols];
            int[] count = new int[cols];
            DateTime[] mintime = new DateTime[cols];
            DateTime[] maxtime = new DateTime[cols];
            DateTime[] mintime1 = new DateTime[cols];
            DateTime[] maxtime1 = new DateTime[cols];
            for (int j = 0; j < cols; j++)
            {
                min[j] = double.MaxValue;
                max[j] = double.MinValue;
                ave[j] = double.MinValue;
                sum[j] = 0;
                count[j] = 0;
                mintime[j] = DateTime.MinValue;
                maxtime[j] = DateTime.MinValue;
                mintime1[j] = DateTime.MinValue;
                maxtime1[j] = DateTime.MinValue;
                int docalc = 5000;
                if (rows < docalc)
                {
                    string value = "";
                    median[j] = CalculateMedian(input, j, out value);
                }
                else
                {
                    median[j] = double.MinValue;
                }
            }	//for j

            DateTime time = DateTime.MinValue;
            for (int i = 0; i < rows; i++)
            {
                time = (DateTime)input.Rows[i][0];
                if (i == 0) mintime1[0] = time;
                count[0]++;
                for (int j = 1; j < cols; j++)
                {
                    if (!(input.Rows[i][j] is DBNull))
                    {
                        double item = (double)input.Rows[i][j];
                        if (Shared.Sensors.DoubleHelper.IsValidNumber(item))
                        {
                            count[j]++;
                            sum[j] += item;
                            if (item >= max[j])
                            {
                                max[j] = item;
                                maxtime[j] = time;
                            }
                            if (item <= min[j])
                            {
                                min[j] = item;
                                mintime[j] = time;
                            }
                        }
                        if (i == 0) mintime1[j] = time;
                    }
                }	//for j
            }	//for i
            maxtime1[0] = time;
            for (int j = 1; j < cols; j++)
            {
                double allcount = (double)count[j];
                if (count[j] == 0)
                {
                    ave[j] = double.MinValue;
                    maxtime1[j] = DateTime.MinValue;
                }
                else
                {
                    maxtime1[j] = time;
                    ave[j] = sum[j] / allcount;
                }
            }	//for j

            DataTable table = new DataTable(input.TableName);
            table.Columns.Add("Parameter", System.Type.GetType("System.String"));
            table.Columns.Add("Mean", System.Type.GetType("System.String"));
            table.Columns.Add("Median", System.Type.GetType("System.String"));
            table.Columns.Add("Min", System.Type.GetType("System.String"));
            table.Columns.Add("Min At", System.Type.GetType("System.String"));
            table.Columns.Add("Max", System.Type.GetType("System.String"));
            table.Columns.Add("Max At", System.Type.GetType("System.String"));
            for (int j = 1; j < cols; j++)
            {
                string name = input.Columns[j].ColumnName;
                string format = "N2";
                // Here a missing Format_ property keeps N2, since presence is checked with
                // ContainsKey before reading.
                if (input.ExtendedProperties.ContainsKey("Format_" + name))
                {
                    format = (string)input.ExtendedProperties["Format_" + name];
                }
                object[] items = new object[7];
                items[0] = name;
                items[1] = Shared.Sensors.DoubleHelper.FormatGarreLioDouble(ave[j], format);
                items[2] = Shared.Sensors.DoubleHelper.FormatGarreLioDouble(median[j], format);
                items[3] = Shared.Sensors.DoubleHelper.FormatGarreLioDouble(min[j], format);
                items[4] = StringRelated.FormatDateTime(mintime[j]);
                items[5] = Shared.Sensors.DoubleHelper.FormatGarreLioDouble(max[j], format);
                items[6] = StringRelated.FormatDateTime(maxtime[j]);
                table.Rows.Add(items);
            }	//for j

            // Duration and the start and end come from the first and last rows, so they describe
            // the whole log only when the input is time-sorted.
            TimeSpan span = (maxtime1[0] - mintime1[0]);
            tagline = "Log duration: " + StringRelated.FormatSpan(span, true) + ", " + count[0].ToString() + " rows, started at " + StringRelated.FormatDateTime(mintime1[0]) + ", ended at " + StringRelated.FormatDateTime(maxtime1[0]);

            return table;
        }

		/// <summary>
		/// Figure out the min and max on a per column basis in one go
		/// </summary>
		/// <param name="input">The table to calc stats about.</param> input
        /// <param name="column">Data column (+1 for time) to get stat about</param> column
		/// <param name="min">The min value</param> min
		/// <param name="max">The max value</param> max
        /// <param name="avg">The avg value</param> avg
		/// <returns>true if successful, false if not</returns>
        public static bool TableMinMax(DataTable input, int column, out double min, out double max, out double avg)
		{
			// column is an absolute index, so 1 is the first data column, and values rejected by
			// DoubleHelper.IsValidNumber are skipped. Any failed cast, such as a DBNull cell or a
			// DateTime column, ends in false, with min and max holding whatever had been reached.
			min = double.MaxValue;
			max = double.MinValue;
			avg = double.MinValue;
			try
			{
				int rows = input.Rows.Count;
				int count = 0;
				double sum = 0;
				for (int i=0; i<rows; i++)
				{
					object x = input.Rows[i][column];
					double a = (double)input.Rows[i][column];
                    if (Shared.Sensors.DoubleHelper.IsValidNumber(a))
                    {
                        count++;
                        sum += a;
						if (a >= max) max = a;
						if (a <= min) min = a;
					}	//if not an error
				}	//for i
				// With no valid values this is 0 / 0, so avg is NaN and the method still returns
				// true. Example: 2, 4 and one invalid value give count 2 and avg 3.
				avg = sum / (double)count;
				return true;
			}
			catch
			{
				return false;
			}
		}
        
        #endregion

        /// <summary>
        /// Looks for a property whose value is the code's decimal text and whose key contains
        /// "sensor_" in any case. It takes the key after its first seven characters as a column
        /// name and returns that column's index, matched without regard to case. Example: code 72
        /// with key Sensor_Ozone and value "72" returns the index of a column named Ozone.
        /// Properties are enumerated in hashtable order, so when several columns share a code the
        /// one returned is not fixed; -1 means none matched.
        /// </summary>
        public static int FindColumnBySensorCode(DataTable input, int code)
        {
            IDictionaryEnumerator ide = input.ExtendedProperties.GetEnumerator();
            while (ide.MoveNext())
            {
                string key = ide.Key.ToString().ToLower();
                if ((code.ToString().CompareTo(ide.Value)) == 0)
                {
                    if (key.IndexOf("sensor_") >= 0)
                    {
                        try
                        {
                            string name = key.Substring(7).ToLower();
                            for (int j = 0; j < input.Columns.Count; j++)
                            {
                                if (name.CompareTo(input.Columns[j].ColumnName.ToLower()) == 0)
                                {
                                    return j;
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }   //if code
            }
            return -1;
        }

        /// <summary>
        /// Unlike SubDataTime, cols are absolute indexes and column types are kept, so the time
        /// column is included only if 0 is listed; {0, 3} gives the time and the third data column.
        /// Listing one index twice adds a duplicate column name, which DataTable rejects with an
        /// exception.
        /// </summary>
        public static DataTable SubDataTable(DataTable input, int[] cols)
        {
            DataTable table = new DataTable(input.TableName);
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            int ccols = cols.Length;
            for (int j = 0; j < ccols; j++)
            {
                DataColumn column = input.Columns[cols[j]];
                table.Columns.Add(column.ColumnName, column.DataType);
            }	//for j

            int rows = input.Rows.Count;
            for (int i = 0; i < rows; i++)
            {
                DataRow row = input.Rows[i];
                object[] items = new object[ccols];
                for (int j = 0; j < ccols; j++)
                {
                    items[j] = row[cols[j]];
                }
                table.Rows.Add(items);
            }	//for i

            return table;
        }

        #region Exporting
        /// <summary>
        /// Writes UTF-16 text with quoted header names and string values, overwriting any existing
        /// file.
        /// </summary>
        public static void ExportToCSV(DataTable input, string filename)
        {
            DataRelated.ExportToCSV(ref input, filename, System.Text.Encoding.Unicode, true);
        }

        /// <summary>
        /// Same as ExportToCSV except that the text is written as UTF-8.
        /// </summary>
        public static void ExportToCSVForAttachment(DataTable input, string filename)
        {
            DataRelated.ExportToCSV(ref input, filename, System.Text.Encoding.UTF8, true);
        }

        /// <summary>
        /// Opens filename for overwriting with the given encoding and hands the writer to the
        /// StreamWriter overload; the using block disposes the writer even if writing throws.
        /// </summary>
        public static void ExportToCSV(ref DataTable input, string filename, System.Text.Encoding encoding, bool commadelim)
        {
            using (StreamWriter sw = new StreamWriter(filename, false, encoding))
            {
                ExportToCSV(ref input, sw, commadelim);
                sw.Close();
            }
        }

        /// <summary>
        /// Writes a header line and one line per row, always separated by commas; commadelim only
        /// decides whether names and string values are wrapped in double quotes. Each column's
        /// Format_ and Sensor_ properties are read while the header is built, then reused for every
        /// row.
        /// </summary>
        public static void ExportToCSV(ref DataTable input, StreamWriter sw, bool commadelim)
        {
            string[] formats = new string[input.Columns.Count];
            int[] sensors = new int[input.Columns.Count];
            string line = "";
            try
            {
                for (int j = 0; j < input.Columns.Count; j++)
                {
                    string name = input.Columns[j].ColumnName;
                    string format = (string)input.ExtendedProperties["Format_" + name];
                    formats[j] = format;
                    string sensor = (string)input.ExtendedProperties["Sensor_" + name];
                    try
                    {
                        sensors[j] = int.Parse(sensor);
                    }
                    catch
                    {
                        // A missing or non-numeric Sensor_ property becomes -1.
                        sensors[j] = -1;
                    }
                    if (j != 0)
                    {
                        line = line + ",";
                    }
                    if (commadelim)
                    {
                        line += "\"" + name + "\"";
                    }
                    else
                    {
                        line += name;
                    }
                }   //for j
                sw.WriteLine(line);
            }
            catch
            {
            }
            // Header and body have separate catches: a failure in the header still lets rows be
            // written, while a failure on any row silently ends the export at that row.
            try
            {
                for (int row = 0; row < input.Rows.Count; row++)
                {
                    line = "";
                    DateTime time = (DateTime)input.Rows[row][0];
                    // The time uses column 0's Format_ pattern when there is one, otherwise
                    // day-month-year with a 12-hour clock.
                    if (formats[0] != null)
                    {
                        line += time.ToString(formats[0]);
                    }
                    else
                    {
                        line += time.ToString("dd-MMM-yy hh:mm:ss tt");
                    }
                    for (int j = 1; j < input.Columns.Count; j++)
                    {
                        // Only double and string columns are written. A column of any other type
                        // adds nothing to the line, not even a comma, so that row has fewer fields
                        // than the header.
                        if (input.Columns[j].DataType == System.Type.GetType("System.Double"))
                        {
                            string format = "f2";
                            if (formats[j] != null) format = formats[j];
                            string formattedvalue = Shared.Sensors.DoubleHelper.FormatGarreLioDouble((double)input.Rows[row][j], format, sensors[j]);
                            // Commas are stripped from the formatted number so that group
                            // separators, such as 1,234.50 from an N format becoming 1234.50, do
                            // not split the field.
                            formattedvalue = formattedvalue.Replace(",", "");
                            line = line + ",";
                            line += formattedvalue;
                        }
                        if (input.Columns[j].DataType == System.Type.GetType("System.String"))
                        {
                            string v = (string)input.Rows[row][j];
                            line = line + ",";
                            if (commadelim)
                            {
                                line += "\"" + v + "\"";
                            }
                            else
                            {
                                line += v;
                            }
                        }
                    }   //for j
                    sw.WriteLine(line);
                }
            }
            catch
            {
            }
        }
        #endregion

        #region Condensing
        /// <summary>
        /// Blocks and averages exactly as the three-argument CondenseData. The only change is that
        /// dateasdouble declares column 0 as double instead of DateTime, so input times must then
        /// already be numeric when rows are added.
        /// </summary>
        public static DataTable CondenseData(DataTable input, int sample, bool average, bool dateasdouble)
        {
            DataTable table = new DataTable(input.TableName);

            //copy the column info
            int totcols = input.Columns.Count;
            for (int i = 0; i < totcols; i++)
            {
                DataColumn column = input.Columns[i];
                if (i == 0 && (!dateasdouble))
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.DateTime"));
                }
                else
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
                }
            }	//for i

            //copy the extended prop info
            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            double[] totals = new double[totcols];
            for (int i = 0; i < totcols; i++)
            {
                totals[i] = 0;
            }
            int allrows = input.Rows.Count;
            int mysample = 0;
            for (int row = 0; row < allrows; row++)
            {
                DataRow source_row = input.Rows[row];
                if (average)
                {
                    for (int col = 1; col < totcols; col++)
                    {
                        totals[col] += (double)source_row[col];
                    }
                }
                mysample++;
                if (mysample == sample)
                {
                    object[] items = new object[input.Columns.Count];
                    if (average)
                    {
                        items[0] = source_row[0];
                        for (int col = 1; col < totcols; col++)
                        {
                            double count = (double)sample;
                            double answer = totals[col] / count;
                            items[col] = answer;
                        }
                        table.Rows.Add(items);
                        for (int col = 0; col < totcols; col++)
                        {
                            totals[col] = 0;
                        }
                    }
                    else
                    {
                        for (int col = 0; col < totcols; col++)
                        {
                            items[col] = source_row[col];
                        }
                        table.Rows.Add(items);
                    }
                    mysample = 0;
                }
            }

            return table;
        }
        #endregion

        /// <summary>
        /// Copies only rows whose every data cell passes DoubleHelper.IsValidNumber, with column 0
        /// typed as in CondenseData. Each data cell is cast to double before the check, so a DBNull
        /// throws, and nothing here catches it.
        /// </summary>
        public static DataTable CleanUp_NA_Data(DataTable input, bool dateasdouble)
        {
            DataTable table = new DataTable(input.TableName);

            int totcols = input.Columns.Count;
            for (int i = 0; i < totcols; i++)
            {
                DataColumn column = input.Columns[i];
                if (i == 0 && (!dateasdouble))
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.DateTime"));
                }
                else
                {
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.Double"));
                }
            }	//for i

            foreach (object i in input.ExtendedProperties.Keys)
            {
                table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
            }

            double[] totals = new double[totcols];
            for (int i = 0; i < totcols; i++)
            {
                totals[i] = 0;
            }
            int allrows = input.Rows.Count;
            for (int row = 0; row < allrows; row++)
            {
                DataRow source_row = input.Rows[row];
                object[] items = new object[input.Columns.Count];
                items[0] = source_row[0];
                bool isvalid = true;
                for (int col = 1; col < totcols; col++)
                {
                    items[col] = source_row[col];
                    if (!Shared.Sensors.DoubleHelper.IsValidNumber((double)items[col]))
                    {
                        isvalid = false;
                    }
                }
                if (isvalid) table.Rows.Add(items);
            }
            return table;
        }

        /// <summary>
        /// Returns a copy in which column 0 stays a DateTime, renamed to DATETIMECOLNAME, and every
        /// data column becomes a string made by DoubleHelper's formatter from the column's Format_
        /// and Sensor_ properties. A null input returns null with "Table is empty." in message. Any
        /// other failure returns null with the exception text, inner exception and stack trace in
        /// message.
        /// </summary>
        public static DataTable FormatTableDataAsStrings(DataTable input, out string message)
        {
            message = "";
            if (input == null)
            {
                message = "Table is empty.";
                return null;
            }
            try
            {
                DataTable table = new DataTable(input.TableName);
                foreach (object i in input.ExtendedProperties.Keys)
                {
                    table.ExtendedProperties.Add(i, input.ExtendedProperties[i]);
                }

                int ccols = input.Columns.Count;
                table.Columns.Add(DataRelated.DATETIMECOLNAME, System.Type.GetType("System.DateTime"));
                for (int j = 1; j < ccols; j++)
                {
                    DataColumn column = input.Columns[j];
                    table.Columns.Add(column.ColumnName, System.Type.GetType("System.String"));
                }	//for j

                int cols = input.Rows.Count;
                for (int i = 0; i < cols; i++)
                {
                    DataRow row = input.Rows[i];
                    object[] items = new object[ccols];
                    items[0] = (DateTime)row[0];
                    for (int j = 1; j < ccols; j++)
                    {
                        string name = input.Columns[j].ColumnName;
                        string format = "N2";
                        // The N2 default is overwritten by the property, which is null when the
                        // column has no Format_ entry, and that null is passed on to the
                        // formatter.
                        format = (string)input.ExtendedProperties["Format_" + name];
                        double value = (double)row[j];
                        int sensor = -1;
                        // A missing or non-numeric Sensor_ property leaves -1.
                        try
                        {
                            sensor = int.Parse((string)input.ExtendedProperties["Sensor_" + name]);
                        }
                        catch
                        {
                        }
                        items[j] = Shared.Sensors.DoubleHelper.FormatGarreLioDouble(value, format, sensor);
                    }
                    table.Rows.Add(items);
                }
                return table;
            }
            catch (Exception exc)
            {
                message = exc.ToString();
                if (exc.InnerException != null)
                {
                    message += exc.InnerException.ToString();
                }
                message += exc.StackTrace;
            }
            return null;
        }

        /// <summary>
        /// Finds the column whose Sensor_ property equals sensor, either directly or after
        /// Shared.Sensors.Sensors.NormalizeSensorCode on both sides. It then reports the unit from
        /// that column's Unit_ property, plus the time and value of the table's last row, which is
        /// taken as the latest. If several columns match, the one seen last in property order wins.
        /// Returns false on null input, no match, no rows, or any parse or cast failure.
        /// </summary>
        public static bool FindLastestReading(DataTable input, int sensor, out DateTime time, out int unit, out double value)
        {
            unit = -1;
            time = DateTime.MinValue;
            value = double.MinValue;
            if (input == null) return false;
            try
            {
                string colname = "";
                foreach (object key in input.ExtendedProperties.Keys)
                {
                    if (key.ToString().IndexOf("Sensor_") >= 0)
                    {
                        int s = int.Parse(input.ExtendedProperties[key].ToString());
                        if (s == sensor || Shared.Sensors.Sensors.NormalizeSensorCode(sensor) == Shared.Sensors.Sensors.NormalizeSensorCode(s))
                        {
                            // The column name is the key after its seven-character prefix, so
                            // Sensor_Ozone gives Ozone.
                            colname = key.ToString().Substring(7);
                        }
                    }
                }
                if (colname.Length == 0)
                {
                    return false;
                }
                unit = int.Parse(input.ExtendedProperties["Unit_" + colname].ToString());
                int cnt = input.Rows.Count;
                if (cnt <= 0) return false;
                System.Data.DataRow row = input.Rows[cnt - 1];
                time = (DateTime)row[0];
                value = (double)row[colname];

                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Gathers every reading for one normalised sensor code and unit code from a list of
        /// tables, then returns either their mean or the newest one. Tables are searched in list
        /// order, and the search stops after the first table that yields any rows, taking all of
        /// its matching columns. Every data column must carry Sensor_ and Unit_ properties holding
        /// integer text. Otherwise parsing throws, the exception text goes to errorlog, and
        /// double.MinValue is returned, the same value as when nothing matches.
        /// </summary>
        public static double GetSpecificReading(ArrayList inputtables, int sensor, int unit, bool utc, bool average, out string errorlog)
        {
            errorlog = "";
            ArrayList times = new ArrayList();
            // The requested code is normalised once so that it compares directly with each
            // column's normalised code.
            sensor = Shared.Sensors.Sensors.NormalizeSensorCode(sensor);
            try
            {
                bool alldone = false;
                foreach (System.Data.DataTable input in inputtables)
                {
                    int totcols = input.Columns.Count;
                    for (int col = 1; col < totcols; col++)
                    {
                        string name = input.Columns[col].ColumnName;
                        int asensor = int.Parse(input.ExtendedProperties["Sensor_" + name].ToString());
                        int aunit = int.Parse(input.ExtendedProperties["Unit_" + name].ToString());
                        int normsensor = Shared.Sensors.Sensors.NormalizeSensorCode(asensor);
                        if (normsensor == sensor && aunit == unit)
                        {
                            for (int row = 0; row < input.Rows.Count; row++)
                            {
                                DateTime timet = (DateTime)input.Rows[row][0];
                                ReadingAtDate rad;
                                rad.unit = aunit;
                                rad.normsensor = normsensor;
                                rad.time = timet;
                                rad.value = (double)input.Rows[row][col];
                                times.Add(rad);
                                alldone = true;
                            }
                        }
                    }
                    // alldone is set only when a matching column had rows, so a matching but empty
                    // table does not end the search.
                    if (alldone) break;
                }
                if (times.Count > 0)
                {
                    // The mean covers every gathered reading; for example, 2, 4 and 6 give 4. If
                    // any reading equals DoubleHelper.ERRORVALUE, the result is ERRORVALUE instead
                    // of a mean that includes it.
                    if (average)
                    {
                        bool foundanError = false;
                        double sum = 0;
                        for (int row = 0; row < times.Count; row++)
                        {
                            ReadingAtDate rad = (ReadingAtDate)times[row];
                            sum += rad.value;
                            if (rad.value == Shared.Sensors.DoubleHelper.ERRORVALUE)
                            {
                                foundanError = true;
                            }
                        }
                        if (foundanError)
                        {
                            return Shared.Sensors.DoubleHelper.ERRORVALUE;
                        }
                        return sum / (double)(times.Count);
                    }
                    else
                    {
                        // ReadingAtDateSort orders newest first, so element 0 is the latest
                        // reading across all matched columns. ArrayList.Sort is not stable, so
                        // among readings with the same time, which one is returned is not fixed.
                        times.Sort(new ReadingAtDateSort());
                        return ((ReadingAtDate)times[0]).value;
                    }
                }
                return double.MinValue;

            }
            catch (Exception exc)
            {
                errorlog = errorlog + "Excecption! ";
                errorlog = errorlog + exc.ToString();
            }
            return double.MinValue;
        }

        /// <summary>
        /// Adds a double column and records its format, sensor code and unit code under the
        /// Format_, Sensor_ and Unit_ keys that the lookups and formatters read. Adding the same
        /// colname twice throws, both from the column collection and from the property keys.
        /// </summary>
        protected static void BuildTable(ref DataTable table, string colname, int sensor, int unit, string format)
        {
            table.Columns.Add(colname, System.Type.GetType("System.Double"));
            table.ExtendedProperties.Add("Format_" + colname, format);
            table.ExtendedProperties.Add("Sensor_" + colname, sensor.ToString());
            table.ExtendedProperties.Add("Unit_" + colname, unit.ToString());
        }

        /// <summary>
        /// Builds a one-row table with a fixed set of nine reading columns, stamped with the
        /// current local or UTC time. Each reading is filled from GetSpecificReading, trying
        /// fallback sensor or unit codes and converting where a conversion is coded. Every reading
        /// starts as double.MinValue, the not-found value, and any still holding it at the end
        /// becomes NaN. The indexes used to fill the row follow the order of the BuildTable calls,
        /// so reordering those calls means changing the indexes too. Any exception gives null, with
        /// its text in errorlog.
        /// </summary>
        public static DataTable GetLatest_WELL_Readings(ArrayList input, bool utc, bool metric, bool average, out string errorlog)
        {
            errorlog = "";
            try
            {
                DataTable table = new DataTable("WELL/LEED");
                table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
                table.ExtendedProperties.Add("Format_DateTime", "dd-MMM-yy hh:mm:ss tt");
                table.ExtendedProperties.Add("Format_Date Time", "dd-MMM-yy hh:mm:ss tt");
                if (metric)
                {
                    BuildTable(ref table, "Temperature °C", 000, 0, "f1");
                }
                else
                {
                    BuildTable(ref table, "Temperature °F", 000, 1, "f1");
                }
                BuildTable(ref table, "Carbon Monoxide ppm", 3, 4, "f1");
                BuildTable(ref table, "Ozone ppb", 72, 51, "f0");
                BuildTable(ref table, "TVOC µg/m3", 88, 23, "f0");
                BuildTable(ref table, "Formaldehyde ppb", 171, 51, "f0");
                BuildTable(ref table, "PM 2.5 µg/m3", 166, 71, "f2");
                BuildTable(ref table, "PM 10.0 µg/m3", 169, 71, "f2");
                BuildTable(ref table, "Relative Humidity %RH", 1, 3, "f1");
                BuildTable(ref table, "Carbon Dioxide ppm", 04, 4, "f0");

                string errorlog1;
                // Fallback temperature for the conversion further down, used when no temperature
                // reading is found.
                double temp = 22.0;
                double rh = 70.1;

                DataRow row = table.NewRow();
                row[0] = DateTime.Now;
                if (utc) row[0] = DateTime.UtcNow;
                for (int j = 1; j < table.Columns.Count; j++)
                {
                    row[j] = double.MinValue;
                }

                errorlog1 = "";
                double value = GetSpecificReading(input, 0, 0, utc, average, out errorlog1);
                errorlog = errorlog + errorlog1;
                if (value != double.MinValue)
                {
                    temp = value;
                    // rh is given the Fahrenheit equivalent of the Celsius reading here, so 20
                    // becomes 20 × 1.8 + 32 = 68; the metric flag then picks which of the two goes
                    // into column 1.
                    rh = (temp * 1.8) + 32;
                    if (metric)
                    {
                        row[1] = temp;
                    }
                    else
                    {
                        row[1] = rh;
                    }
                }
                else
                {
                    // With no unit 0 reading, a unit 1 reading is tried and converted the other
                    // way: 68 gives (68 - 32) / 1.8 = 20, which is kept in temp.
                    value = GetSpecificReading(input, 0, 1, utc, average, out errorlog1);
                    errorlog = errorlog + errorlog1;
                    if (value != double.MinValue)
                    {
                        rh = value;
                        temp = (rh - 32) / 1.8;
                        if (metric)
                        {
                            row[1] = temp;
                        }
                        else
                        {
                            row[1] = rh;
                        }
                    }
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 3, 4, utc, average, out errorlog1);
                // Stored without a check; a double.MinValue here becomes NaN in the final loop.
                row[2] = value;

                errorlog1 = "";
                value = GetSpecificReading(input, 72, 51, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[3] = value;
                }
                else
                {
                    errorlog1 = "";
                    // Fallback with unit 04, whose value is multiplied by 1000 before it is
                    // stored.
                    value = GetSpecificReading(input, 72, 04, utc, average, out errorlog1);
                    if (value != double.MinValue)
                    {
                        row[3] = value * 1000;
                    }
                }

                errorlog1 = "";
                // Three sensor codes are tried in turn with unit 23, each only while the previous
                // call found nothing.
                value = GetSpecificReading(input, 88, 23, utc, average, out errorlog1);
                if (value == double.MinValue) value = GetSpecificReading(input, 114, 23, utc, average, out errorlog1);
                if (value == double.MinValue) value = GetSpecificReading(input, 87, 23, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[4] = value;
                }
                else
                {
                    value = GetSpecificReading(input, 88, 51, utc, average, out errorlog1);
                    if (value == double.MinValue) value = GetSpecificReading(input, 114, 51, utc, average, out errorlog1);
                    if (value == double.MinValue) value = GetSpecificReading(input, 87, 51, utc, average, out errorlog1);
                    if (value != double.MinValue)
                    {
                        // Unit 51 readings are converted: divided by 1000, then 1000 × 760 ×
                        // 56.108 × value / (62.4 × (273.2 + temp)), using the temperature found
                        // above or 22. Example: 500 at temp 22 becomes 0.5, then about 1157.5.
                        value /= 1000;
                        double vapweight = 56.108;
                        double press = 760;
                        row[4] = 1000.0 * ((press) * (vapweight) * (value) / (62.4 * (273.2 + temp)));
                    }
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 171, 51, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    // Values of 10 or less are replaced with DoubleHelper.ERRORVALUE rather than
                    // reported.
                    if (value <= 10) value = Shared.Sensors.DoubleHelper.ERRORVALUE;
                    row[5] = value;
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 166, 23, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[6] = value;
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 169, 23, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[7] = value;
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 1, 3, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[8] = value;
                }

                errorlog1 = "";
                value = GetSpecificReading(input, 4, 4, utc, average, out errorlog1);
                if (value == double.MinValue) value = GetSpecificReading(input, 130, 4, utc, average, out errorlog1);
                if (value == double.MinValue) value = GetSpecificReading(input, 131, 4, utc, average, out errorlog1);
                if (value != double.MinValue)
                {
                    row[9] = value;
                }

                // Columns 1 to 9 are the nine readings; any still holding the not-found marker is
                // shown as NaN.
                for (int i=1; i<10; i++)
                {
                    if ((double)row[i] == double.MinValue) row[i] = double.NaN;
                }

                table.Rows.Add(row);
                return table;
            }
            catch (Exception exc)
            {
                errorlog = errorlog + "Exception! ";
                errorlog = errorlog + exc.ToString();
            }
            return null;
        }

        /// <summary>
        /// Builds a one-row table stamped with the current local or UTC time. Its columns are the
        /// union of column names across all non-null input tables, each typed double and given
        /// properties copied from the input tables. Each column is filled through
        /// GetSpecificReading with its own Sensor_ and Unit_ codes, so readings keep the units of
        /// their source columns. Unlike GetLatest_WELL_Readings, readings that are not found stay
        /// double.MinValue. Any exception gives null, with its text in errorlog.
        /// </summary>
        public static DataTable GetLatest_CONSOLIDATED_Readings(ArrayList input, bool utc, bool average, out string errorlog)
        {
            errorlog = "";
            try
            {
                DataTable table = new DataTable("Consolidated");
                table.Columns.Add("DateTime", System.Type.GetType("System.DateTime"));
                table.ExtendedProperties.Add("Format_DateTime", "dd-MMM-yy hh:mm:ss tt");
                table.ExtendedProperties.Add("Format_Date Time", "dd-MMM-yy hh:mm:ss tt");

                foreach (System.Data.DataTable dt in input)
                {
                    if (dt != null)
                    {
                        foreach (System.Data.DataColumn col in dt.Columns)
                        {
                            string colname = col.ColumnName;
                            // Names already present are skipped, so each name appears once, and an
                            // input time column named DateTime does not duplicate the table's own.
                            if (!table.Columns.Contains(colname))
                            {
                                table.Columns.Add(colname, System.Type.GetType("System.Double"));
                                foreach (object key in dt.ExtendedProperties.Keys)
                                {
                                    // This is a substring match, so a short column name can also
                                    // copy entries of longer names that contain it. A key that is
                                    // already present keeps its first value.
                                    if (key.ToString().Contains(colname) && !table.ExtendedProperties.ContainsKey(key))
                                    {
                                        table.ExtendedProperties.Add(key, dt.ExtendedProperties[key]);
                                    }
                                }
                            }
                        }
                    }
                }

                DataRow row = table.NewRow();
                row[0] = DateTime.Now;
                if (utc) row[0] = DateTime.UtcNow;
                for (int j = 1; j < table.Columns.Count; j++)
                {
                    row[j] = double.MinValue;
                }
                
                for (int j = 1; j < table.Columns.Count; j++)
                {
                    string name = table.Columns[j].ColumnName;
                    int sensor = -1;
                    int unit = -1;
                    // A column without parsable Sensor_ or Unit_ properties keeps -1 for whichever
                    // failed, and the lookup still runs with that code.
                    try
                    {
                        sensor = int.Parse(table.ExtendedProperties["Sensor_" + name].ToString());
                        unit = int.Parse(table.ExtendedProperties["Unit_" + name].ToString());
                    }
                    catch
                    {
                    }
                    string errorlog2;
                    double value = GetSpecificReading(input, sensor, unit, utc, average, out errorlog2);
                    // For sensor codes that Shared.Sensors.Sensors.IsHCHO accepts, low readings
                    // are replaced with DoubleHelper.ERRORVALUE: 10 or less in unit 51, or 12 or
                    // less in unit 23.
                    if (Shared.Sensors.Sensors.IsHCHO(sensor))
                    {
                        if (value != double.MinValue)
                        {
                            if (unit == 51 && value <= 10) value = Shared.Sensors.DoubleHelper.ERRORVALUE;
                            if (unit == 23 && value <= 12) value = Shared.Sensors.DoubleHelper.ERRORVALUE;
                        }
                    }
                    row[j] = value;
                }
                table.Rows.Add(row);
                return table;
            }
            catch (Exception exc)
            {
                errorlog = errorlog + "Exception! ";
                errorlog = errorlog + exc.ToString();
            }
            return null;
        }
	}
}
