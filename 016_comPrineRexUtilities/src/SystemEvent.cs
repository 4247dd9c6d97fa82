/*
 * Keeps a small text log of system events in systemevent.txt in the settings folder.
 * LogSystemEvent writes a "Name=timestamp" line for three of the event types, and
 * ClearSystemEventLog deletes the file. The constructor reads the file back into a table keyed by
 * event type, which GetEvents returns as two parallel arrays.
 */
using System;
using System.Collections;
using System.IO;

namespace com.PrineRex.Utilities
{
    public class SystemEvent
    {
        public enum SystemEventTypes
        {
            None = 0,
            CriticalBattery = 1,
            BatteryRetrainRequired = 2,
            MemoryOverflow = 3,
            NANDCritical =4
        }
        public static void ClearSystemEventLog()
        {
            try
            {
                WolfPaths wp = new WolfPaths();
                // A missing file and a failed delete are both ignored silently, so the caller
                // cannot tell them apart.
                File.Delete(wp.SettingsFolder + "systemevent.txt");
            }
            catch
            {
                //lost log data
            }
        }

        /// <summary>
        /// This routine does not check for duplication, leave that to the caller
        /// </summary>
        /// <param name="sev"></param>
        public static void LogSystemEvent(SystemEvent.SystemEventTypes sev)
        {
            try
            {
                WolfPaths wp = new WolfPaths();
                String full = wp.SettingsFolder + "systemevent.txt";
                String line = "";
                // None and BatteryRetrainRequired map to no text, so nothing is written for them.
                if (sev == SystemEvent.SystemEventTypes.CriticalBattery)
                    line = "SystemBatteryCritical";
                if(sev == SystemEvent.SystemEventTypes.MemoryOverflow)
                    line = "MemoryOverflow";
                if (sev == SystemEvent.SystemEventTypes.NANDCritical)
                    line = "NANDCritical";


                if (line.Length > 0)
                {
                    // The timestamp after "=" is what the constructor later parses with
                    // Parser.AutoDate.
                    FileRelated.WriteTextFile(full, line + "=" + StringRelated.FormatDateTime(DateTime.Now), false);
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Maps each event type to the date on its first matching line; the Contains checks keep
        /// later duplicates out, since Hashtable.Add throws on an existing key.
        /// </summary>
        Hashtable _eventtypes = new Hashtable();
        public SystemEvent()
        {
            //parse any existing system events into object
            WolfPaths wp = new WolfPaths();
            String full = wp.SettingsFolder + "systemevent.txt";
            if (File.Exists(full))
            {
                String[] lines = FileRelated.ReadTextFile(full);
                foreach (String line in lines)
                {
                    // eidx > 0 requires text before the "="; a line with no "=" or one starting
                    // with it is skipped.
                    int eidx = line.IndexOf("=");
                    if (eidx > 0)
                    {
                        try
                        {
                            // A date that cannot be parsed throws into the catch, dropping the
                            // whole line.
                            DateTime dt = Parser.AutoDate(line.Substring(eidx + 1)); 
                            // Matching is a case-insensitive substring test anywhere in the line,
                            // so "SystemBatteryCritical=..." matches once upper-cased.
                            if ((line.ToUpper().IndexOf("SYSTEMBATTERYCRITICAL") >= 0) && (_eventtypes.Contains(SystemEvent.SystemEventTypes.CriticalBattery) == false))
                            {
                                _eventtypes.Add(SystemEvent.SystemEventTypes.CriticalBattery, dt);
                            }
                            // This looks for "MEMORYOVERFLOW", matching the "MemoryOverflow"
                            // entry that LogSystemEvent writes.
                            if ((line.ToUpper().IndexOf("MEMORYOVERFLOW") >= 0) && (_eventtypes.Contains(SystemEvent.SystemEventTypes.MemoryOverflow) == false))
                            {
                                _eventtypes.Add(SystemEvent.SystemEventTypes.MemoryOverflow, dt);
                            }
                            if ((line.ToUpper().IndexOf("NANDCRITICAL") >= 0) && (_eventtypes.Contains(SystemEvent.SystemEventTypes.NANDCritical) == false))
                            {
                                _eventtypes.Add(SystemEvent.SystemEventTypes.NANDCritical, dt);
                            }

                        }
                        catch
                        {

                        }
                    }
                }
            }
        }
        public void GetEvents(out DateTime[] dates, out SystemEvent.SystemEventTypes[] events)
        {
            int i = 0;
            // Both outputs are set to null first so they are assigned on every path; on success an
            // empty table gives two empty arrays.
            dates = null;
            events = null;
            try
            {
                dates = new DateTime[_eventtypes.Count];
                events = new SystemEvent.SystemEventTypes[_eventtypes.Count];
                // dates[i] and events[i] describe the same event, but the order follows Hashtable
                // enumeration, which need not match the order of the lines in the file.
                foreach (SystemEvent.SystemEventTypes s in _eventtypes.Keys)
                {
                    dates[i] = (DateTime)_eventtypes[s];
                    events[i] = s;
                    i++;
                }
            }
            catch
            {
                dates = null;
                events = null;

            }

        }
    }
}
