/*
 * Keeps a list of code and name pairs and looks an entry up by exact name, by name prefix, or by
 * code. Entries live in an untyped ArrayList. Every Add clears the sorted flag, and FindByCode
 * re-sorts the table by code before searching. After a code lookup the order changes, so GetAt,
 * Names and Codes follow whatever order the table has at that moment. Name searches are linear and
 * return the first match.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace com.PrineRex.Shared.Sensors
{
    /// <summary>
    /// Orders entries by ascending Code. Both arguments are cast directly, so any other object type
    /// throws. ArrayList.Sort is not stable, so entries with equal codes may swap places.
    /// </summary>
    public class SensorUnitListSort : System.Collections.IComparer
    {
        int System.Collections.IComparer.Compare(Object x, Object y)
        {
            SensorUnitLookupObject a = (SensorUnitLookupObject)x;
            SensorUnitLookupObject b = (SensorUnitLookupObject)y;

            if (a.Code < b.Code)
                return -1;

            if (a.Code > b.Code)
                return 1;

            return 0;
        }
    }

	public class SensorUnitLookupTable
	{
		public SensorUnitLookupTable()
		{
		}
        private System.Collections.ArrayList _table = new System.Collections.ArrayList();
        /// <summary>
        /// False after any Add or Clear; only Sort sets it true.
        /// </summary>
        private bool _tablesorted;

        public void Clear()
        {
            _table.Clear();
            _tablesorted = false;
        }

        public void Add(SensorUnitLookupObject o)
        {
            _tablesorted = false;
            _table.Add(o);

        }

        /// <summary>
        /// Reads through SafeGetAt, so every slot up to Count is filled.
        /// </summary>
        public string[] Names
        {
            get
            {
               string[] names = new string[Count];
                for (int i = 0; i < _table.Count; i++)
                    names[i] = SafeGetAt(i).Name;
                return names;
            }
        }

        public int[] Codes
        {
            get
            {
                int[] codes = new int[Count];
                for (int i = 0; i < _table.Count; i++)
                    codes[i] = SafeGetAt(i).Code;
                return codes;
            }
        }

        public void Add(int code, string name)
        {
            Add(new SensorUnitLookupObject(name, code));
        }

        /// <summary>
        /// Text that is not a number is stored with code -1: "12" gives 12, and "abc" gives -1.
        /// </summary>
        public void AddAsStrings(string codestring, string name)
        {
            int code;
            try
            {
                code = int.Parse(codestring);
            }
            catch
            {
                code = -1;
            }
            Add(new SensorUnitLookupObject(name, code));
        }

        public int Count
        {
            get
            {
                return _table.Count;
            }
        }

        /// <summary>
        /// Returns null for an index outside the table.
        /// </summary>
        public SensorUnitLookupObject GetAt(int i)
        {
            if (i >= 0 && i < _table.Count)
            {
                return (SensorUnitLookupObject)_table[i];
            }
            return null;
        }
        /// <summary>
        /// Returns a blank entry ("", -1) for an index outside the table, so callers can read Name
        /// and Code without a null check.
        /// </summary>
        protected SensorUnitLookupObject SafeGetAt(int i)
        {
            if (i >= 0 && i < _table.Count)
                return (SensorUnitLookupObject)_table[i];
            else
                return new SensorUnitLookupObject("", -1);
        }

        /// <summary>
        /// Returns the first entry in current table order; name is lowered even when case matters,
        /// so a null name always throws.
        /// </summary>
        public SensorUnitLookupObject FindByName(string name, bool ignorecase)
        {
            // brute force search
            string gname = name.ToLower();
            for (int i = 0; i < _table.Count; i++)
            {
                SensorUnitLookupObject obj = SafeGetAt(i);
                if (ignorecase)
                {
                    if (gname.CompareTo(GetAt(i).Name.ToLower()) == 0)
                    {
                        return obj;
                    }

                }
                else
                {
                    if (name.CompareTo(GetAt(i).Name) == 0)
                    {
                        return obj;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Case-insensitive prefix match: "tem" finds "Temperature". An empty search string matches
        /// the first entry, because IndexOf("") is 0.
        /// </summary>
        public SensorUnitLookupObject FindByNameTruncated(string name)
        {
            string gname = name.ToLower();
            for (int i = 0; i < _table.Count; i++)
            {
                SensorUnitLookupObject obj = SafeGetAt(i);
                string itemname = obj.Name.ToLower();

                if (itemname.IndexOf(gname) == 0)
                {
                    return obj;
                }
            }
            return null;
        }
        protected void Sort()
        {
            _table.Sort(new SensorUnitListSort());
            _tablesorted = true;
        }
        
        /// <summary>
        /// Halves the range over the sorted table. With codes [1,3,5,7], looking for 7 tests index
        /// 2 (value 5), moves start to 2, then tests index 3 and finds it.
        /// </summary>
        public SensorUnitLookupObject FindByCode(int code)
        {
            // do a binary search with this.
            if (!_tablesorted){
                Sort();
            }

            int startPos = 0;
            int endPos = _table.Count;
            int result = -1;
            int diff = (endPos - startPos);

            // Stops on a match or once the range shrinks to a single slot; startPos moves to
            // testPos and not past it, so the final slot is left to the pass below.
            while (result < 0 && diff > 1 && endPos > startPos)
            {
                diff = (endPos - startPos);
                int testPos = startPos + (diff / 2);

                int testcode = SafeGetAt(testPos).Code;

                if (testcode == code)
                {
                    result = testPos;
                }
                else if (code < testcode)
                {
                    endPos = testPos;
                }
                else
                {
                    startPos = testPos;
                }
            }
            
            // back up
            if (result < 0)
            {
                for (int i = 0; i < _table.Count; i++)
                {
                    if (SafeGetAt(i).Code == code)
                    {
                        result = i;
                        break;
                    }

                }
            }

            // Null means no entry has this code.
            if (result < 0){
                return null;
            }

            return GetAt(result);
        }

    }
}
