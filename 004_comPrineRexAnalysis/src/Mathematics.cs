/*
 * Static helpers for tables whose first column is a DateTime and whose other columns are doubles.
 * CompensateAndLogData replaces each reading with the natural log of its excess over an outdoor
 * level. LinearFit fits a line to column 1 against hours since the first row, and
 * CalculateConfidenceLevelTG measures scatter about that line; Tdist is a lookup by degrees of
 * freedom. FindStableCO2 searches for a span whose readings stay within a drift band long enough,
 * and ApplyEquation passes one column through a MultiEquation with optional rounding.
 */
#region Using directives

using System;
using System.Data;

#endregion

namespace com.PrineRex.Analysis
{
/// <summary>
/// Summary description for Mathematics.
/// </summary>
public class Mathematics
{
	public Mathematics()
    {

	}


    #region Compensation


    /// <summary>
    /// Subtracts the outdoor CO2 level and takes the natural log of the input.
    /// *Table column structure needs to be: Date, Value (int or double)*
    /// </summary>
    public static DataTable CompensateAndLogData(DataTable input, double outdoorco2)
    {

        // The new table keeps the input's name, column names and extended properties. Column 0 is
        // typed DateTime and every other column Double, whatever the input types are.
        DataTable newtable = new DataTable(input.TableName);



        //Setup columns

        int columnsize = input.Columns.Count;

        for (int i = 0; i < columnsize; i++)
        {
            DataColumn column = input.Columns[i];
            if (i == 0)
            {
                newtable.Columns.Add(column.ColumnName, typeof(System.DateTime));
            }
            else
            {
                newtable.Columns.Add(column.ColumnName, typeof(Double));
            }
        }


        //Copy ExtendedProperties from input table

        foreach (object o in input.ExtendedProperties.Keys)
        {
            newtable.ExtendedProperties.Add(o, input.ExtendedProperties[o]);
        }


        //Populate rows

        int rows = input.Rows.Count;

        for (int i = 0; i < rows; i++)
        {
            DataRow row = input.Rows[i];

            object[] newrowdata = new object[input.Columns.Count];

            // A row is kept when at least one value column exceeds outdoorco2. In a kept row, a
            // column at or below that level still gets Math.Log of zero or a negative number,
            // which gives negative infinity or NaN. Example: a reading of 1400 with an outdoor
            // level of 400 stores ln(1000), about 6.908.
            bool addrow = false;

            newrowdata[0] = row[0];
            //Date

            for (int j = 1; j < columnsize; j++)
            {

                Double co2 = (Double) row[j];
                //Original CO2 Reading


                Double diff = co2 - outdoorco2;
                //Difference from outsite atmosphere


                if (diff > 0) //We can't take log0 or negative numbers
                {
                    addrow = true;
                }

                // ln (c/Cr) = -k * t  !!  TC=317,000/k
                double newco2 = Math.Log(diff);


                newrowdata[j] = newco2;
            }


            if (addrow)
            {
                newtable.Rows.Add(newrowdata);
            }

        }


        return newtable;

    }

    #endregion

    #region Linear Fitting

    /// <summary>
    /// Least-squares line y = a·x + b, where x is the hours since the first row and y is column 1;
    /// n, r, p and s collect Σy, Σx, Σxy and Σx². Returns false, with a and b left at 0, for an
    /// empty table or when every row has the same time, because N·Σx² − (Σx)² is then zero.
    /// Example: (0 h, 2) and (1 h, 4) give N=2, Σx=1, Σy=6, Σxy=4 and Σx²=1, so a = (8−6)/1 = 2 and
    /// b = (6−4)/1 = 2.
    /// </summary>
    public static bool LinearFit(DataTable input, out double a, out double b)
    {

        a = 0;
        b = 0;

        double x, y;
        double n = 0;
        double r = 0;
        double p = 0;
        double s = 0;


        int entrysize = input.Rows.Count;

        if (entrysize <= 0)
        {
            return false;
        }

        DateTime startdate = DateTime.MinValue;

        for (int i = 0; i < entrysize; i++)
        {
            DataRow row = input.Rows[i];

            DateTime v1 = (DateTime) row[0];

            if (i == 0)
            {
                startdate = v1;
            }


            x = (v1 - startdate).TotalHours;
            y = (double) row[1];

            n += y;
            r += x;
            p += x*y;
            s += x*x;
        }


        double size = entrysize;

        if ((size*s - r*r) != 0)
        {
            a = (size*p - r*n)/(size*s - r*r);
            b = (n*s - p*r)/(size*s - r*r);
        }
        else
        {
            return false;
        }


        return true;
    }
    #endregion



    #region Confidence Test

    /// <summary>
    /// Expects a and b from a fit of the same table. sy is the root of the squared residuals about
    /// a·x + b divided by N−2, sx is the root of the squared distances of x from elapsedhours/2,
    /// and the result is sy/sx. With evenly spaced rows spanning elapsedhours, elapsedhours/2
    /// equals the mean of x. Fewer than three rows, or an sx of zero, return double.MinValue, so
    /// callers must test for it.
    /// </summary>
    public static double CalculateConfidenceLevelTG(DataTable input, double a, double b, double elapsedhours)
       {

           int entrysize = input.Rows.Count;

           if (entrysize < 3)
           {
               //Need at least three points for confidence

               return double.MinValue;
           }


           double totalsquared=0;
           double totalsquared2=0;
           double x,y, y1;
           double total = entrysize;


           DateTime startdate = DateTime.MinValue;

           for (int i=0;i<entrysize;i++)
           {

               DataRow row = input.Rows[i];

               DateTime v1 = (DateTime)row[0];


               if (i==0)
               {
                   startdate = v1;
               }


               x = (v1 - startdate).TotalHours;
               y = (double)row[1];


               y1 = a * x + b;


               totalsquared += (y-y1)*(y-y1);


               totalsquared2 += (x-elapsedhours/2)*(x-elapsedhours/2);


           }


           double sy = Math.Sqrt(totalsquared / (total - 2));
           double sx = Math.Sqrt(totalsquared2);
           double tg = 0;

           if (sx != 0)
           {
               tg = sy / sx;
           }
           else
           {
               return double.MinValue;
           }

           return tg;

       }


    /// <summary>
    /// Gives exact entries for df 1 to 30 and one value for each of the bands 31–40, 41–60 and
    /// 61–120. Any other df, including zero, negative values and values above 120, gets 1.96.
    /// </summary>
    public static double Tdist(int df)
    {

        double result = 1.96;

        switch (df)
        {
            case 	  1	: result = 12.706; break;
            case 	  2	: result = 4.303;  break;
            case 	  3	: result = 3.182;  break;
            case 	  4	: result = 2.776;  break;
            case 	  5	: result = 2.571;  break;
            case 	  6	: result = 2.447;  break;
            case 	  7	: result = 2.365;  break;
            case 	  8	: result = 2.306;  break;
            case 	  9	: result = 2.262;  break;
            case 	  10: result = 2.228;  break;
            case 	  11	: result = 2.201;  break;
            case 	  12	: result = 2.179;  break;
            case 	  13	: result = 2.16;   break;
            case 	  14	: result = 2.145;  break;
            case 	  15	: result = 2.131;  break;
            case 	  16	: result = 2.12;   break;
            case 	  17	: result = 2.11;   break;
            case 	  18	: result = 2.101;  break;
            case 	  19	: result = 2.093;  break;
            case 	  20	: result = 2.086;  break;
            case 	  21	: result = 2.08;   break;
            case 	  22	: result = 2.074;  break;
            case 	  23	: result = 2.069;  break;
            case 	  24	: result = 2.064;  break;
            case 	  25	: result = 2.06;   break;
            case 	  26	: result = 2.056;  break;
            case 	  27	: result = 2.052;  break;
            case 	  28	: result = 2.048;  break;
            case 	  29	: result = 2.045;  break;
            case 	  30	: result = 2.042;  break;
            default:
                        if (df > 30 && df <= 40)
                        {
                            result = 2.021;
                        }
                        else if (df > 40 && df <= 60)
                        {
                            result = 2.000;
                        }
                        else if (df > 60 && df <= 120)
                        {
                            result = 1.980;
                        }
                        break;
        }

        return result;

    }




    #endregion





    /// <summary>
    /// Tries each row in turn as the start of a window and scans forward, tracking high, low and
    /// sum. A window stops when high minus low exceeds drift and succeeds once the time since its
    /// first row exceeds hours; the first window that succeeds is returned. Example with drift 50,
    /// hours 2 and hourly readings 1000, 1010, 1030, 1040: the first start gives the first to
    /// fourth samples, high 1040, low 1000, average 1020 and median 1020. On failure the dates stay
    /// at DateTime.MinValue and the values at double.MinValue.
    /// </summary>
    public static bool FindStableCO2(DataTable input, double drift, double hours, out DateTime start, out DateTime end,
                                     out double hico2, out double lowco2, out double avgco2, out double median)
    {

        int pointer = 0;

        int newpointer = 0;


        start = DateTime.MinValue;
        end = DateTime.MinValue;

        hico2 = double.MinValue;
        lowco2 = double.MinValue;
        avgco2 = double.MinValue;
        median = double.MinValue;


        double co2, hi, low, total;

        DateTime sample;

        TimeSpan duration;



        int size = input.Rows.Count;

        if (size <= 0)
        {
            return false;
        }


        // The scan is repeated from every start row, so when no window succeeds the work grows
        // with the square of the row count.
        do
        {
            low = double.MaxValue;
            hi = double.MinValue;
            total = 0;
            newpointer = 0;

            DateTime startsample = DateTime.MinValue;


            for (int i = pointer; i < size; i++)
            {

                DataRow row = input.Rows[i];

                sample = (DateTime) row[0];
                co2 = (double) row[1];


                if (startsample == DateTime.MinValue)
                {
                    startsample = sample;
                }


                if (co2 >= hi)
                {
                    hi = co2;
                }


                if (co2 <= low)
                {
                    low = co2;
                }

                total += co2;
                newpointer++;


                double diff = hi - low;

                // The row that pushes the range past drift ends this start. The next pass begins
                // one row after the previous start, not after that row.
                if (diff > drift)
                {
                    break;
                    //We are out of threshold
                }


                duration = sample - startsample;

                if (duration.TotalHours > hours)
                {
                    //We have a winner

                    start = startsample;
                    end = sample;
                    hico2 = hi;
                    lowco2 = low;
                    double div = newpointer;
                    avgco2 = total/div;

                    // median is the midpoint of the high–low range, not the middle reading.
                    median = low + diff/2;
                    return true;

                }


            }

            pointer += 1;

        } while (pointer < size);


        return false;

    }





    #region Misc Utilities

    /// <summary>
    /// Changes the precision of a double value to the specified number of decimal points
    /// </summary>
    /// <param name="d"></param>
    /// <returns></returns>
    public static Double LimitDecimals(Double d, int numdecimals)
    {
        // More than 8 decimals returns d unchanged. Otherwise the value is rounded half up by
        // scaling: 3.14159 with 2 gives Floor(314.159 + 0.5) / 100 = 3.14. Negative halves round
        // toward positive, so -2.5 with 0 gives -2.
        if (numdecimals > 8)
        {
            return d;

        }

        double numd = numdecimals;


        double ten = 10;

        double pow = Math.Pow(ten, numd);

        Double m = Math.Floor(d * pow + 0.5)/pow;

        return m;

    }



    /// <summary>
    /// Applies the given equation to the input.  The column where the result will be written to can be specified.
    /// *Table column structure needs to be: Date, Value (int or double)*
    /// </summary>
    public static DataTable ApplyEquation(DataTable input, MultiEquation multi, int column, string newname, int dp)
    {


        DataTable newtable = new DataTable(input.TableName);


        //Setup columns

        int columnsize = input.Columns.Count;


        for (int i = 0; i < columnsize; i++)
        {
            DataColumn col = input.Columns[i];


            string usename = col.ColumnName;

            // Only the target column takes newname, and only when newname is not empty. Column 0
            // always keeps its own name and the DateTime type, and a column value of 0 means
            // nothing is transformed.
            if (i == column)
            {
                if (newname != null)
                {
                    if (newname.Length > 0)
                    {
                        usename = newname;
                    }
                }

            }


            if (i == 0)
            {
                newtable.Columns.Add(col.ColumnName, typeof(System.DateTime));
            }
            else
            {
                newtable.Columns.Add(usename, typeof(Double));
            }

        }


        //Copy ExtendedProperties from input table

        foreach (object o in input.ExtendedProperties.Keys)
        {
            newtable.ExtendedProperties.Add(o, input.ExtendedProperties[o]);
        }



        //Populate rows

        int rows = input.Rows.Count;

        for (int i = 0; i < rows; i++)
        {
            DataRow row = input.Rows[i];


            object[] newrowdata = new object[input.Columns.Count];

            newrowdata[0] = row[0]; //Date



            for (int j = 1; j < columnsize; j++)
            {

                double value = (double) row[j];

                // Every value column is unboxed as double and copied, and only the target column
                // goes through multi.Solve. A dp below 0 keeps full precision, 0 floors (37.8 to
                // 37, -0.5 to -1), and above 0 rounds through LimitDecimals. Example: 212 with
                // FahrenheitToCelcius and dp 1 becomes 100.
                if (j == column)
                {
                    //Do equation

                    value = multi.Solve(value);

                    if (dp >= 0)
                    {

                        if (dp == 0)
                        {
                            //No Decimal point, do a floor operation

                            value = Math.Floor(value);
                        }


                        if (dp > 0)
                        {
                            //Round value to show only the digits specified

                            value = LimitDecimals(value, dp);
                        }
                    }

                }


                newrowdata[j] = value;


            }


            newtable.Rows.Add(newrowdata);

        }



        return newtable;

    }



    #endregion
}
}
