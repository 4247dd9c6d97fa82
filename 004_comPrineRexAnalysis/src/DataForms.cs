/*
 * Fills HTML form templates from XML data forms and summarizes NIOSH dampness and mold assessments
 * as tables and a report. A data form is an XML document whose root children each carry name and
 * type attributes, and items are read from them through ExtractItem or NIOSHGetItemFromForm.
 * MergeDataForm replaces ##(item)## markers with item values and ##!function!## markers with
 * results from CallFunction, which in turn uses the column and row total helpers. The tally
 * methods turn many forms into DataTables keyed by site. ConsolidatedNIOSHReport loads the files
 * and writes those tables into a document through IARGDocument. All members are static, and the
 * only shared state is the two name arrays.
 */
using System;
using System.Data;
using System.Xml;
using System.Collections;
using com.PrineRex.Utilities;
using com.PrineRex.DocumentInterface;

namespace com.PrineRex.Analysis
{
    public class DataForms
    {
        /// <summary>
        /// Unknown is the value ExtractItem reports until it reaches a node whose type text is
        /// string, double, checkbox or date time.
        /// </summary>
        public enum DataType {Unknown,String,CheckBox,Double,DateTime};
        /// <summary>
        /// NIOSHGetBooleanFromForm returns Unknown when an item is missing or cannot be parsed as a
        /// boolean.
        /// </summary>
        public enum TriStateBool {T=0,F=1,Unknown=2};
        /// <summary>
        /// Item names in a NIOSH form are built from these names: '&lt;component&gt; Present',
        /// '&lt;component&gt; Nothing Found' and '&lt;component&gt; &lt;condition&gt;', for example
        /// 'HVAC Systems Visible Mold'. The order here also fixes the row order of
        /// ComponentsBySites.
        /// </summary>
        static public string[] NIOSH_COMPONENTNAMES = {"Ceiling","Walls","Floor","Windows","Furnishings","HVAC Systems",
                                                             "Supplies and Materials","Pipes","Other"};
        /// <summary>
        /// CallFunction and the report methods use this array by position: 0 is damage, 1 is mold
        /// and 2 is wet or damp. Reordering it changes which totals each function name returns and
        /// the column order of the school damage report.
        /// </summary>
        static public string[] NIOSH_CONDITIONS = {"Damage or Stains","Visible Mold","Wet or Damp"};


        public DataForms()
        {
        }

        /// <summary>
        /// Scans the root element's children in document order and returns the InnerXml, which is
        /// markup and not only text, of the first child whose name attribute equals name ignoring
        /// case. Returns null when none matches. Every child, comment nodes included, must carry
        /// name and type attributes, or the attribute lookup throws NullReferenceException.
        /// </summary>
        static public string ExtractItem(XmlDocument doc, string name, out DataType type)
        {
            type = DataType.Unknown;

            foreach (XmlNode node  in doc.DocumentElement.ChildNodes)
            {
                string itemname = node.Attributes["name"].Value.ToString();
                string typestr = node.Attributes["type"].Value.ToString().ToLower();

                // type is reassigned from each node visited, before the name test, so on a match
                // it holds that node's type. If the matched node's type text is none of the four
                // recognized values, type keeps whatever an earlier node set.
                if (typestr.CompareTo("string")==0)
                    type = DataType.String;
                if (typestr.CompareTo("double")==0)
                    type = DataType.Double;
                if (typestr.CompareTo("checkbox")==0)
                    type = DataType.CheckBox;
                if (typestr.CompareTo("date time")==0)
                    type = DataType.DateTime;

                if (itemname.ToLower().CompareTo(name.ToLower())==0)
                {
                    return node.InnerXml;
                }
            }
            return null;
        }

        /// <summary>
        /// Loads the XML data form and the HTML template, then makes two passes over the template
        /// text. The first pass replaces item markers and the second replaces function markers.
        /// Returns the merged text, and load or lookup exceptions propagate to the caller.
        /// </summary>
        public static string MergeDataForm(string xmldataformpath, string htmlformpath)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(xmldataformpath);
            string formtext = FileRelated.ReadTextFromFile(htmlformpath);

            int index = 0;
            // replace strings
          
            do
            {
                // After each replacement the search restarts at 0, so a substituted value that
                // itself contains a marker is expanded again. A marker whose item is not found is
                // stepped past by advancing index one character.
                index = formtext.IndexOf("##(",index);
                if (index < 0) break;
                int closeindex = formtext.IndexOf(")##",index+1);
                string itemname;
                try
                {
                    // For 'Name: ##(Site)##', index is 6 and closeindex is 13, so Substring(9, 4)
                    // gives 'Site'. With no closing )## after the opener, closeindex is -1,
                    // Substring throws, and the empty name is looked up instead.
                    itemname = formtext.Substring(index+3,closeindex-index-3);
                }
                catch (System.Exception ) 
                {
                    itemname = "";
                }

                DataType type;
                string val = ExtractItem(doc, itemname, out type);
                if (val!=null)
                {
                    // Checkbox items print as 'X' only when the stored value is 'true' in any
                    // case, and as an empty string for anything else.
                    if (type==DataType.CheckBox)
                    {
                        if (val.ToLower().CompareTo("true")==0)
                            val = "X";
                        else
                            val = "";
                    }
                    // The marker length is 3 characters for ##(, the name, and 3 for )##, hence
                    // Length+6. In the example above this is Remove(6, 10).
                    formtext = formtext.Remove(index,itemname.Length+6);
                    formtext = formtext.Insert(index,val);
                    index = 0;
                }
                else
                {
                    index ++;
                }
            }while(index >= 0);


            // replace functions
            index = 0;
            do
            {
                index = formtext.IndexOf("##!",index);
                if (index < 0) break;
                int closeindex = formtext.IndexOf("!##");
                string itemname = formtext.Substring(index+3,closeindex-index-3);
                // CallFunction returns a string for every name, and 'ERROR' for a name it does not
                // recognize, so each function marker found is replaced.
                string val = CallFunction(doc, itemname);
                if (val!=null)
                {
                    formtext = formtext.Remove(index,itemname.Length+6);
                    formtext = formtext.Insert(index,val);
                    index = 0;
                }
                else
                {
                    index ++;
                }
            }while(index >= 0);

            return formtext;
        }

        /// <summary>
        /// True only when '&lt;name&gt; Present' exists and its value is 'true' in any case. A
        /// missing, empty or any other value gives false.
        /// </summary>
        public static bool NIOSH_IsComponentPresent(XmlDocument doc, string name)
        {
            string item = name + " Present";
            DataType type;
            string val = ExtractItem(doc, item, out type);
            if (val == null || val.Length==0) return false;
            if (val.ToLower().CompareTo("true")==0)
                return true;
            return false;
        }

        /// <summary>
        /// Uses the same rule as NIOSH_IsComponentPresent, applied to the '&lt;name&gt; Nothing
        /// Found' item.
        /// </summary>
        public static bool NIOSH_IsNothingFound(XmlDocument doc, string name)
        {
            string item = name + " Nothing Found";
            DataType type;
            string val = ExtractItem(doc, item, out type);
            if (val == null || val.Length==0) return false;
            if (val.ToLower().CompareTo("true")==0)
                return true;
            return false;
        }

        /// <summary>
        /// Totals one condition column across all nine components. Only components marked present
        /// are counted. A present component marked Nothing Found adds to count but not to the sum.
        /// For example, Ceiling present with 2, Walls present and Nothing Found, Floor present with
        /// 3, and the rest absent give count 3, sum 5, avg '1.7' and total '5'. With no present
        /// component both outputs stay 'n/a'. The N1 and N0 formats follow the current culture.
        /// </summary>
        public static void NIOSH_ColTotals(XmlDocument doc,string name, out string avg, out string total)
        {
            avg = "n/a";
            total = "n/a";

            double count = 0;
            double val = 0;
            // looping through each component type
            foreach (string comp in NIOSH_COMPONENTNAMES)
            {
                if (!NIOSH_IsComponentPresent(doc,comp)) continue;
                count ++;
                try 
                {
                    if (NIOSH_IsNothingFound(doc,comp)) continue;

                    DataType type;
                    double d = Parser.AutoSenseDouble(ExtractItem(doc,comp + " " + name,out type));
                    val += d;
                }
                catch 
                {
                    // A parse failure marks both outputs "error", but later components keep
                    // adding, and the final formatting leaves the marks in place.
                    avg = "error";
                    total = "error";
                }
            }
            // Testing avg alone is enough because the catch sets avg and total to 'error'
            // together.
            if (count > 0 && avg.CompareTo("error")!=0)
            {
                double dav = val/count;
                avg =  dav.ToString("N1");
                total = val.ToString("N0");
            }
        }

        /// <summary>
        /// Sums the three condition scores of one component. Presence is checked first, so an
        /// absent component gives 'n/a' even if it is marked Nothing Found. A present Nothing Found
        /// component gives '0' without reading the scores, and any exception from lookup or parsing
        /// gives 'error'. For example, scores 1, 0 and 2 give '3'.
        /// </summary>
        public static string NIOSH_RowTotals(XmlDocument doc, string name)
        {
            if (!NIOSH_IsComponentPresent(doc,name))
                return "n/a";

            DataType type;
            double val;
            string str = "error";
            double sum = 0;

            if (NIOSH_IsNothingFound(doc,name))
                return "0";

            try
            {
                val = Parser.AutoSenseDouble(ExtractItem(doc, name + " " + NIOSH_CONDITIONS[0],out type));
                sum += val;
                val = Parser.AutoSenseDouble(ExtractItem(doc,name + " " + NIOSH_CONDITIONS[1],out type));
                sum += val;
                val = Parser.AutoSenseDouble(ExtractItem(doc,name + " " + NIOSH_CONDITIONS[2],out type));
                sum += val;
                str  = sum.ToString("N0");
            }
            catch 
            {
                return "error";
            }
            return str;
        }

        /// <summary>
        /// Upper-cases the name, so function markers match in any case. The six column names return
        /// NIOSH_ColTotals output for condition 0, 1 or 2, the nine row names return
        /// NIOSH_RowTotals for the matching component, and NIOSH_MOLDODOR labels the Mold Odor
        /// score. Any other name returns 'ERROR'. Each call recomputes its totals from the
        /// document.
        /// </summary>
        public static string CallFunction(XmlDocument doc, string name)
        {
            DataType type;
            string dataval;
            string val = "ERROR";
            string funcname = name.ToUpper();

            string avg="";
            string total="";

            if (funcname.CompareTo("NIOSH_DAMAGETOTALS")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[0],out avg,out total);
                return total;
            }

            if (funcname.CompareTo("NIOSH_DAMAGEAVG")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[0],out avg,out total);
                return avg;
            }

            if (funcname.CompareTo("NIOSH_MOLDTOTALS")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[1],out avg,out total);
                return total;
            }

            if (funcname.CompareTo("NIOSH_MOLDAVG")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[1],out avg,out total);
                return avg;
            }

            if (funcname.CompareTo("NIOSH_WETDAMPTOTALS")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[2],out avg,out total);
                return total;
            }
            if (funcname.CompareTo("NIOSH_WETDAMPAVG")==0)
            {
                NIOSH_ColTotals(doc,NIOSH_CONDITIONS[2],out avg,out total);
                return avg;
            }

            if(funcname.CompareTo("NIOSH_CEILINGROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Ceiling");
            }
            if (funcname.CompareTo("NIOSH_WALLSROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Walls");
            }
            if (funcname.CompareTo("NIOSH_FLOORROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Floor");
            }
            if (funcname.CompareTo("NIOSH_WINDOWSROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Windows");
            }
            if (funcname.CompareTo("NIOSH_FURNISHINGSROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Furnishings");
            }
            if (funcname.CompareTo("NIOSH_HVACSYSTEMSROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"HVAC Systems");
            }
            if (funcname.CompareTo("NIOSH_SUPPLIESANDMATERIALSROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Supplies and Materials");
            }
            if (funcname.CompareTo("NIOSH_PIPESROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Pipes");
            }
            if (funcname.CompareTo("NIOSH_OTHERROWTOTALS")==0)
            {
                return NIOSH_RowTotals(doc,"Other");
            }
            // A label is set only when ExtractItem reports Double for the item and the value is
            // exactly 0, 1, 2 or 3. Any other value or type, or an exception, leaves 'ERROR'.
            if (funcname.CompareTo("NIOSH_MOLDODOR")==0)
            {
                try
                {
                    dataval = ExtractItem(doc,"Mold Odor",out type);
                    if (type == DataType.Double)
                    {
                        double d = Parser.AutoSenseDouble(dataval);
                        if (d == 0)
                            val = "0- NONE";
                        if (d == 1)
                            val = "1- MILD";
                        if (d == 2)
                            val = "2- MODERATE";
                        if (d == 3)
                            val = "3- STRONG";
                    }
                }
                catch {}
            }


            return val;
        }


        /// <summary>
        /// Works like ExtractItem but returns InnerText and ignores the type attribute. It returns
        /// null instead of throwing when a node lacks a name attribute or anything else fails.
        /// Matching ignores case but not surrounding whitespace.
        /// </summary>
        public static string NIOSHGetItemFromForm(XmlDocument doc, string itemname)
        {
            try
            {
                foreach (XmlNode node  in doc.DocumentElement.ChildNodes)
                {
                    if (node.Attributes["name"].Value.ToLower().CompareTo(itemname.ToLower())==0) 
                    {
                        return node.InnerText;
                    }
                }
                return null;
            }
            catch 
            {
            }
            return null;
        }

        /// <summary>
        /// double.MinValue is the sentinel for an item that is missing or cannot be parsed. The
        /// report methods compare against it and skip such items rather than adding them.
        /// </summary>
        public static double NIOSHGetDoubleFromForm(XmlDocument doc, string itemname)
        {
            double val;
            string str = NIOSHGetItemFromForm(doc,itemname);
            if (str != null)
            {
                try
                {
                    val = Parser.AutoSenseDouble(str);
                    return val;
                }
                catch {}
            }
            return double.MinValue;
        }

        /// <summary>
        /// bool.Parse accepts only True or False, in any case and with surrounding whitespace.
        /// Values such as 'yes' or '1' therefore give Unknown.
        /// </summary>
        public static TriStateBool NIOSHGetBooleanFromForm(XmlDocument doc, string itemname)
        {
            bool val;
            string str = NIOSHGetItemFromForm(doc,itemname);
            if (str != null)
            {
                try
                {
                    val = bool.Parse(str);
                    if (val) return TriStateBool.T;
                    return TriStateBool.F;
                }
                catch {}
            }
            return TriStateBool.Unknown;
        }


        /// <summary>
        /// Selects what each cell of RoomTypesBySites and ComponentsBySites shows. Count and
        /// SumDamage read the visit and score tallies, and the other three read the presence tally.
        /// </summary>
        public enum NIOSHReportType {Count=0,CountWithAnyProblem=1,CountWithMoldOdor=2,PercentWithAnyProblem=3,SumDamage=4};

        /// <summary>
        /// Builds a table with one row per room type and one Double column per site, both in
        /// first-seen order with trimmed values. Three Hashtables keyed 'site$$roomtype' collect
        /// the room count, the summed damage score and the number of rooms with a problem. A
        /// document adds to the tallies only when it has both site and room type, but either value
        /// alone still creates its row or column. Any exception puts its message in errormess and
        /// returns null.
        /// </summary>
        public static DataTable RoomTypesBySites(XmlDocument[] xmldocs, NIOSHReportType type, out string errormess)
        {
            errormess = null;

            try
            {
                ArrayList sites = new ArrayList();
                ArrayList roomtypes = new ArrayList();
                Hashtable count = new Hashtable();
                Hashtable countpresence = new Hashtable();
                Hashtable countsum = new Hashtable();

                for (int i=0;i < xmldocs.Length; i++)
                {
                    string roomtype = NIOSHGetItemFromForm(xmldocs[i],"room type");
                    if (roomtype != null) 
                    {
                        roomtype = roomtype.Trim();
                        if (!roomtypes.Contains(roomtype)) roomtypes.Add(roomtype);
                    }

                    string site = NIOSHGetItemFromForm(xmldocs[i],"site");
                    if (site != null) 
                    {
                        site = site.Trim();
                        if (!sites.Contains(site)) sites.Add(site);
                    }

                    int moldodor = 0; 
                    if (site != null && roomtype != null)
                    {
                        string str = NIOSHGetItemFromForm(xmldocs[i],"mold odor");
                        if (str != null)
                        {
                            try 
                            {
                                // Mold Odor is read with int.Parse, so a value such as '1.5'
                                // leaves 0 instead of aborting the document.
                                moldodor = int.Parse(str);
                            }
                            catch {}
                        }

                        int summation = 0;

                        // Adds all 27 component and condition scores, each truncated toward zero
                        // by the int cast, and skips missing or unparseable ones. For example, 1.9
                        // and 2 sum to 3.
                        foreach (string component in NIOSH_COMPONENTNAMES)
                        {
                            foreach (string condition in NIOSH_CONDITIONS)
                            {
                                double val = NIOSHGetDoubleFromForm(xmldocs[i],component + " " + condition);
                                if (val != double.MinValue)
                                {
                                    summation += (int)val;
                                }
                            }
                        }

                        // doing room increments
                        string key = site + "$$" + roomtype;
                        // Hashtable values are boxed ints, so each update reads the value, changes
                        // it and stores it back.
                        if (count.ContainsKey(key))
                        {
                            int ct = (int)count[key];
                            ct ++;
                            count[key] = ct;
                        }
                        else
                        {
                            count.Add(key,1);
                        }

                        // doing damage sum
                        if (countsum.ContainsKey(key))
                        {
                            int ct = (int)countsum[key];
                            ct += summation;
                            countsum[key] = ct;
                        }
                        else
                        {
                            countsum.Add(key,summation);
                        }
                        // doing presence of problems (damage,damp, mold, mold odor) count
                        if ((type == NIOSHReportType.CountWithMoldOdor && moldodor > 0) || 
                            ((type == NIOSHReportType.CountWithAnyProblem || type == NIOSHReportType.PercentWithAnyProblem) 
                            && (summation > 0 || moldodor > 0)))
                        {
                            // Only the report types that read the presence tally fill it.
                            // CountWithMoldOdor counts rooms with a mold odor above 0, while
                            // CountWithAnyProblem and PercentWithAnyProblem also count rooms whose
                            // summed scores are above 0.
                            if (countpresence.ContainsKey(key))
                            {
                                int ct = (int)countpresence[key];
                                ct ++;
                                countpresence[key] = ct;
                            }
                            else
                            {
                                countpresence[key] = 1;
                            }
                        }
                    }
                }


                // Column 0 is 'Room', and site j sits in column j+1. A site named exactly 'Room'
                // makes Columns.Add throw, which ends in the errormess path.
                DataTable tab = new DataTable();
                tab.Columns.Add("Room",System.Type.GetType("System.String"));
                for (int i=0; i < sites.Count; i++)
                {
                    tab.Columns.Add((string)sites[i],System.Type.GetType("System.Double"));
                }
                for (int i=0; i < roomtypes.Count; i++)
                {
                    DataRow row = tab.NewRow();
                    string roomtype = (string) roomtypes[i];
                    row[0] = roomtype;
                    for (int j=0; j < sites.Count; j++) 
                    {
                        // Cells start at 0, so a site and room type pair with no tally for the
                        // chosen type shows 0.
                        row[j+1] = 0;
                    }
                    for (int j=0; j < sites.Count; j++) 
                    {
                        string key = (string)sites[j] + "$$" + roomtype;

                        if (type == NIOSHReportType.Count && count.ContainsKey(key))
                        {
                            row[j+1] = (double)( (int)count[key]);
                        }
                        if (type == NIOSHReportType.SumDamage && countsum.ContainsKey(key))
                        {
                            row[j+1] = (double)( (int)countsum[key]);
                        }
                        
                        if (type == NIOSHReportType.CountWithAnyProblem || type == NIOSHReportType.CountWithMoldOdor)
                        {
                            if (countpresence.ContainsKey(key))
                            {
                                row[j+1] = (double)( (int)countpresence[key]);
                            }
                        }
                        // Needs both tallies. For example, 3 problem rooms out of 7 gives 42.857,
                        // which is floored to 42. Without a presence entry the cell stays 0.
                        if (type == NIOSHReportType.PercentWithAnyProblem && countpresence.ContainsKey(key) && count.ContainsKey(key))
                        {
                            double rcount = (int)count[key];
                            double rcountpresence = (int)countpresence[key];
                            if (rcount > 0)
                            {
                                double per = rcountpresence / rcount;
                                per = per * 100;
                                per = System.Math.Floor(per);
                                row[j+1] = per;
                            }

                        }
                    }
                    tab.Rows.Add(row);
                }
                return tab;

            }
            catch (System.Exception e)
            {
                errormess = e.Message;
            }
            return null;
        }

        /// <summary>
        /// Builds the same table shape as RoomTypesBySites, with the nine components as rows in
        /// NIOSH_COMPONENTNAMES order. Every document with a site contributes to each component.
        /// count rises only when '&lt;component&gt; Present' parses as true. The score sum and the
        /// presence tally, which counts scores summing above 0, are updated whether or not the
        /// component is marked present.
        /// </summary>
        public static DataTable ComponentsBySites(XmlDocument[] xmldocs, NIOSHReportType type, out string errormess)
        {
            errormess = null;

            try
            {
                ArrayList sites = new ArrayList();
                Hashtable count = new Hashtable();
                Hashtable countpresence = new Hashtable();
                Hashtable countsum = new Hashtable();

                // Components form the outer loop and documents the inner loop, so the site list is
                // filled during the first component and rechecked on later passes.
                for (int i=0; i < NIOSH_COMPONENTNAMES.Length; i++)
                {
                    for (int j=0; j < xmldocs.Length; j++)
                    {
                        int summation = 0;

                        string site = NIOSHGetItemFromForm(xmldocs[j],"site");
                        if (site != null) 
                        {
                            site = site.Trim();
                            if (!sites.Contains(site)) sites.Add(site);
                        }
                        if (site != null && NIOSH_COMPONENTNAMES[i] != null)
                        {
                            foreach (string condition in NIOSH_CONDITIONS)
                            {
                                double val = NIOSHGetDoubleFromForm(xmldocs[j],NIOSH_COMPONENTNAMES[i] + " " + condition);
                                if (val != double.MinValue)
                                {
                                    summation += (int)val;
                                }
                            }

                            // doing room increments
                            string key = site + "$$" + NIOSH_COMPONENTNAMES[i];

                            if (NIOSHGetBooleanFromForm(xmldocs[j],NIOSH_COMPONENTNAMES[i] + " Present") == TriStateBool.T)
                            {
                                if (count.ContainsKey(key))
                                {
                                    int ct = (int)count[key];
                                    ct ++;
                                    count[key] = ct;
                                }
                                else
                                {
                                    count.Add(key,1);
                                }
                            }

                            if (countsum.ContainsKey(key))
                            {
                                int ct = (int)countsum[key];
                                ct += summation;
                                countsum[key] = ct;
                            }
                            else
                            {
                                countsum.Add(key,summation);
                            }
                            if (summation > 0d)
                            {
                                if (countpresence.ContainsKey(key))
                                {
                                    int ct = (int)countpresence[key];
                                    ct ++;
                                    countpresence[key] = ct;
                                }
                                else
                                {
                                    countpresence[key] = 1;
                                }
                            }
                        }
                    }
                }


                DataTable tab = new DataTable();
                tab.Columns.Add("Component",System.Type.GetType("System.String"));
                for (int i=0; i < sites.Count; i++)
                {
                    tab.Columns.Add((string)sites[i],System.Type.GetType("System.Double"));
                }
                for (int i=0; i < NIOSH_COMPONENTNAMES.Length; i++)
                {
                    DataRow row = tab.NewRow();
                    string compname = NIOSH_COMPONENTNAMES[i];
                    row[0] = compname;
                    for (int j=0; j < sites.Count; j++) 
                    {
                        row[j+1] = 0;
                    }
                    for (int j=0; j < sites.Count; j++) 
                    {
                        string key = (string)sites[j] + "$$" + compname;

                        if (type == NIOSHReportType.Count && count.ContainsKey(key))
                        {
                            row[j+1] = (double)( (int)count[key]);
                        }
                        if (type == NIOSHReportType.SumDamage && countsum.ContainsKey(key))
                        {
                            row[j+1] = (double)( (int)countsum[key]);
                        }
                        
                        // CountWithAnyProblem and CountWithMoldOdor read the same presence tally
                        // here, which counts documents whose scores for the component sum above 0.
                        // This method does not read mold odor.
                        if (type == NIOSHReportType.CountWithAnyProblem || type == NIOSHReportType.CountWithMoldOdor)
                        {
                            if (countpresence.ContainsKey(key))
                            {
                                row[j+1] = (double)( (int)countpresence[key]);
                            }
                        }
                        if (type == NIOSHReportType.PercentWithAnyProblem && countpresence.ContainsKey(key) && count.ContainsKey(key))
                        {
                            double rcount = (int)count[key];
                            double rcountpresence = (int)countpresence[key];
                            if (rcount > 0)
                            {
                                // Unlike RoomTypesBySites, the percentage is not floored here, so
                                // 1 of 3 gives 33.333.
                                double per = rcountpresence / rcount;
                                per = per * 100;
                                row[j+1] = per;
                            }

                        }
                    }
                    tab.Rows.Add(row);
                }
                return tab;

            }
            catch (System.Exception e)
            {
                errormess = e.Message;
            }
            return null;

        }

        /// <summary>
        /// Returns the distinct 'Site' values in first-seen order, untrimmed and compared
        /// case-sensitively, so 'Oak' and 'Oak ' are two entries. Documents without a site are
        /// skipped.
        /// </summary>
        public static string[] NIOSHSchoolNames(XmlDocument[] xmldocs)
        {
            ArrayList names = new ArrayList();
            foreach (XmlDocument doc in xmldocs)
            {
                string s = NIOSHGetItemFromForm(doc,"Site");
                if  (s != null)
                {
                    if (!names.Contains(s))
                        names.Add(s);
                }
            }
            return StringRelated.ArrayListToStringArray(names);
        }


        /// <summary>
        /// Lists every document whose trimmed Site matches targetschool ignoring case, one row per
        /// room. The columns are room type, floor, room and mold odor, then one column per
        /// condition holding that condition's scores summed over all nine components. Floor, Room
        /// and Room Type must exist, because Trim on a missing one throws and the method then
        /// returns null with errormess set.
        /// </summary>
        public static DataTable NIOSHSchoolDamgeReport(XmlDocument[] xmldocs, string targetschool, out string errormess)
        {
            errormess = null;
            try {

                DataTable tab= new DataTable();
                tab.Columns.Add("Room Type",typeof(System.String));
                tab.Columns.Add("Floor",typeof(System.String));
                tab.Columns.Add("Room",typeof(System.String));
                tab.Columns.Add("Mold Odor",typeof(System.Double));
                for (int i=0; i < NIOSH_CONDITIONS.Length; i++)
                {
                    tab.Columns.Add(NIOSH_CONDITIONS[i],typeof(System.Double));
                }

                foreach (XmlDocument doc in xmldocs)
                {
                    bool include = false;
                    string s = NIOSHGetItemFromForm(doc,"Site");
                    if  (s != null)
                    {
                        if (s.Trim().ToLower().CompareTo(targetschool.Trim().ToLower())==0)
                            include = true;
                    }
                    if (include)
                    {
                        string floor = NIOSHGetItemFromForm(doc,"Floor");
                        string room = NIOSHGetItemFromForm(doc,"Room");
                        string roomtype = NIOSHGetItemFromForm(doc,"Room Type");
                        DataRow row = tab.NewRow();
                        row[0] = roomtype.Trim();
                        row[1] = floor.Trim();
                        row[2] = room.Trim();
                        // A missing or unparseable Mold Odor stores double.MinValue in the cell.
                        double val = NIOSHGetDoubleFromForm(doc,"Mold Odor");
                        row[3] = val;
                        double summation = 0;
                        // Scores are summed as doubles without truncation, and summation is reset
                        // for each condition. For example, Ceiling Visible Mold 2 and Walls
                        // Visible Mold 1.5 put 3.5 in column 5.
                        for (int m=0; m < NIOSH_CONDITIONS.Length; m++)
                        {
                            summation = 0.0; 
                            string condition = NIOSH_CONDITIONS[m];
                            foreach (string component in NIOSH_COMPONENTNAMES)
                            {
                                 double d = NIOSHGetDoubleFromForm(doc,component + " " + condition);
                                if (d != double.MinValue)
                                    summation += d;
                            }
                            row[4+m] = summation;
                        }

                        tab.Rows.Add(row);
                    }
                }
                return tab;
            }
            catch (System.Exception e)
            {
                errormess = e.Message;
            }
            return null;
        }

        
        /// <summary>
        /// Loads every file, then writes one document to saveto. It holds a heading, five room type
        /// by site tables, one component count table and a damage table per school. errormess is
        /// 'No files provided.' for a null or empty list. Otherwise it is cleared, then set by a
        /// load failure, which returns before any document is started, or by the first table error.
        /// </summary>
        public static void ConsolidatedNIOSHReport(ErrorLogger errorlogger, string[] nioshfiles, string saveto, out string errormess)
        {
            errormess = "No files provided.";
            if (nioshfiles == null || nioshfiles.Length==0) return;
            
            errormess = null;

            XmlDocument[] docs = new XmlDocument[nioshfiles.Length];
            try
            {
                for (int i=0; i < nioshfiles.Length;i ++)
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(nioshfiles[i]);
                    docs[i] = doc;
                }
            }
            catch (System.Exception e) 
            {
                errormess = e.Message;
                return;
            }
            

            //******************** start writing the consolidated report
            IARGDocument document = new OpenWordInterface();
            document.Logger = errorlogger;
            document.StartNewDocument(null);
            document.AddParagraph("NIOSH Dampness and Mold Assessment. ",DocumentInterface.FontType.Heading);

            // The first table error is kept in the message, and a table that could not be built is
            // left out of the document.
            string tabmess;
            DataTable tab = RoomTypesBySites(docs, NIOSHReportType.Count, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("The following table gives the count of Rooms assessed by room type for each School. ",DocumentInterface.FontType.Paragraph);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            tab = RoomTypesBySites(docs, NIOSHReportType.CountWithAnyProblem, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("Rooms by School showing any problems and mold odor/visible mold/wet or damp.",DocumentInterface.FontType.Paragraph);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            tab = RoomTypesBySites(docs, NIOSHReportType.CountWithMoldOdor, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("Rooms by School exhibiting mold odor.",DocumentInterface.FontType.HeadingSuper);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            tab = RoomTypesBySites(docs, NIOSHReportType.SumDamage, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("Rooms by School with cumulative damage scores.",DocumentInterface.FontType.HeadingSuper);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            tab = RoomTypesBySites(docs, NIOSHReportType.PercentWithAnyProblem, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("Percentage of Rooms by School with any problems.",DocumentInterface.FontType.HeadingSuper);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            tab = ComponentsBySites(docs, NIOSHReportType.Count, out tabmess);
            if (errormess == null) errormess = tabmess;
            document.AddParagraph("Components by School Counts.",DocumentInterface.FontType.HeadingSuper);
            document.AddParagraph("",DocumentInterface.FontType.Normal);
            if (tab != null) document.AddTable(tab, null, "");

            // Each name from NIOSHSchoolNames gets its own heading and a table built by filtering
            // all documents again.
            string[] scnames = NIOSHSchoolNames(docs);
            foreach (string sc in scnames)
            {
                tab = NIOSHSchoolDamgeReport(docs, sc, out tabmess);
                if (errormess == null) errormess = tabmess;
                document.AddParagraph("School Damage Report: " + sc,DocumentInterface.FontType.HeadingSuper);
                document.AddParagraph("",DocumentInterface.FontType.Normal);
                if (tab != null) document.AddTable(tab, null, "");
            }

            document.Complete();
            // A failure while deleting an earlier file at saveto is ignored and Save still runs.
            // Exceptions from the document calls are not caught and reach the caller.
            try {System.IO.File.Delete(saveto);}
            catch {}
            document.Save(saveto,OutputType.tunedwithoutwatermark);
            document.Close();

        }
	}
}
